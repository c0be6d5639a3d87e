''' <summary>
''' Holds a device serial and a list of licence entries, each an address, a bit number and two
''' random doubles, with three running checksums kept in step with that list. AddLicense draws two
''' randoms below 100000, appends a new entry and folds the address, bit and rounded randoms into
''' the checksums, even for a pair already added. Both classes are serializable, so the whole graph,
''' entries included, can be written to a stream; the random generator is left out of it. The
''' checksums start from fixed seeds and never include the serial.
''' </summary>
<System.SerializableAttribute()> _
Public Class KeyLokLic
     Private m_Address As Integer
    Private m_Rand1 As Double

    Private m_Bit As Integer
    Private m_Rand2 As Double
    Public ReadOnly Property p_Address() As Integer
        Get
            Return m_Address
        End Get
    End Property
    Public ReadOnly Property p_bit() As Integer
        Get
            Return m_Bit
        End Get
    End Property
    ''' <summary>
    ''' CInt rounds halves to even, as Math.Round does by default, so this returns exactly the
    ''' amount AddLicense added to the checksums; 12.5 gives 12 and 13.5 gives 14.
    ''' </summary>
    Public ReadOnly Property p_rand1() As Integer
        Get
            Return CInt(m_Rand1)
        End Get
    End Property

    Public ReadOnly Property p_rand2() As Integer
        Get
            Return CInt(m_Rand2)
        End Get
    End Property

        Sub New(ByVal Address As Integer, ByVal Bit As Integer, ByVal rnd1 As Double, ByVal rnd2 As Double)
        m_Rand1 = rnd1
        m_Address = Address
        m_Bit = Bit
        m_Rand2 = rnd2
    End Sub
End Class
<System.SerializableAttribute()> _
Public Class DataFile
    <System.NonSerializedAttribute()> Dim m_rand As New Random
    Public m_DataArray As ArrayList
    Private m_DeviceSerial As Integer
    Private m_CheckSum1 As Integer = 374512
    Private m_CheckSum2 As Integer = 195234
    Private m_CheckSum3 As Integer = 502386
    Public Property DeviceSerial() As Integer
        Get
            Return m_DeviceSerial
        End Get
        Set(ByVal Value As Integer)
            m_DeviceSerial = Value
        End Set
    End Property
    Public ReadOnly Property CheckSum1() As Integer
        Get
            Return m_CheckSum1
        End Get
    End Property
    Public ReadOnly Property CheckSum2() As Integer
        Get
            Return m_CheckSum2
        End Get
    End Property
    Public ReadOnly Property CheckSum3() As Integer
        Get
            Return m_CheckSum3
        End Get
    End Property
    Public Sub New(ByVal SerialNum As Integer)
        m_DataArray = New ArrayList
        m_DeviceSerial = SerialNum
    End Sub
    Public Sub AddLicense(ByVal Address As Integer, ByVal bit As Integer)
        Dim Rand1 As Double = m_rand.NextDouble() * 100000
        Dim Rand2 As Double = m_rand.NextDouble() * 100000
        m_DataArray.Add(New KeyLokLic(Address, bit, Rand1, Rand2))
        m_CheckSum1 = m_CheckSum1 + Address + bit
        ' With Address 2, bit 3 and Rand1 12.6 the sum grows by 3 + 13 - 2 = 14; CInt throws
        ' OverflowException if the result leaves the Integer range.
        m_CheckSum2 = CInt(m_CheckSum2 + bit + Math.Round(Rand1) - Address)
        m_CheckSum3 = CInt(m_CheckSum3 + Math.Round(Rand1) + bit - Math.Round(Rand2))
    End Sub
End Class
