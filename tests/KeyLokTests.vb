Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography

' Runs the window and KEYLOK against the KeyLok II stand-in in stubs/, whose key is the file that
' KEYLOK_DEVICE names.
Public Class KeyLokTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own directory and key
    ''' file.
    ''' </summary>
    Private ReadOnly m_Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly m_KeyFile As String = Path.Combine(m_Dir, "key.txt")

    Public Sub New()
        ' The first line is the serial the form shows; tests that need stored words add lines, the
        ' second being address 0.
        File.WriteAllText(m_KeyFile, "4321" & vbLf)
        ' The variable is process-wide, which is why Dispose clears it.
        Environment.SetEnvironmentVariable("KEYLOK_DEVICE", m_KeyFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("KEYLOK_DEVICE", Nothing)
        Directory.Delete(m_Dir, True)
    End Sub

    Private Shared Function ShowForm() As Form1
        Dim form As New Form1
        ' Show rather than ShowDialog, so the test keeps running with the key already read.
        form.Show()
        Return form
    End Function

    ' Makes an update file the way the window reads it: a DataFile, BinaryFormatter, Rijndael with
    ' the form's key and IV (all zeros).
    Private Function MakeUpdateFile(ByVal serial As Integer) As String
        Dim df As New DataFile(serial)
        df.AddLicense(2, 3)
        df.AddLicense(40, 15)
        ' Naming by serial keeps two files made in one test apart.
        Dim name As String = Path.Combine(m_Dir, serial & ".rku")
        ' Using disposes the CryptoStream before the FileStream, which writes the final padded
        ' block; the key is 32 bytes and the IV 16.
        Using f As New FileStream(name, FileMode.Create), cs As New CryptoStream(f, Rijndael.Create().CreateEncryptor(New Byte(31) {}, New Byte(15) {}), CryptoStreamMode.Write)
            Dim bf As New BinaryFormatter()
            bf.Serialize(cs, df)
        End Using
        Return name
    End Function

    ' What Load File does once its dialog has given a file.
    Private Shared Sub LoadFile(ByVal form As Form1, ByVal name As String)
        ' OpenFile is private, so reflection calls it with the path a dialog would have returned.
        GetType(Form1).GetMethod("OpenFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {name})
        form.f_bnReadKeyLok.PerformClick()
    End Sub

    ' Closes the modal message box that the next call opens over the form.
    Private Shared Sub DismissMessageBox(ByVal form As Form1)
        ' A Windows Forms timer ticks on the UI thread, so it fires inside a modal box's message
        ' loop; it must start before the blocking call and stops after closing one other form.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms
                                       If open IsNot form Then
                                           timer.Stop()
                                           open.Close()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub FindsAnAttachedKeyAndShowsItsSerial()
        Using form As Form1 = ShowForm()
            Assert.Equal("4321", form.f_lbDeviceSerial.Text)
            Assert.True(form.f_btLoad.Enabled)
            ' Removing the key file makes the next read report Not Found and disable Load.
            File.Delete(m_KeyFile)
            form.f_bnReadKeyLok.PerformClick()
            Assert.Equal("Not Found", form.f_lbDeviceSerial.Text)
            Assert.False(form.f_btLoad.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub LoadsAnUpdateFileAndEnablesUpdateOnlyForTheKeysSerial()
        Using form As Form1 = ShowForm()
            LoadFile(form, MakeUpdateFile(9876))
            Assert.Equal("9876", form.f_lbFileSerial.Text)
            ' A file for another serial is loaded and shown, but Program stays disabled.
            Assert.False(form.f_btProgram.Enabled)
            LoadFile(form, MakeUpdateFile(4321))
            Assert.Equal("4321", form.f_lbFileSerial.Text)
            Assert.True(form.f_btProgram.Enabled)
            DismissMessageBox(form)
            LoadFile(form, m_KeyFile)
            ' The key file is not an update file, so the serial from the last good load stays.
            Assert.Equal("4321", form.f_lbFileSerial.Text)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateClearsTheKeyAndLeavesExactlyTheFileLicenceBits()
        File.WriteAllText(m_KeyFile, "4321" & vbLf & "65535" & vbLf & "1" & vbLf & "7" & vbLf)
        Using form As Form1 = ShowForm()
            LoadFile(form, MakeUpdateFile(4321))
            DismissMessageBox(form)
            form.f_btProgram.PerformClick()
        End Using
        Dim key As New KEYLOK
        Dim expected(55), words(55) As Integer
        ' Bit 3 at address 2 gives 8 and bit 15 at address 40 gives 32768; address 2 held 7 and
        ' 65535 sat at address 0, so the update cleared every word before setting bits.
        expected(2) = 8
        expected(40) = 32768
        For address As Integer = 0 To 55
            words(address) = key.ReadInt(address)
        Next
        Assert.Equal(expected, words)
    End Sub

    <Fact>
    Public Sub WriteBitKeepsTheOtherBitsAndChangesNothingOutOfRange()
        File.WriteAllText(m_KeyFile, "4321" & vbLf & "5" & vbLf)
        Dim key As New KEYLOK
        ' Setting bit 1 of 5 (binary 101) gives 7 (111); clearing bit 0 then gives 6.
        key.WriteBit(0, 1, True)
        Assert.Equal(7, key.ReadInt(0))
        key.WriteBit(0, 0, False)
        Assert.Equal(6, key.ReadInt(0))
        Dim before As String = File.ReadAllText(m_KeyFile)
        ' A negative address or bit must leave the file unchanged byte for byte.
        key.WriteBit(-1, 0, True)
        key.WriteBit(0, -1, True)
        Assert.Equal(before, File.ReadAllText(m_KeyFile))
    End Sub
End Class
