' Holds a 123-byte block of device memory that starts at address 1698, and exposes it as typed,
' categorised properties for a property grid. ReadCommand gives the request text for that block.
' The reply goes to SetData, which fills the shared Data buffer. Every property then decodes from,
' or encodes into, its own fixed offsets in that buffer. Getters reflect the device only after
' SetData has run; before that the buffer is all zero, so dates read as 1 Jan 2000 and numbers as
' zero. Setters change only the local buffer, and nothing in this class sends it back.
Imports System.ComponentModel
Namespace HygroClip
    ''' <summary>
    ''' ExpandableObjectConverter lets a property grid open an instance and list its properties,
    ''' grouped by the Category attributes below.
    ''' </summary>
    <Description("FDA Info")> _
    <Serializable()> _
    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class DeviceFDAInfo
        Implements IReadProperty


        ''' <summary>
        ''' These are the start address and byte count of the block. Both go into ReadCommand, and
        ''' LENGTH also sizes Data, so the last field (offsets 119–122) ends exactly at the end of
        ''' the buffer.
        ''' </summary>
        Protected Const ADDRESS As Integer = 1698
        Protected Const LENGTH As Integer = 123
        ''' <summary>
        ''' Raw copy of the block, one element per device byte; every property reads and writes a
        ''' fixed slice of it.
        ''' </summary>
        Protected Data() As Byte


        Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
            Get
                ' The "000" format pads to at least three digits, so this yields "ERD
                ' 0;1698;123;".
                Return "ERD 0;" & Format(ADDRESS, "000") & ";" & Format(LENGTH, "000") & ";"
            End Get
        End Property

        ''' <summary>
        ''' Expects decimal byte values, each followed by a semicolon, such as "12;0;255;". That
        ''' splits into "12", "0", "255" and "", so stopping at Length - 2 skips the final empty
        ''' piece. Val turns each piece into a number that is stored as a byte. Elements beyond the
        ''' last piece keep whatever they held before.
        ''' </summary>
        Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
            Dim p() As String = DataString.Split(";")
            Dim x As Integer

            For x = 0 To p.Length - 2
                Data(x) = Val(p(x))
            Next
            ' Offset 8 is the original humidity count. A value of 255 there marks the whole block
            ' as blank, so it is cleared to zeros; dates, IDs and points then read as the base
            ' date and zero.
            If Data(8) = 255 Then
                For x = 0 To Data.Length - 1
                    Data(x) = 0
                Next
            End If
        End Sub

        ''' <summary>
        ''' Sizes Data to LENGTH bytes (indices 0 to 122), so properties can be read before any
        ''' reply arrives.
        ''' </summary>
        Sub New()
            ReDim Data(LENGTH - 1)
        End Sub

#Region "Memory Variables"
        <Category("OriginalHumi")> _
        Public Property OriginalHumiDate() As Date
            Get
                ' Dates are stored as an unsigned 32-bit count of 5-second steps since 1 Jan 2000
                ' 00:00. The all-ones value is treated as unset and shown as the base date.
                ' Example: a stored 720 gives 3600 seconds, so the result is 1 Jan 2000 01:00.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 0)
                If y = UInteger.MaxValue Then y = 0
                ' Multiplying a UInteger by the Integer 5 widens to Long in VB, so large counts do
                ' not overflow here.
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)

            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                ' The seconds since the base date are divided by 5 and rounded to the nearest step
                ' by the UInteger conversion, so 7 seconds becomes 1 and 8 seconds becomes 2. A
                ' date before 2000 gives a negative result, which the conversion rejects with an
                ' overflow.
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                ' GetBytes returns four bytes, so only offsets 0–3 are overwritten.
                Array.Copy(b, 0, Data, 0, b.Length)
            End Set
        End Property
        <Category("OriginalHumi")> _
        Public Property OriginalHumiID() As Integer
            Get
                ' The ID is a signed 32-bit value at offsets 4–7, in the host's BitConverter byte
                ' order.
                Return BitConverter.ToInt32(Data, 4)
            End Get
            Set(ByVal value As Integer)
                Dim b() As Byte
                b = BitConverter.GetBytes(value)
                Array.Copy(b, 0, Data, 4, b.Length)
            End Set
        End Property
        <Category("OriginalHumi")> _
        Public Property OriginalHumiCount() As Byte
            Get
                ' Clamped to 10, the number of slots in OriginalHumiPoints, so callers can use it
                ' as a loop bound. The setter stores any byte unchecked.
                Return Math.Min(Data(8), 10)
            End Get
            Set(ByVal value As Byte)
                Data(8) = value
            End Set
        End Property
        <Category("OriginalHumi")> _
        Public Property OriginalHumiPoints() As Single()
            Get
                Dim x(9) As Single
                Dim y As Integer
                Dim z As Short
                For y = 0 To 9
                    ' Each point is a signed 16-bit value in hundredths, two bytes apiece from
                    ' offset 10, so slot y sits at 10 + 2y; a stored 7550 reads as 75.5. All ten
                    ' slots are returned whatever the count says.
                    z = BitConverter.ToInt16(Data, 10 + (y * 2))
                    x(y) = z / 100
                Next
                Return x
            End Get
            Set(ByVal value() As Single)
                ' An array of any other length is ignored without error and the buffer is left
                ' unchanged.
                If value.Length = 10 Then
                    Dim b() As Byte
                    Dim x As Integer
                    Dim y As Short
                    For x = 0 To 9
                        ' Multiplying by 100 and converting to Short rounds to the nearest
                        ' hundredth; values beyond about ±327.67 overflow.
                        y = value(x) * 100
                        b = BitConverter.GetBytes(y)
                        ' Bytes are written in GetBytes order, so the getter's ToInt16 reads them
                        ' back unchanged.
                        Data(10 + (x * 2)) = b(0)
                        Data(11 + (x * 2)) = b(1)
                    Next
                End If
            End Set
        End Property
        <Category("OriginalTemp")> _
        Public Property OriginalTempDate() As Date
            Get
                ' Uses the same 5-second date encoding, here at offsets 40–43. The ID (44–47), the
                ' count (48) and the two points (49–52) follow directly.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 40)
                If y = UInteger.MaxValue Then y = 0
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)
            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                Array.Copy(b, 0, Data, 40, b.Length)
            End Set
        End Property
        <Category("OriginalTemp")> _
        Public Property OriginalTempID() As Integer
            Get
                Return BitConverter.ToInt32(Data, 44)
            End Get
            Set(ByVal value As Integer)
                Dim b() As Byte
                b = BitConverter.GetBytes(value)
                Array.Copy(b, 0, Data, 44, b.Length)
            End Set
        End Property
        <Category("OriginalTemp")> _
        Public Property OriginalTempCount() As Byte
            Get
                ' Clamped to 2 to match the two temperature point slots.
                Return Math.Min(Data(48), 2)
            End Get
            Set(ByVal value As Byte)
                Data(48) = value
            End Set
        End Property
        <Category("OriginalTemp")> _
        Public Property OriginalTempPoints() As Single()
            Get
                Dim x(1) As Single
                Dim y As Integer
                Dim z As Short
                For y = 0 To 1
                    ' Slot y sits at 49 + 2y, stored in hundredths like the humidity points.
                    z = BitConverter.ToInt16(Data, 49 + (y * 2))
                    x(y) = z / 100
                Next
                Return x
            End Get
            Set(ByVal value() As Single)
                ' Only a two-element array is accepted; other lengths are silently ignored.
                If value.Length = 2 Then
                    Dim b() As Byte
                    Dim x As Integer
                    Dim y As Short
                    For x = 0 To 1
                        y = value(x) * 100
                        b = BitConverter.GetBytes(y)
                        Data(49 + (x * 2)) = b(0)
                        Data(50 + (x * 2)) = b(1)
                    Next
                End If
            End Set
        End Property
        <Category("HumiAdjust")> _
        Public Property HumiAdjustDate() As Date
            Get
                ' The HumiAdjust block holds the date at 53–56, the ID at 57–60, the count at 61
                ' and ten points at 62–81.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 53)
                If y = UInteger.MaxValue Then y = 0
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)
            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                Array.Copy(b, 0, Data, 53, b.Length)
            End Set
        End Property
        <Category("HumiAdjust")> _
        Public Property HumiAdjustID() As Integer
            Get
                Return BitConverter.ToInt32(Data, 57)
            End Get
            Set(ByVal value As Integer)
                Dim b() As Byte
                b = BitConverter.GetBytes(value)
                Array.Copy(b, 0, Data, 57, b.Length)
            End Set
        End Property
        <Category("HumiAdjust")> _
        Public Property HumiAdjustCount() As Byte
            Get
                ' Clamped to 10 to match the ten HumiAdjust point slots.
                Return Math.Min(Data(61), 10)
            End Get
            Set(ByVal value As Byte)
                Data(61) = value
            End Set
        End Property
        <Category("HumiAdjust")> _
        Public Property HumiAdjustPoints() As Single()
            Get
                Dim x(9) As Single
                Dim y As Integer
                Dim z As Short
                For y = 0 To 9
                    ' Slot y sits at 62 + 2y, in hundredths.
                    z = BitConverter.ToInt16(Data, 62 + (y * 2))
                    x(y) = z / 100
                Next
                Return x
            End Get
            Set(ByVal value() As Single)
                If value.Length = 10 Then
                    Dim b() As Byte
                    Dim x As Integer
                    Dim y As Short
                    For x = 0 To 9
                        y = value(x) * 100
                        b = BitConverter.GetBytes(y)
                        Data(62 + (x * 2)) = b(0)
                        Data(63 + (x * 2)) = b(1)
                    Next
                End If
            End Set
        End Property
        <Category("TempAdjust")> _
        Public Property TempAdjustDate() As Date
            Get
                ' The TempAdjust block holds the date at 82–85, the ID at 86–89, the count at 90
                ' and two points at 91–94.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 82)
                If y = UInteger.MaxValue Then y = 0
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)
            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                Array.Copy(b, 0, Data, 82, b.Length)
            End Set
        End Property
        <Category("TempAdjust")> _
        Public Property TempAdjustID() As Integer
            Get
                Return BitConverter.ToInt32(Data, 86)
            End Get
            Set(ByVal value As Integer)
                Dim b() As Byte
                b = BitConverter.GetBytes(value)
                Array.Copy(b, 0, Data, 86, b.Length)
            End Set
        End Property
        <Category("TempAdjust")> _
        Public Property TempAdjustCount() As Byte
            Get
                ' Clamped to 2 to match the two TempAdjust point slots.
                Return Math.Min(Data(90), 2)
            End Get
            Set(ByVal value As Byte)
                Data(90) = value
            End Set
        End Property
        <Category("TempAdjust")> _
        Public Property TempAdjustPoints() As Single()
            Get
                Dim x(1) As Single
                Dim y As Integer
                Dim z As Short
                For y = 0 To 1
                    z = BitConverter.ToInt16(Data, 91 + (y * 2))
                    x(y) = z / 100
                Next
                Return x
            End Get
            Set(ByVal value() As Single)
                If value.Length = 2 Then
                    Dim b() As Byte
                    Dim x As Integer
                    Dim y As Short
                    For x = 0 To 1
                        y = value(x) * 100
                        b = BitConverter.GetBytes(y)
                        Data(91 + (x * 2)) = b(0)
                        Data(92 + (x * 2)) = b(1)
                    Next
                End If
            End Set
        End Property
        Public Property UpdateDate() As Date
            Get
                ' The remaining date/ID pairs follow back to back from offset 95, eight bytes
                ' each. They have no Category attribute, so a property grid lists them under its
                ' default Misc group.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 95)
                If y = UInteger.MaxValue Then y = 0
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)
            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                Array.Copy(b, 0, Data, 95, b.Length)
            End Set
        End Property
        Public Property UpdateID() As Integer
            Get
                Return BitConverter.ToInt32(Data, 99)
            End Get
            Set(ByVal value As Integer)
                Dim b() As Byte
                b = BitConverter.GetBytes(value)
                Array.Copy(b, 0, Data, 99, b.Length)
            End Set
        End Property
        Public Property PropertyDate() As Date
            Get
                ' PropertyDate and PropertyID occupy offsets 103–110.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 103)
                If y = UInteger.MaxValue Then y = 0
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)
            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                Array.Copy(b, 0, Data, 103, b.Length)
            End Set
        End Property
        Public Property PropertyID() As Integer
            Get
                Return BitConverter.ToInt32(Data, 107)
            End Get
            Set(ByVal value As Integer)
                Dim b() As Byte
                b = BitConverter.GetBytes(value)
                Array.Copy(b, 0, Data, 107, b.Length)
            End Set
        End Property
        Public Property RecordingDate() As Date
            Get
                ' RecordingDate and RecordingID occupy offsets 111–118.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 111)
                If y = UInteger.MaxValue Then y = 0
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)
            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                Array.Copy(b, 0, Data, 111, b.Length)
            End Set
        End Property
        Public Property RecordingID() As Integer
            Get
                Return BitConverter.ToInt32(Data, 115)
            End Get
            Set(ByVal value As Integer)
                Dim b() As Byte
                b = BitConverter.GetBytes(value)
                Array.Copy(b, 0, Data, 115, b.Length)
            End Set
        End Property
        Public Property AquireDate() As Date
            Get
                ' Offsets 119–122 are the last four bytes of the 123-byte buffer, and this date
                ' has no ID after it.
                Dim y As UInteger = BitConverter.ToUInt32(Data, 119)
                If y = UInteger.MaxValue Then y = 0
                Return New System.DateTime(2000, 1, 1).AddSeconds(y * 5)
            End Get
            Set(ByVal value As Date)
                Dim b() As Byte
                Dim y As UInteger = DateDiff(DateInterval.Second, New System.DateTime(2000, 1, 1), value) / 5
                b = BitConverter.GetBytes(y)
                Array.Copy(b, 0, Data, 119, b.Length)
            End Set
        End Property
#End Region

    End Class
End Namespace
