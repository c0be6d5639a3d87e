Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.IO
Public Class Form1
    ''' <summary>
    ''' Replaced only by a successful OpenFile; FindKeyLok and f_btProgram_Click compare its
    ''' DeviceSerial with the attached key's serial.
    ''' </summary>
    Private m_DF As New DataFile(0)
    ''' <summary>
    ''' Sized for a 256-bit Rijndael key and a 128-bit IV, which CreateDecryptor in OpenFile uses.
    ''' </summary>
    Private m_rKey As Byte() = New Byte(31) {}
    Private m_rIV As Byte() = New Byte(15) {}
    Private m_KeyLok As New KEYLOK

    Private Sub ShowFileSerial()
        f_lbFileSerial.Text = m_DF.DeviceSerial
    End Sub

    ''' <summary>
    ''' A file can be chosen only while a key is detected, and FindKeyLok runs again afterwards so
    ''' the Program button reflects the newly loaded file's serial.
    ''' </summary>
    Private Sub f_btLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles f_btLoad.Click
        FindKeyLok()
        If m_KeySerial < 1 Then
            Exit Sub
        End If

        Dim fd As OpenFileDialog = New OpenFileDialog()

        fd.Filter = "Update files (*.rku)|*.rku|All files (*.*)|*.*"

        Dim result As DialogResult = fd.ShowDialog(Me)

        If (result = DialogResult.OK) Then
            OpenFile(fd.FileName)
        End If
        FindKeyLok()
    End Sub
    ''' <summary>
    ''' If decryption or deserialization fails, m_DF keeps its previous contents and the displayed
    ''' file serial is unchanged.
    ''' </summary>
    Private Sub OpenFile(ByVal file As String)
        Dim rij As Rijndael
        Dim f As FileStream = Nothing
        Dim cs As CryptoStream
        Dim bf As BinaryFormatter

        Try
            rij = Rijndael.Create()
            f = New FileStream(file, FileMode.Open)
            cs = New CryptoStream(f, rij.CreateDecryptor(m_rKey, m_rIV), CryptoStreamMode.Read)

            bf = New BinaryFormatter()
            m_DF = CType(bf.Deserialize(cs), DataFile)
            cs.Close()
            f.Close()
            ShowFileSerial()

        Catch e As Exception
            MsgBox("Unable to read File!", MsgBoxStyle.Critical)
        End Try

        ' Closes the stream if an exception skipped the earlier Close. If the FileStream was never
        ' opened, f is Nothing and the empty Catch absorbs the error.
        Try
            f.Close()
        Catch
        End Try

    End Sub

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FindKeyLok()
    End Sub

    Private m_KeySerial As Integer
    Private Sub f_bnReadKeyLok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles f_bnReadKeyLok.Click
        FindKeyLok()
    End Sub

    Private Sub FindKeyLok()
        m_KeySerial = m_KeyLok.GetSerial()
        If m_KeySerial > 0 Then
            f_lbDeviceSerial.Text = m_KeySerial
            f_btLoad.Enabled = True
        Else
            f_lbDeviceSerial.Text = "Not Found"
            f_btLoad.Enabled = False
        End If

        ' Programming is allowed only for a matching positive serial. For example, key 1234 with
        ' file 1234 enables it, but file 5678 disables it.
        If m_KeySerial = m_DF.DeviceSerial And m_KeySerial > 0 Then
            f_btProgram.Enabled = True
        Else
            f_btProgram.Enabled = False
        End If
    End Sub

    Private Sub f_btProgram_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles f_btProgram.Click
        ' The serial is read again at click time, so the key attached now must still match the
        ' loaded file.
        FindKeyLok()
        Dim Lic As KeyLokLic = Nothing
        If m_KeySerial = m_DF.DeviceSerial And m_KeySerial > 0 Then

            ' The clear happens before any WriteBit, so each entry in m_DataArray sets one bit
            ' afterwards.
            m_KeyLok.ClearKeyLok()
            For Each Lic In m_DF.m_DataArray
                m_KeyLok.WriteBit(Lic.p_Address, Lic.p_bit, True)
            Next
            MsgBox("Update Complete.")
            Me.Close()
        End If

    End Sub
End Class
