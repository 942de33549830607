' Maps a 123-byte block of device memory, starting at ADDRESS, onto typed properties for the
' OriginalHumi, OriginalTemp, HumiAdjust and TempAdjust groups plus several date and ID pairs.
' SetData fills the Data buffer from a semicolon-separated list of byte values. Every getter and
' setter then reads or writes fixed offsets of that same buffer. GetData splits the buffer back
' into 26-byte chunks, paired index by index with the commands from WriteCommand. Dates are UInt32
' counts of 5-second steps after a fixed epoch, and points are Int16 hundredths, so the properties
' only mean something after SetData.
Imports System.ComponentModel

Namespace HygroClip


<Serializable()> _
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
<Description("FDA")> _
Friend Class DeviceFDAInfoEx
    Implements IReadProperty
    Implements IWriteProperty

    ''' <summary>
    ''' Device memory address of byte 0 of Data; ReadCommand sends it unchanged and GetData adds 26
    ''' per chunk, so chunk 1 starts at 1724.
    ''' </summary>
    Protected Const ADDRESS As Integer = 1698
    ''' <summary>
    ''' Block size in bytes; the property offsets run from 0 to 122 with no gap, so changing this
    ''' means re-laying every offset below.
    ''' </summary>
    Protected Const LENGTH As Integer = 123
    ''' <summary>
    ''' Backing buffer of LENGTH bytes (indices 0 to 122) shared by every property; its contents
    ''' come only from SetData or the setters.
    ''' </summary>
    Protected Data(LENGTH - 1) As Byte

#Region "OriginalHumi"

    ''' <summary>
    ''' Group layout: date at 0-3, ID at 4-7, OriginalHumiCount at 8, OriginalTempKompCount at 9,
    ''' ten humidity points at 10-29 and five TempKomp points at 30-39.
    ''' </summary>
    <Category("OriginalHumi")> _
    Public Property OriginalHumiDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 0)
            ' A field of four 255 bytes reads as zero, so an unwritten date shows the epoch itself
            ' rather than a date far in the future.
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            ' Each stored unit is 5 seconds, so a stored 720 gives 3600 seconds, one hour after
            ' the epoch; UInt32 times Integer widens to Long, so the product cannot overflow.
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            ' DateDiff gives whole seconds as a Long, and / is floating division, so the
            ' assignment to UInt32 rounds to the nearest 5-second step (8 s gives 1.6, stored as
            ' 2). The date must not precede the epoch.
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            ' Only the four bytes at offset 0 change; the rest of the buffer must already hold the
            ' block so that GetData writes a consistent image.
            Array.Copy(Bytes, 0, Data, 0, 4)
        End Set
    End Property

    <Category("OriginalHumi")> _
    Public Property OriginalHumiID() As Int32
        Get
            ' Signed Int32 in BitConverter byte order; no unwritten marker is handled, so four 255
            ' bytes read as -1.
            Return BitConverter.ToInt32(Data, 4)
        End Get
        Set(ByVal Value As Int32)
            Dim Bytes() As Byte
            Bytes = BitConverter.GetBytes(Value)
            Array.Copy(Bytes, 0, Data, 4, 4)
        End Set
    End Property

    <Category("OriginalHumi")> _
    Public Property OriginalHumiCount() As Byte
        Get
            ' Clamped to the ten point slots so callers can index OriginalHumiPoints by this
            ' count, and a raw 255 reads as 10; Math.Min returns Integer, which is narrowed back
            ' to Byte.
            Return Math.Min(Data(8), 10)
        End Get
        Set(ByVal Value As Byte)
            ' Written unclamped, so a value above 10 is stored but still reads back as 10.
            Data(8) = Value
        End Set
    End Property

    <Category("OriginalHumi")> _
    Public Property OriginalTempKompCount() As Byte
        Get
            ' Clamped to the five TempKomp point slots, in the same way as the humidity count.
            Return Math.Min(Data(9), 5)
        End Get
        Set(ByVal Value As Byte)
            Data(9) = Value
        End Set
    End Property

    <Category("OriginalHumi")> _
    Public Property OriginalHumiPoints() As Single()
        Get
            ' Returns all ten slots whatever OriginalHumiCount says; slots past the count hold
            ' whatever bytes are in the buffer.
            Dim Result(9) As Single
            Dim I As Integer
            Dim Values As Short
            For I = 0 To 9
                Values = BitConverter.ToInt16(Data, 10 + I * 2)
                ' Points are signed hundredths: raw 4550 gives 45.5 and raw -1234 gives -12.34.
                Result(I) = Values / 100
            Next
            Return Result
        End Get
        Set(ByVal Value As Single())
            ' An array of any other length is ignored without error and leaves the stored points
            ' as they were.
            If Value.Length = 10 Then
                Dim I As Integer
                Dim Values As Short
                Dim Bytes() As Byte
                For I = 0 To 9
                    ' The conversion from Single to Short rounds to the nearest hundredth; the
                    ' scaled value must fit Int16, which is about -327.68 to 327.67.
                    Values = Value(I) * 100
                    Bytes = BitConverter.GetBytes(Values)
                    ' Low byte then high byte as GetBytes yields them, mirroring the ToInt16 read
                    ' in the getter.
                    Data(10 + I * 2) = Bytes(0)
                    Data(11 + I * 2) = Bytes(1)
                Next
            End If
        End Set
    End Property

    <Category("OriginalHumi")> _
    Public Property OriginalTempKompPoints() As Single()
        Get
            ' Five TempKomp points at offsets 30-39, scaled and read exactly like the humidity
            ' points.
            Dim Result(4) As Single
            Dim I As Integer
            Dim Values As Short
            For I = 0 To 4
                Values = BitConverter.ToInt16(Data, 30 + I * 2)
                Result(I) = Values / 100
            Next
            Return Result
        End Get
        Set(ByVal Value As Single())
            ' Only a five-element array is accepted; anything else leaves bytes 30-39 untouched.
            If Value.Length = 5 Then
                Dim I As Integer
                Dim Values As Short
                Dim Bytes() As Byte
                For I = 0 To 4
                    Values = Value(I) * 100
                    Bytes = BitConverter.GetBytes(Values)
                    Data(30 + I * 2) = Bytes(0)
                    Data(31 + I * 2) = Bytes(1)
                Next
            End If
        End Set
    End Property

