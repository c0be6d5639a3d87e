''' <summary>
''' Wraps the device DLL. Each operation is a sequence of KFUNC task calls. Every call overwrites
''' the two result fields, so they hold only the latest reply.
''' </summary>
Friend Class KEYLOK
    ' Individual API functions
    ' IMPORTANT: Declare as _KFUNC - otherwise will result in BAD DLL CALLING CONVENTION error! 
    Public Declare Function KFUNC Lib "KL2DLL32.DLL" Alias "_KFUNC@16" (ByVal arg1 As Integer, ByVal arg2 As Integer, ByVal arg3 As Integer, ByVal arg4 As Integer) As Integer
    Public Declare Function KEYBD Lib "KL2DLL32.DLL" Alias "_KEYBD@4" (ByVal arg1 As Integer) As Integer
    ' Random number generator to use in the various functions
    Dim rnd As New Random
    ' Task codes for the API function
    Private Const TERMINATE As Integer = -1
    Private Const KLCHECK As Integer = 1
    Private Const READAUTH As Integer = 2
    Private Const GETSN As Integer = 3
    Private Const GETVARWORD As Integer = 4
    Private Const WRITEAUTH As Integer = 5
    Private Const WRITEVARWORD As Integer = 6
    ' Predefined validation codes
    Private Const ValidateCode1 As Integer = 33297
    Private Const ValidateCode2 As Integer = 51893
    Private Const ValidateCode3 As Integer = 18263
    Private Const ClientIDCode1 As Integer = 36790
    Private Const ClientIDCode2 As Integer = 50379
    Private Const READCODE1 As Integer = 36280
    Private Const READCODE2 As Integer = 37842
    Private Const READCODE3 As Integer = 31568

    'Write codes
    Public Const WRITECODE1 As Integer = 26516
    Public Const WRITECODE2 As Integer = 42563
    Public Const WRITECODE3 As Integer = 52611

    ' Private return value holders
    Private _returnValue1 As Integer
    Private _returnValue2 As Integer


    ' Returns information based on first function call
    Friend Function IsCAIKey() As Boolean
        ' RotateLeft changes the reply words in place, so the order of the steps below matters.
        ' intINTA uses both raw words, intINTC uses the rotated first word with the raw second
        ' word, and intINTB is the rotated second word.
        KTASK(KLCHECK, ValidateCode1, ValidateCode2, ValidateCode3)
        ' Determine response to be sent back
        Dim intRot1 As Integer = _returnValue2 And 7
        Dim intRot2 As Integer = _returnValue1 And 15
        Dim intINTA As Integer = _returnValue1 Xor _returnValue2
        RotateLeft(_returnValue1, intRot1)
        Dim intINTC As Integer = _returnValue1 Xor READCODE3 Xor _returnValue2
        RotateLeft(_returnValue2, intRot2)
        Dim intINTB As Integer = _returnValue2
        ' Do second function call
        KTASK(intINTC, intINTB, intINTA, 0)
        ' The replies are compared as unsigned 16-bit values, so -1 becomes 65535 before it is
        ' matched against the client ID codes.
        If (_returnValue1 < 0) Then
            _returnValue1 = _returnValue1 + 65536
        End If
        If (_returnValue2 < 0) Then
            _returnValue2 = _returnValue2 + 65536
        End If
        If (_returnValue1 <> ClientIDCode1) Or (_returnValue2 <> ClientIDCode2) Then
            Return False
        Else
            Return True
        End If
    End Function

    ' Returns the serial number of the key lok (0 if not present)
    Friend Function GetSerial() As Integer
        If CheckForKEYLOK() = True Then
            ' The read authorization must come first. The serial number is the full raw return of
            ' the task 3 call.
            KTASK(READAUTH, READCODE1, READCODE2, READCODE3)
            KTASK(GETSN, rnd.Next(), rnd.Next(), rnd.Next())
            Dim serial As Integer = ReturnInt
            Me.TerminateHaspConnection()
            Return serial
        Else
            Return 0
        End If


    End Function

    ' Returns the value of a single bit within a word. 
    ' returns 0 if invalid word or bit
    ' returns 1 if the bit is set, otherwise 0
    Friend Function ReadBit(ByVal address As Integer, ByVal bit As Integer) As Integer
        Dim Value As Integer
        If (address > 55) Or (address < 0) Or (bit > 15) Or (bit < 0) Then
            _returnValue1 = 0
            Return 0
        End If
        Dim ValueString As String
        Value = ReadInt(address)
        ValueString = IntToBin(Value)
        ' IntToBin puts 16 zeros in front, so any bit from 0 to 15 is in range. For 5 the string
        ' ends in "101", and bit 0 is the last character, "1".
        Dim Result As String = ValueString.Substring((ValueString.Length - bit - 1), 1)
        If (Result = "1") Then
            Return 1
        End If
        Return 0
    End Function

    'Returns an integer for the specified address in the Key Lok device. If Key device not installed or bad address returns 0
    Friend Function ReadInt(ByVal address As Integer) As Integer
        If (address > 55) Or (address < 0) Then
            _returnValue1 = 0
            ' Nothing for an Integer is 0.
            Return Nothing
        End If
        If CheckForKEYLOK() = True Then
            KTASK(READAUTH, READCODE1, READCODE2, READCODE3)
            KTASK(GETVARWORD, address, rnd.Next(), rnd.Next())
            Return ReturnInt
        End If
        Return 0
       
    End Function

    'writes a value to the keylok device. write is only successful if device installed
    Friend Sub Write(ByVal address As Integer, ByVal Value As Integer)
        If (address > 55) Or (address < 0) Then
            Exit Sub
        End If
        If CheckForKEYLOK() = True Then
            KTASK(READAUTH, READCODE1, READCODE2, READCODE3)
            ' Writing needs the read authorization and then the write authorization, in this
            ' order, before task 6.
            KTASK(WRITEAUTH, WRITECODE1, WRITECODE2, WRITECODE3)
            KTASK(WRITEVARWORD, address, Value, rnd.Next())
        End If
        Me.TerminateHaspConnection()
    End Sub

    '   writes a value to the specified bit in the specified address in the keylok device
    Friend Sub WriteBit(ByVal address As Integer, ByVal bit As Integer, ByVal value As Boolean)
        If (address > 55) Or (address < 0) Or (bit > 15) Or (bit < 0) Then
            _returnValue1 = 0
            Exit Sub
        End If
        If CheckForKEYLOK() = True Then
            Dim ToWrite As String = "0"
            Dim IntValue As Integer = Me.ReadInt(address)
            Dim ValueString As String = IntToBin(IntValue)
            If value = True Then
                ToWrite = "1"
            Else
                ToWrite = "0"
            End If
            ' Replaces the character for the bit, counted from the right. Setting bit 1 of
            ' "...101" gives "...111", which BinToInt turns into 7.
            ValueString = ValueString.Substring(0, ValueString.Length - bit - 1) & ToWrite & ValueString.Substring(ValueString.Length - bit)
            IntValue = BinToInt(ValueString)
            ' Write runs its own authorization sequence and ends the connection afterwards.
            Me.Write(address, IntValue)
        End If


    End Sub

    Friend Sub ClearKeyLok()
        If CheckForKEYLOK() = True Then
            Dim i As Integer
            KTASK(READAUTH, READCODE1, READCODE2, READCODE3)
            KTASK(WRITEAUTH, WRITECODE1, WRITECODE2, WRITECODE3)
            ' now clear all values
            For i = 0 To 58
                KTASK(WRITEVARWORD, i, 0, rnd.Next)
            Next
        End If
        Me.TerminateHaspConnection()
    End Sub

    ' Returns information based on first function call
    Friend Function CheckForKEYLOK() As Boolean
        ' This is the same handshake as IsCAIKey, so keep the two in step.
        Dim intINTA, intINTB, intINTC, intRot1, intRot2 As Integer
        KTASK(KLCHECK, ValidateCode1, ValidateCode2, ValidateCode3)
        ' Determine response to be sent back
        intRot1 = _returnValue2 And 7
        intRot2 = _returnValue1 And 15
        intINTA = _returnValue1 Xor _returnValue2
        RotateLeft(_returnValue1, intRot1)
        intINTC = _returnValue1 Xor READCODE3 Xor _returnValue2
        RotateLeft(_returnValue2, intRot2)
        intINTB = _returnValue2
        ' Do second function call
        KTASK(intINTC, intINTB, intINTA, 0)
        If (_returnValue1 < 0) Then
            _returnValue1 = _returnValue1 + 65536
        End If
        If (_returnValue2 < 0) Then
            _returnValue2 = _returnValue2 + 65536
        End If
        If (_returnValue1 <> ClientIDCode1) Or (_returnValue2 <> ClientIDCode2) Then
            Return False
        Else
            Return True
        End If
    End Function


    Dim ReturnInt As Integer
    ' Calls the API function and splits the return int into two
    ' integers and stores them into the private return value holders.
    ' Entering negative arguments converts the number to the
    ' negative value's true 2's complement value.
    Private Sub KTASK(ByVal arg1 As Integer, ByVal arg2 As Integer, ByVal arg3 As Integer, ByVal arg4 As Integer)
        Dim int1, int2, int3, int4, intRet, a As Integer
        'get 2's complement of numerical
        int1 = arg1
        ' Negative arguments are mapped to their 16-bit two's complement, so -1 is sent as 65535.
        If int1 < 0 Then int1 = (int1 + 65536)
        int2 = arg2
        If int2 < 0 Then int2 = (int2 + 65536)
        int3 = arg3
        If int3 < 0 Then int3 = (int3 + 65536)
        int4 = arg4
        If int4 < 0 Then int4 = (int4 + 65536)
        ' Call the API function
        intRet = KFUNC(int1, int2, int3, int4)
        ReturnInt = intRet
        ' Store the returned value in the two value holders
        a = intRet Mod 65536
        If a > 32767 Then a = (a - 65536)
        If a < -32768 Then a = (a + 65536)
        _returnValue1 = a
        _returnValue2 = CInt(Int(intRet / 65536))
    End Sub

    ' Use this function to follow the logic of this API DLL
    Private Sub RotateLeft(ByRef argument As Integer, ByVal count As Integer)
        Dim b, da, e As Integer
        da = argument
        For e = 1 To count
            ' &HFFFF8000 is -32768. The mask equals it only when da is negative, that is when bit
            ' 15 is set, and that bit is carried into bit 0.
            b = da And &HFFFF8000
            If b = &HFFFF8000 Then
                b = 1
            Else
                b = 0
            End If

            ' Doubling and then folding back into -32768..32767 keeps the value at 16 bits. For
            ' 16385 (bits 14 and 0 set), one step gives -32766, which is 0x8002.
            da = (da * 2)
            If da < -32768 Then da = (da + 65536)
            If da > 32767 Then da = (da - 65536)

            da = (da And &HFFFFFFFF) + b
        Next
        If da > 32767 Then
            da = (da - 65536)

        End If
        argument = da
    End Sub

    Private Function IntToBin(ByVal IntegerNumber As Integer) As String
        Dim tempnumber As Integer
        tempnumber = IntegerNumber
        'Start with a blank string
        Dim ResultString As String
        ResultString = ""
        Do
            Dim remainder As Integer
            remainder = tempnumber Mod 2
            ResultString = remainder & ResultString
            tempnumber = tempnumber \ 2
        Loop Until tempnumber = 0
        'Now, pad the string with leading zeros
        Return ("0000000000000000" & ResultString)
    End Function

    ' Converts a binary value into its integer equivalent
    ' In:   BinaryNumber - String holding binary value
    ' Out:  Integer equivalent
    Private Function BinToInt(ByVal BinaryNumber As String) As Integer
        ' Each character is weighted by its position from the right. Leading zeros add nothing, so
        ' padded IntToBin output converts back; "101" gives 5.
        Dim Length, Bits, Result As Integer
        'First, find out how many bits were specified
        Length = Len(BinaryNumber)
        'Now, calculate things...
        For Bits = 1 To Length
            'Start adding the value for the bit.
            Result = Result + (Val(Mid(BinaryNumber, Length - Bits + 1, 1)) * (2 ^ (Bits - 1)))
        Next
        'Return result
        Return Result
    End Function

    Friend Sub TerminateHaspConnection()
        ' KTASK sends task -1 as 65535.
        KTASK(TERMINATE, 0, 0, 0)
    End Sub

End Class
