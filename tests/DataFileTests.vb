''' <summary>
''' Adds licences (2, 3) and (40, 15), then checks both entries come back in order and each checksum
''' moved by the expected sums, reading the random parts through p_rand1 and p_rand2 because they
''' round as AddLicense did.
''' </summary>
Public Class DataFileTests
    <Fact>
    Public Sub AddLicenseKeepsEachLicenseAndMovesTheChecksums()
        Dim df As New DataFile(4321)
        df.AddLicense(2, 3)
        df.AddLicense(40, 15)
        Assert.Equal(2, df.m_DataArray.Count)
        Dim first As KeyLokLic = df.m_DataArray(0)
        Dim second As KeyLokLic = df.m_DataArray(1)
        Assert.Equal({2, 3, 40, 15}, {first.p_Address, first.p_bit, second.p_Address, second.p_bit})
        Assert.Equal(374512 + 2 + 3 + 40 + 15, df.CheckSum1)
        Assert.Equal(195234 + 3 + first.p_rand1 - 2 + 15 + second.p_rand1 - 40, df.CheckSum2)
        Assert.Equal(502386 + first.p_rand1 + 3 - first.p_rand2 + second.p_rand1 + 15 - second.p_rand2, df.CheckSum3)
    End Sub
End Class