#End Region

#Region "OriginalTemp"

    ''' <summary>
    ''' Group layout: date at 40-43, ID at 44-47, count at 48 and two points at 49-52, starting
    ''' right after the TempKomp points.
    ''' </summary>
    <Category("OriginalTemp")> _
    Public Property OriginalTempDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 40)
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            Array.Copy(Bytes, 0, Data, 40, 4)
        End Set
    End Property

    <Category("OriginalTemp")> _
    Public Property OriginalTempID() As Int32
        Get
            Return BitConverter.ToInt32(Data, 44)
        End Get
        Set(ByVal Value As Int32)
            Dim Bytes() As Byte
            Bytes = BitConverter.GetBytes(Value)
            Array.Copy(Bytes, 0, Data, 44, 4)
        End Set
    End Property

    <Category("OriginalTemp")> _
    Public Property OriginalTempCount() As Byte
        Get
            ' Clamped to the two point slots of this group.
            Return Math.Min(Data(48), 2)
        End Get
        Set(ByVal Value As Byte)
            Data(48) = Value
        End Set
    End Property

    <Category("OriginalTemp")> _
    Public Property OriginalTempPoints() As Single()
        Get
            Dim Result(1) As Single
            Dim I As Integer
            Dim Values As Short
            For I = 0 To 1
                Values = BitConverter.ToInt16(Data, 49 + I * 2)
                Result(I) = Values / 100
            Next
            Return Result
        End Get
        Set(ByVal Value As Single())
            ' Only a two-element array is written; any other length changes nothing.
            If Value.Length = 2 Then
                Dim I As Integer
                Dim Values As Short
                Dim Bytes() As Byte
                For I = 0 To 1
                    Values = Value(I) * 100
                    Bytes = BitConverter.GetBytes(Values)
                    Data(49 + I * 2) = Bytes(0)
                    Data(50 + I * 2) = Bytes(1)
                Next
            End If
        End Set
    End Property

#End Region

