' Keeps a 20-byte relay configuration block and maps parts of it to grouped properties. Alarm
' triggers are bits in bytes 0 and 1, and release conditions are bits in byte 3. Delay and timeout
' are 16-bit values, the daily time window is stored as minutes since midnight, and weekday and
' window-enable flags share byte 14. Every property reads and writes the same Data array directly,
' so the block is the only state. SetData loads it from a device buffer at an offset and GetData
' copies it back, and bytes that no property touches survive that round trip.
Imports System.ComponentModel

Namespace HP23
<Serializable(),TypeConverter(GetType(ExpandableObjectConverter))> _
Public Class RelaisSettings

    ''' <summary>
    ''' Twenty bytes, indexes 0 to 19; the size must match the loop bounds in SetData and GetData.
    ''' </summary>
    Protected Data(19) As Byte

#Region "HumiTempCalc 1 2 Diff"

    <Category("Relais")> _
    Public Property OnHumiAlarm1() As Boolean
        Get
            ' Tests only bit 0 of byte 0, so other flags set in the same byte do not affect the
            ' result.
            If CBool(Data(0) And &H1) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Setting ORs the bit in, and clearing ANDs with its complement (&HFE is every bit
            ' except bit 0), so neighbouring flags in the byte stay as they are; for example &H06
            ' becomes &H07 when set and stays &H06 when cleared.
            If Value Then
                Data(0) = Data(0) Or &H1
            Else
                Data(0) = Data(0) And &HFE
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property OnTempAlarm1() As Boolean
        Get
            If CBool(Data(0) And &H2) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H2
            Else
                Data(0) = Data(0) And &HFD
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property OnCalcAlarm1() As Boolean
        Get
            If CBool(Data(0) And &H4) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H4
            Else
                Data(0) = Data(0) And &HFB
            End If
        End Set
    End Property

    ''' <summary>
    ''' The second alarm group uses the same bit layout as the first (1 humidity, 2 temperature, 4
    ''' calculated), but in byte 1 instead of byte 0.
    ''' </summary>
    <Category("Relais")> _
    Public Property OnHumiAlarm2() As Boolean
        Get
            If CBool(Data(1) And &H1) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H1
            Else
                Data(1) = Data(1) And &HFE
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property OnTempAlarm2() As Boolean
        Get
            If CBool(Data(1) And &H2) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H2
            Else
                Data(1) = Data(1) And &HFD
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property OnCalcAlarm2() As Boolean
        Get
            If CBool(Data(1) And &H4) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H4
            Else
                Data(1) = Data(1) And &HFB
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Release flags are bits 0 and 1 of byte 3; no property maps bytes 2, 4 or 5.
    ''' </summary>
    <Category("Relais")> _
    Public Property OffAfterTimeout() As Boolean
        Get
            If CBool(Data(3) And &H1) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(3) = Data(3) Or &H1
            Else
                Data(3) = Data(3) And &HFE
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property OffWhenAlarmEnds() As Boolean
        Get
            If CBool(Data(3) And &H2) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(3) = Data(3) Or &H2
            Else
                Data(3) = Data(3) And &HFD
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property OnDelay() As UShort
        Get
            ' Unsigned 16-bit value at bytes 6-7, range 0 to 65535; this code does not fix its
            ' unit.
            Return BitConverter.ToUInt16(Data, 6)
        End Get
        Set(ByVal Value As UShort)
            ' GetBytes splits the value in the machine's byte order, and ToUInt16 in the getter
            ' reverses it; for example, 300 becomes &H2C, &H01 on a little-endian machine.
            Dim v() As Byte = BitConverter.GetBytes(Value)
            Data(6) = v(0)
            Data(7) = v(1)
        End Set
    End Property

    <Category("Relais")> _
    Public Property Timeout() As UShort
        Get
            Return BitConverter.ToUInt16(Data, 8)
        End Get
        Set(ByVal Value As UShort)
            Dim v() As Byte = BitConverter.GetBytes(Value)
            Data(8) = v(0)
            Data(9) = v(1)
        End Set
    End Property

    <Category("Relais")> _
    Public Property TimeWindowBegin() As Date
        Get
            ' Only minutes are stored, so the date part is fixed to 1 January 2000; a stored 450
            ' reads back as 07:30 on that day, and a negative value or one of 1440 or more lands
            ' on another day.
            Return #1/1/2000#.AddMinutes(BitConverter.ToInt16(Data, 10))
        End Get
        Set(ByVal Value As Date)
            ' The date of Value is discarded and only its time of day kept; TotalMinutes is a
            ' Double, so seconds are rounded to whole minutes when narrowed to Short, for example
            ' 07:30:40 stores 451.
            Dim V As Short = Value.TimeOfDay.TotalMinutes
            Dim VB() As Byte = BitConverter.GetBytes(V)
            Data(10) = VB(0)
            Data(11) = VB(1)
        End Set
    End Property

    <Category("Relais")> _
    Public Property TimeWindowEnd() As Date
        Get
            ' Same minute encoding as TimeWindowBegin, at bytes 12-13.
            Return #1/1/2000#.AddMinutes(BitConverter.ToInt16(Data, 12))
        End Get
        Set(ByVal Value As Date)
            Dim V As Short = Value.TimeOfDay.TotalMinutes
            Dim VB() As Byte = BitConverter.GetBytes(V)
            Data(12) = VB(0)
            Data(13) = VB(1)
        End Set
    End Property

    ''' <summary>
    ''' Byte 14 packs Monday to Sunday into bits 0 to 6 (&amp;H1 up to &amp;H40), and bit 7 belongs
    ''' to EnableTimeWindow.
    ''' </summary>
    <Category("Relais")> _
    Public Property Monday() As Boolean
        Get
            If CBool(Data(14) And &H1) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H1
            Else
                Data(14) = Data(14) And &HFE
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property Tuesday() As Boolean
        Get
            If CBool(Data(14) And &H2) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H2
            Else
                Data(14) = Data(14) And &HFD
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property Wednesday() As Boolean
        Get
            If CBool(Data(14) And &H4) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H4
            Else
                Data(14) = Data(14) And &HFB
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property Thursday() As Boolean
        Get
            If CBool(Data(14) And &H8) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H8
            Else
                Data(14) = Data(14) And &HF7
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property Friday() As Boolean
        Get
            If CBool(Data(14) And &H10) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H10
            Else
                Data(14) = Data(14) And &HEF
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property Saturday() As Boolean
        Get
            If CBool(Data(14) And &H20) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H20
            Else
                Data(14) = Data(14) And &HDF
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property Sunday() As Boolean
        Get
            If CBool(Data(14) And &H40) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H40
            Else
                Data(14) = Data(14) And &HBF
            End If
        End Set
    End Property

    <Category("Relais")> _
    Public Property EnableTimeWindow() As Boolean
        Get
            If CBool(Data(14) And &H80) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(14) = Data(14) Or &H80
            Else
                ' Clearing with &H7F drops only the top bit, so all seven weekday flags are kept.
                Data(14) = Data(14) And &H7F
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies DeviceData from StartIndex to StartIndex+19 into the block; the array needs at least
    ''' StartIndex+20 elements, or the loop throws IndexOutOfRangeException after a partial copy.
    ''' </summary>
    Protected Friend Sub SetData(ByRef DeviceData() As Byte, ByVal StartIndex As Integer)
        For i As Integer = 0 To 19
            Data(i) = DeviceData(StartIndex + i)
        Next i
    End Sub

    ''' <summary>
    ''' Writes the whole block back at the given offset, overwriting all 20 bytes there, including
    ''' those no property changed; passing the StartIndex used for SetData keeps each property at
    ''' its original device position.
    ''' </summary>
    Protected Friend Sub GetData(ByRef DeviceData() As Byte, ByVal StartIndex As Integer)
        For i As Integer = 0 To 19
            DeviceData(StartIndex + i) = Data(i)
        Next i
    End Sub

End Class
End Namespace