#Region "HumiAdjust"

    ''' <summary>
    ''' Group layout: date at 53-56, ID at 57-60, count at 61 and ten points at 62-81, all encoded
    ''' like OriginalHumi.
    ''' </summary>
    <Category("HumiAdjust")> _
    Public Property HumiAdjustDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 53)
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            Array.Copy(Bytes, 0, Data, 53, 4)
        End Set
    End Property

    <Category("HumiAdjust")> _
    Public Property HumiAdjustID() As Int32
        Get
            Return BitConverter.ToInt32(Data, 57)
        End Get
        Set(ByVal Value As Int32)
            Dim Bytes() As Byte
            Bytes = BitConverter.GetBytes(Value)
            Array.Copy(Bytes, 0, Data, 57, 4)
        End Set
    End Property

    <Category("HumiAdjust")> _
    Public Property HumiAdjustCount() As Byte
        Get
            ' Clamped to the ten HumiAdjust point slots.
            Return Math.Min(Data(61), 10)
        End Get
        Set(ByVal Value As Byte)
            Data(61) = Value
        End Set
    End Property

    <Category("HumiAdjust")> _
    Public Property HumiAdjustPoints() As Single()
        Get
            Dim Result(9) As Single
            Dim I As Integer
            Dim Values As Short
            For I = 0 To 9
                Values = BitConverter.ToInt16(Data, 62 + I * 2)
                Result(I) = Values / 100
            Next
            Return Result
        End Get
        Set(ByVal Value As Single())
            If Value.Length = 10 Then
                Dim I As Integer
                Dim Values As Short
                Dim Bytes() As Byte
                For I = 0 To 9
                    Values = Value(I) * 100
                    Bytes = BitConverter.GetBytes(Values)
                    Data(62 + I * 2) = Bytes(0)
                    Data(63 + I * 2) = Bytes(1)
                Next
            End If
        End Set
    End Property

#End Region

#Region "TempAdjust"

    ''' <summary>
    ''' Group layout: date at 82-85, ID at 86-89, count at 90 and two points at 91-94.
    ''' </summary>
    <Category("TempAdjust")> _
    Public Property TempAdjustDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 82)
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            Array.Copy(Bytes, 0, Data, 82, 4)
        End Set
    End Property

    <Category("TempAdjust")> _
    Public Property TempAdjustID() As Int32
        Get
            Return BitConverter.ToInt32(Data, 86)
        End Get
        Set(ByVal Value As Int32)
            Dim Bytes() As Byte
            Bytes = BitConverter.GetBytes(Value)
            Array.Copy(Bytes, 0, Data, 86, 4)
        End Set
    End Property

    <Category("TempAdjust")> _
    Public Property TempAdjustCount() As Byte
        Get
            ' Clamped to the two TempAdjust point slots.
            Return Math.Min(Data(90), 2)
        End Get
        Set(ByVal Value As Byte)
            Data(90) = Value
        End Set
    End Property

    <Category("TempAdjust")> _
    Public Property TempAdjustPoints() As Single()
        Get
            Dim I As Integer
            Dim Values As Short
            Dim Result(1) As Single
            For I = 0 To 1
                Values = BitConverter.ToInt16(Data, 91 + I * 2)
                Result(I) = Values / 100
            Next I
            Return Result
        End Get
        Set(ByVal Value As Single())
            If Value.Length = 2 Then
                Dim I As Integer
                Dim Values As Short
                Dim Bytes() As Byte
                For I = 0 To 1
                    Values = Value(I) * 100
                    Bytes = BitConverter.GetBytes(Values)
                    Data(91 + I * 2) = Bytes(0)
                    Data(92 + I * 2) = Bytes(1)
                Next
            End If
        End Set
    End Property

#End Region

#Region "General"

    ''' <summary>
    ''' The date and ID pairs from offset 95 to 122 use the same 5-second epoch encoding; AquireDate
    ''' at 119-122 ends the block and has no ID.
    ''' </summary>
    Public Property UpdateDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 95)
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            Array.Copy(Bytes, 0, Data, 95, 4)
        End Set
    End Property

    Public Property UpdateID() As Int32
        Get
            Return BitConverter.ToInt32(Data, 99)
        End Get
        Set(ByVal Value As Int32)
            Dim Bytes() As Byte
            Bytes = BitConverter.GetBytes(Value)
            Array.Copy(Bytes, 0, Data, 99, 4)
        End Set
    End Property

    Public Property PropertyDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 103)
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            Array.Copy(Bytes, 0, Data, 103, 4)
        End Set
    End Property

    Public Property PropertyID() As Int32
        Get
            Return BitConverter.ToInt32(Data, 107)
        End Get
        Set(ByVal Value As Int32)
            Dim Bytes() As Byte
            Bytes = BitConverter.GetBytes(Value)
            Array.Copy(Bytes, 0, Data, 107, 4)
        End Set
    End Property

    Public Property RecordingDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 111)
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            Array.Copy(Bytes, 0, Data, 111, 4)
        End Set
    End Property

    Public Property RecordingID() As Int32
        Get
            Return BitConverter.ToInt32(Data, 115)
        End Get
        Set(ByVal Value As Int32)
            Dim Bytes() As Byte
            Bytes = BitConverter.GetBytes(Value)
            Array.Copy(Bytes, 0, Data, 115, 4)
        End Set
    End Property

    Public Property AquireDate() As Date
        Get
            Dim Value As UInt32 = BitConverter.ToUInt32(Data, 119)
            If Value = UInt32.MaxValue Then
                Value = 0
            End If
            Return New Date(630822816000000000).AddSeconds(Value * 5)
        End Get
        Set(ByVal Value As Date)
            Dim SecondsSince2000 As UInt32
            Dim Bytes() As Byte
            SecondsSince2000 = DateDiff(DateInterval.Second, New Date(630822816000000000), Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 5
            Bytes = BitConverter.GetBytes(SecondsSince2000)
            Array.Copy(Bytes, 0, Data, 119, 4)
        End Set
    End Property

#End Region

#Region "Interface Methods"

    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            ' Requests LENGTH bytes from ADDRESS; the "000" format only pads, so 1698 stays four
            ' digits and the command reads ERD 0;1698;123;.
            Return "ERD 0;" & Format(ADDRESS, "000") & ";" & Format(LENGTH, "000") & ";"
        End Get
    End Property

    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            ' One EWR per chunk: floor(122 / 26) = 4 gives indices 0 to 4, five commands, which
            ' matches the five strings GetData returns.
            Dim Temp(Math.Floor((LENGTH - 1) / 26)) As String
            Dim I As Integer
            For I = 0 To Math.Floor((LENGTH - 1) / 26)
                Temp(I) = "EWR"
            Next
            Return Temp
        End Get
    End Property

    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        ' Expects one byte value per field followed by a trailing separator; the last split
        ' element is that empty tail and is skipped.
        Dim Temp() As String = DataString.Split(";")
        Dim I As Integer
        ' Fewer values than LENGTH leave the remaining bytes as they were; more than 123 values
        ' would run past the end of Data.
        For I = 0 To Temp.Length - 2
            ' Val parses the leading number of each field, and the resulting Double is narrowed to
            ' Byte, so each value must be between 0 and 255.
            Data(I) = Val(Temp(I))
        Next
        ' A 255 in the OriginalHumi count byte marks an unwritten block; the whole buffer is
        ' zeroed, so dates decode to the epoch and counts to 0.
        If Data(8) = 255 Then
            For I = 0 To Data.Length - 1
                Data(I) = 0
            Next
        End If
    End Sub

    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim Result(Math.Floor((LENGTH - 1) / 26)) As String
        Dim I, J As Integer
        For I = 0 To Math.Floor((LENGTH - 1) / 26)
            ' Each chunk begins with 0; and its own start address, 26 bytes further per chunk:
            ' chunk 0 is at 1698 and chunk 4 at 1802.
            Result(I) = "0;" & Format(ADDRESS + (I * 26), "0000") & ";"
            For J = 0 To 25
                ' The last chunk stops at the end of the buffer, so chunk 4 carries bytes 104-122,
                ' which is 19 values instead of 26.
                If (26 * I + J) >= LENGTH Then Exit For
                ' Each byte is zero-padded to three digits and followed by a semicolon, so 7
                ' becomes 007;.
                Result(I) &= Format(Data(26 * I + J), "000") & ";"
            Next
        Next
        Return Result
    End Function
#End Region

End Class

End Namespace
