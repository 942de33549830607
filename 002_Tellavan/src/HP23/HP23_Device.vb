' Four classes wrap data blocks exchanged with a device through text commands. Each supplies a
' ReadCommand string and a SetData method that parses the reply into a protected array or list,
' and the writable ones add WriteCommand and GetData to turn that state back into command
' payloads. DeviceStatusInfo reads a semicolon-separated field list, while DeviceLogSettings and
' DeviceFDAInfoEx keep raw byte images filled from hex text and edited through typed properties.
' DeviceLogFile decodes a hex dump of 16-bit words into time-stamped entries, and its SetData
' reads probe flags, mode and interval from its DeviceLogSettings, so StatusInfo and ReadFileSize
' must be set before it runs. Every timestamp counts seconds from the same fixed tick value passed
' to New DateTime.
Imports System
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace HP23

''' <summary>
''' Read-only view of one status reply: every property parses one semicolon-separated field by
''' position, and Val turns a missing or non-numeric field into 0.
''' </summary>
<System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> _
Public Class DeviceStatusInfo
    Implements IReadProperty
    ''' <summary>
    ''' Values come straight from field 3 of the reply, so a number outside 0 to 3 yields an enum
    ''' value with no name.
    ''' </summary>
    Public Enum eBattStatus As Integer
        BATTERY_MISSING = 0
        BATTERY_EMPTY = 1
        BATTERY_LOW = 2
        BATTERY_OK = 3
    End Enum

    ''' <summary>
    ''' Reply fields by position, index 0 to 18 are used; kept as text and converted on every
    ''' property read.
    ''' </summary>
    Protected Data() As String

    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            ReadCommand = "RDS"
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property DeviceTime() As DateTime
        Get
            ' Field 0 is a count of seconds added to the fixed epoch tick value, e.g. "3600" gives
            ' the epoch plus one hour.
            DeviceTime = New DateTime(630822816000000000).AddSeconds(Val(Data(0)))
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property BatteryVoltage() As Integer
        Get
            BatteryVoltage = Val(Data(1))
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property SupplyVoltage() As Integer
        Get
            SupplyVoltage = Val(Data(2))
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property BatteryStatus() As eBattStatus
        Get
            BatteryStatus = Val(Data(3))
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property SupplyStatus() As Boolean
        Get
            ' Only the exact value 1 counts as true; 0, 2 or a "?" placeholder all give False.
            If Val(Data(4)) = 1 Then
                SupplyStatus = True
            Else
                SupplyStatus = False
            End If
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property ChargeStatus() As Boolean
        Get
            If Val(Data(5)) = 1 Then
                ChargeStatus = True
            Else
                ChargeStatus = False
            End If
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property Logging() As Boolean
        Get
            If Val(Data(6)) = 1 Then
                Logging = True
            Else
                Logging = False
            End If
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property LoggFileSize() As Integer
        Get
            LoggFileSize = Val(Data(7))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize1() As Integer
        Get
            ' Fields 8 to 15 hold the eight batch sizes in order; GetBatchSize maps indices 0 to 7
            ' onto them.
            BatchSize1 = Val(Data(8))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize2() As Integer
        Get
            BatchSize2 = Val(Data(9))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize3() As Integer
        Get
            BatchSize3 = Val(Data(10))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize4() As Integer
        Get
            BatchSize4 = Val(Data(11))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize5() As Integer
        Get
            BatchSize5 = Val(Data(12))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize6() As Integer
        Get
            BatchSize6 = Val(Data(13))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize7() As Integer
        Get
            BatchSize7 = Val(Data(14))
        End Get
    End Property
    <Category("Batch")> _
    Public ReadOnly Property BatchSize8() As Integer
        Get
            BatchSize8 = Val(Data(15))
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property PowerupTime() As Byte
        Get
            ' The value from Val is narrowed to a Byte, so the field is expected to lie within 0
            ' to 255.
            PowerupTime = Val(Data(16))
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property Display() As Boolean
        Get
            If Val(Data(17)) = 1 Then
                Display = True
            Else
                Display = False
            End If
        End Get
    End Property
    <Category("Device")> _
    Public ReadOnly Property Language() As String
        Get
            ' Returned as raw text, with no numeric parsing, unlike every other field.
            Language = Data(18)
        End Get
    End Property

    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        ' A reply "X100;12;..." splits into "X100", "12", ... and the field order must match the
        ' property indices above.
        Data = DataString.Split(";")
        ' Short replies are padded to 21 slots so properties reading indices up to 18 do not run
        ' past the array end.
        If Data.Length < 20 Then
            ReDim Preserve Data(20)
        End If
        ' A leading "X" on the time field is dropped so Val can read the number; the first field
        ' must be non-empty because its first character is read.
        If Data(0)(0) = "X" Then
            Data(0) = Data(0).Remove(0, 1)
        End If
    End Sub

    Public Sub New()
        ' Before any SetData the 21 slots hold "?", so numeric properties read 0 and Language
        ' reads "?".
        ReDim Data(20)
        For i As Integer = 0 To Data.Length - 1
            Data(i) = "?"
        Next
    End Sub
    ''' <summary>
    ''' Index 0 to 7 selects BatchSize1 to BatchSize8; any other index leaves the function result at
    ''' its default of 0.
    ''' </summary>
    Public Function GetBatchSize(ByVal Index As Integer) As Integer
        If Index = 0 Then GetBatchSize = BatchSize1
        If Index = 1 Then GetBatchSize = BatchSize2
        If Index = 2 Then GetBatchSize = BatchSize3
        If Index = 3 Then GetBatchSize = BatchSize4
        If Index = 4 Then GetBatchSize = BatchSize5
        If Index = 5 Then GetBatchSize = BatchSize6
        If Index = 6 Then GetBatchSize = BatchSize7
        If Index = 7 Then GetBatchSize = BatchSize8
    End Function
End Class

''' <summary>
''' Holds a LENGTH-byte image of logger settings read from device memory; properties decode fixed
''' offsets within it, and writing sends only a few of those fields as a semicolon list.
''' </summary>
<System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> _
Public Class DeviceLogSettings
    Implements IWriteProperty, IReadProperty

    Public Enum eLogMode As Integer
        StartStop = 0
        RingBuffer = 1
    End Enum
    Public Enum eLogStatus As Integer
        LOG_STOPPED = 0
        LOG_RUNNING = 1
    End Enum

    Private m_SlaveMode As Boolean

    Protected Const LENGTH As Integer = &HC0
    ''' <summary>
    ''' Byte offsets used: 0 status, 1 mode, 2 probe flags, 4 to 5 interval; the rest is kept only
    ''' as read.
    ''' </summary>
    Protected Data(LENGTH - 1) As Byte
    Protected Const ADDRESS As Integer = &H200

    <Category("Write-Settings"), XmlIgnore()> _
    Friend Property SlaveMode() As Boolean
        Get
            Return m_SlaveMode
        End Get
        Set(ByVal value As Boolean)
            m_SlaveMode = value
        End Set
    End Property

    <Category("Settings")> _
    Public Property Status() As eLogStatus
        Get
            ' Byte 0 is cast directly to the enum, so 0 is stopped and 1 running.
            Status = Data(0)
        End Get
        Set(ByVal value As eLogStatus)
            Data(0) = CInt(value)
        End Set
    End Property
    <Category("Settings")> _
    Public Property Mode() As eLogMode
        Get
            Mode = Data(1)
        End Get
        Set(ByVal value As eLogMode)
            Data(1) = CInt(value)
        End Set
    End Property
    <Category("Values")> _
    Public Property Probe1() As Boolean
        Get
            ' The getter tests only bit 0, while the setter sets or clears bits 0 and 1 together.
            If Data(2) And 1 Then Probe1 = True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                ' Or &H3 sets bits 0 and 1; And &HFC clears the same two bits and keeps the rest
                ' of byte 2.
                Data(2) = Data(2) Or &H3
            Else
                Data(2) = Data(2) And &HFC
            End If
        End Set
    End Property
    <Category("Values")> _
    Public Property Probe2() As Boolean
        Get
            ' The getter tests only bit 3 (value 8); the setter sets or clears bits 3 and 4
            ' together through &H18 and &HE7.
            If Data(2) And 8 Then Probe2 = True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Data(2) = Data(2) Or &H18
            Else
                Data(2) = Data(2) And &HE7
            End If
        End Set
    End Property
    <Category("Settings")> _
    Public Property Intervall() As System.TimeSpan
        Get
            ' Bytes 4 and 5 form an unsigned 16-bit count of seconds, low byte first on a
            ' little-endian machine, so the interval ranges from 0 to 65535 s.
            Intervall = TimeSpan.FromSeconds(BitConverter.ToUInt16(Data, 4))
        End Get
        Set(ByVal value As System.TimeSpan)
            Dim tmp() As Byte
            Dim tmpVal As UInt16
            ' TotalSeconds is rounded into a UInt16, so fractions are lost and intervals over
            ' 65535 seconds overflow.
            tmpVal = value.TotalSeconds
            tmp = BitConverter.GetBytes(tmpVal)
            Data(4) = tmp(0)
            Data(5) = tmp(1)
        End Set
    End Property

    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            ' The digits after HRD are ADDRESS and LENGTH as four hex digits each, the same layout
            ' DeviceLogFile builds with Format.
            ReadCommand = "HRD 020000C0"
        End Get
    End Property
    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            ' A single command, matched by the single string GetData returns.
            Dim s() As String = {"LGC"}
            Return s
        End Get
    End Property
    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        For i As Integer = 0 To LENGTH - 1
            ' Reads two hex characters per byte, so the reply must hold at least 2 * LENGTH = 384
            ' characters.
            Data(i) = Val("&H0" & DataString.Substring(i * 2, 2))
        Next
    End Sub
    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim s(0) As String
        ' Builds e.g. "1;0;003;00060;" for status running, mode 0, flag byte 3 and a 60 s
        ' interval; only bytes 0, 1, 2, 4 and 5 reach the string.
        s(0) = Format(Data(0), "0") & ";"
        s(0) &= Format(Data(1), "0") & ";"
        s(0) &= Format(Data(2), "000") & ";"
        s(0) &= Format(Intervall.TotalSeconds, "00000") & ";"
        Return s
    End Function
    Public Sub New()

    End Sub
End Class

<System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> _
Public Class DeviceLogFile
    Implements IReadProperty

    ''' <summary>
    ''' One decoded record: the time assigned during SetData and one Single per logged word, two per
    ''' enabled probe.
    ''' </summary>
    Public Class LoggEntry
        Private m_Time As DateTime
        Private m_Values() As Single

        Public Property Time() As DateTime
            Get
                Return m_Time
            End Get
            Set(ByVal value As DateTime)
                m_Time = value
            End Set
        End Property
        Public Property Values() As Single()
            Get
                Return m_Values
            End Get
            Set(ByVal value As Single())
                m_Values = value
            End Set
        End Property
        Public Sub New(ByVal Time As DateTime, ByVal Values() As Single)
            m_Time = Time
            m_Values = Values
        End Sub
    End Class

    ''' <summary>
    ''' Size used both for the read length in ReadCommand and, at &amp;H9C40, to detect a full ring
    ''' buffer in SetData.
    ''' </summary>
    Private m_ReadFileSize As Integer

    Private m_StatusInfo As DeviceLogSettings
    Private m_LoggData As New List(Of LoggEntry)

    Public Property ReadFileSize() As Integer
        Get
            ReadFileSize = m_ReadFileSize
        End Get
        Set(value As Integer)
            m_ReadFileSize = value
        End Set
    End Property
    Public Property StatusInfo() As DeviceLogSettings
        Get
            StatusInfo = m_StatusInfo
        End Get
        Set(ByVal value As DeviceLogSettings)
            m_StatusInfo = value
        End Set
    End Property
    Public ReadOnly Property LoggData() As List(Of LoggEntry)
        Get
            Return m_LoggData
        End Get
    End Property

    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            'starting adress
            Dim Len As Integer = m_ReadFileSize
            ' Adds 20 to the length only while it is below 39980, e.g. 1000 becomes 1020.
            If Len < 39980 Then Len += 20
            ' Start &H63C0 and length as four hex digits each, e.g. 1020 gives "HRD 63C003FC".
            ReadCommand = "HRD " & Format(&H63C0, "X4") & Format(Len, "X4")
        End Get
    End Property

    ''' <summary>
    ''' Words within ±20000 are hundredths (2150 gives 21.5); beyond that they step in tenths from
    ''' ±200, so 25000 gives 700 and -25000 gives -700; -32766 and below give NaN.
    ''' </summary>
    Private Function GetFloat(ByRef WordValue As Int16) As Single
        If WordValue <= -32766 Then
            GetFloat = Single.NaN
        ElseIf WordValue < -20000 Then
            GetFloat = -200 + (WordValue + 20000) / 10
        ElseIf WordValue <= 20000 Then
            GetFloat = WordValue / 100
        Else
            GetFloat = 200 + (WordValue - 20000) / 10
        End If
    End Function
    ''' <summary>
    ''' Joins the words as a 32-bit seconds count, low word in the lower two bytes, e.g. LoWord 16
    ''' and HiWord 1 give 65552 s after the epoch; a negative HiWord yields a time before it.
    ''' </summary>
    Private Function GetTime(ByVal LoWord As Int16, ByVal HiWord As Int16) As DateTime
        Dim tmp(3) As Byte
        Dim tmp2() As Byte
        Dim stamp As Integer
        tmp2 = BitConverter.GetBytes(LoWord)
        Array.Copy(tmp2, 0, tmp, 0, 2)
        tmp2 = BitConverter.GetBytes(HiWord)
        Array.Copy(tmp2, 0, tmp, 2, 2)
        stamp = BitConverter.ToInt32(tmp, 0)
        GetTime = New DateTime(630822816000000000).AddSeconds(stamp)
    End Function
    ''' <summary>
    ''' Reads four hex characters at Index, the first pair as the low byte, e.g. "3412" gives
    ''' &amp;H1234 on a little-endian machine.
    ''' </summary>
    Private Function GetWord(ByRef DataString As String, ByVal Index As Integer) As Int16
        Dim tmp(1) As Byte
        tmp(0) = Val("&H0" & DataString.Substring(Index, 2))
        tmp(1) = Val("&H0" & DataString.Substring(Index + 2, 2))
        Return BitConverter.ToInt16(tmp, 0)
    End Function

    ''' <summary>
    ''' Decodes the dump into m_LoggData ordered oldest first; records after the last timestamp
    ''' marker are timed backwards from the current time.
    ''' </summary>
    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        '######################
        '1. store date and time
        '######################
        Dim Timestamp As DateTime = Now

        Dim tmp As Int16
        Dim index, j, ValueCount As Integer

        Dim ValuesPerDataSet As Integer = 0
        If m_StatusInfo.Probe1 Then ValuesPerDataSet += 2
        If m_StatusInfo.Probe2 Then ValuesPerDataSet += 2
        ' With no probe enabled it returns before Clear, so entries from an earlier call stay in
        ' LoggData.
        If ValuesPerDataSet = 0 Then Exit Sub

        Dim values(ValuesPerDataSet - 1) As Single
        m_LoggData.Clear()

        '#################################
        '2. get values from the data string
        '#################################
        Dim words As New List(Of Short)
        ' The string is read as consecutive 4-character words, so its length should be a multiple
        ' of 4.
        For index = 0 To CInt(DataString.Length / 4 - 1)
            tmp = GetWord(DataString, index * 4)
            ' -32768 marks the end of valid data; index keeps that word's position for the
            ' ring-buffer step, or ends one past the last word if no marker is found.
            If tmp = -32768 Then
                Exit For
            End If
            words.Add(tmp)
        Next index

        '###############################################################
        '3. check if the circular puffer has reached the maximum length
        '###############################################################
        ValueCount = 0
        ' Only for a full buffer in RingBuffer mode (1): words after the end marker are the older
        ' data, so they are moved in order to the front, e.g. A B end C D becomes C D A B.
        If ReadFileSize = &H9C40 And StatusInfo.Mode = 1 Then
            'The Buffer is reaching the max.
            'At this place, index is the last readable datum + 1
            For i As Integer = index + 1 To CInt(DataString.Length / 4 - 1)
                tmp = GetWord(DataString, i * 4)
                words.Insert(ValueCount, tmp)
                ValueCount += 1
            Next i
        End If

        '#########################################################
        '4. itterate from the last (latest) datum to the firs date
        '#########################################################
        index = words.Count - 1
        ' Stops once fewer words remain than one record needs, so an incomplete leading group is
        ' dropped.
        Do While index >= ValuesPerDataSet - 1
            ' -32767 marks a timestamp stored in the two words before it, which applies to the
            ' record just before it in the stream, e.g. a b L H marker c d stamps (c,d) with the
            ' running time and (a,b) with GetTime(L,H).
            If words(index) = -32767 Then
                'timestamp
                Timestamp = GetTime(words(index - 2), words(index - 1))
                'the two values before the marker hold the timestamp
                index -= 3
            Else
                'its datum. set timestamp
                ReDim values(ValuesPerDataSet - 1)
                ' The array was reallocated just above because each LoggEntry keeps the array
                ' reference; reuse would make every entry share the last record's values. Words
                ' are taken in stream order ending at index.
                For j = 0 To ValuesPerDataSet - 1
                    values(j) = GetFloat(words(index - (ValuesPerDataSet - j - 1)))
                Next
                'next itteration may be timestamp
                index -= ValuesPerDataSet

                'add to list
                m_LoggData.Insert(0, New LoggEntry(Timestamp, values))

                ' Each older record is one interval earlier, but a timestamp whose OA date value
                ' is 1 or less is not moved further back.
                If Timestamp.ToOADate > 1 Then
                    Timestamp = Timestamp.AddSeconds(m_StatusInfo.Intervall.TotalSeconds * -1)
                End If
            End If
        Loop
    End Sub

    Public Sub New()
        ' New settings start with all bytes zero, so both probes read false and SetData does
        ' nothing until StatusInfo is replaced or updated.
        m_StatusInfo = New DeviceLogSettings
    End Sub
End Class

''' <summary>
''' 64-byte block at ADDRESS holding five (date, ID) pairs at offsets 0 to 39; dates are UInt32
''' counts of 5-second steps from the epoch tick value, IDs are Int32, and bytes 40 to 63 are
''' carried unchanged.
''' </summary>
<Serializable()> _
<System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> _
Friend Class DeviceFDAInfoEx
    Implements IWriteProperty, IReadProperty

    Private m_SlaveMode As Boolean
    Protected Const ADDRESS As Integer = &H1C0
    Protected Const LENGTH As Integer = &H40
    Protected Data(LENGTH - 1) As Byte

    <System.ComponentModel.Category("Write-Settings"), System.Xml.Serialization.XmlIgnore()> _
    Public Property SlaveMode As Boolean
        Get
            SlaveMode = m_SlaveMode
        End Get
        Set(ByVal value As Boolean)
            m_SlaveMode = value
        End Set
    End Property

    Public Property UpdateDate() As DateTime
        Get
            Dim Tmp As UInt32
            Tmp = BitConverter.ToUInt32(Data, 0)
            ' An all-ones word reads as the epoch itself; otherwise e.g. 12 steps give the epoch
            ' plus 60 s.
            If Tmp = &HFFFFFFFF& Then Tmp = 0
            UpdateDate = New DateTime(630822816000000000).AddSeconds(Tmp * 5)
        End Get
        Set(ByVal value As DateTime)
            Dim tmp As UInt32
            Dim tmpval() As Byte
            ' The seconds are divided by 5 and rounded into a UInt32, e.g. 62 s stores 12 and 63 s
            ' stores 13; dates before the epoch give a negative value that cannot be stored.
            tmp = DateDiff(DateInterval.Second, New DateTime(630822816000000000), value) / 5
            tmpval = BitConverter.GetBytes(tmp)
            Array.Copy(tmpval, 0, Data, 0, 4)
        End Set
    End Property
    Public Property UpdateID() As Integer
        Get
            ' Bytes 4 to 7 as a signed 32-bit value; the other ID properties follow the same
            ' pattern at 12, 20, 28 and 36.
            UpdateID = BitConverter.ToInt32(Data, 4)
        End Get
        Set(ByVal value As Integer)
            Dim tmp() As Byte
            tmp = BitConverter.GetBytes(value)
            Array.Copy(tmp, 0, Data, 4, 4)
        End Set
    End Property
    Public Property PropertyDate() As DateTime
        Get
            Dim tmp As UInt32
            tmp = BitConverter.ToUInt32(Data, 8)
            If tmp = &HFFFFFFFF& Then tmp = 0
            PropertyDate = New DateTime(630822816000000000).AddSeconds(tmp * 5)
        End Get
        Set(ByVal value As DateTime)
            Dim tmp As UInt32
            Dim tmpval() As Byte
            tmp = DateDiff(DateInterval.Second, New DateTime(630822816000000000), value) / 5
            tmpval = BitConverter.GetBytes(tmp)
            Array.Copy(tmpval, 0, Data, 8, 4)
        End Set
    End Property
    Public Property PropertyID() As Integer
        Get
            PropertyID = BitConverter.ToInt32(Data, 12)
        End Get
        Set(ByVal value As Integer)
            Dim tmp() As Byte
            tmp = BitConverter.GetBytes(value)
            Array.Copy(tmp, 0, Data, 12, 4)
        End Set
    End Property
    Public Property RecordingDate() As DateTime
        Get
            Dim tmp As UInt32
            tmp = BitConverter.ToUInt32(Data, 16)
            If tmp = &HFFFFFFFF& Then tmp = 0
            RecordingDate = New DateTime(630822816000000000).AddSeconds(tmp * 5)
        End Get
        Set(ByVal value As DateTime)
            Dim tmp As UInt32
            Dim tmpval() As Byte
            tmp = DateDiff(DateInterval.Second, New DateTime(630822816000000000), value) / 5
            tmpval = BitConverter.GetBytes(tmp)
            Array.Copy(tmpval, 0, Data, 16, 4)
        End Set
    End Property
    Public Property RecordingID() As Integer
        Get
            RecordingID = BitConverter.ToInt32(Data, 20)
        End Get
        Set(ByVal value As Integer)
            Dim tmp() As Byte
            tmp = BitConverter.GetBytes(value)
            Array.Copy(tmp, 0, Data, 20, 4)
        End Set
    End Property
    Public Property Time1Date() As DateTime
        Get
            Dim tmp As UInt32
            tmp = BitConverter.ToUInt32(Data, 24)
            If tmp = &HFFFFFFFF& Then tmp = 0
            Time1Date = New DateTime(630822816000000000).AddSeconds(tmp * 5)
        End Get
        Set(ByVal value As DateTime)
            Dim tmp As UInt32
            Dim tmpval() As Byte
            tmp = DateDiff(DateInterval.Second, New DateTime(630822816000000000), value) / 5
            tmpval = BitConverter.GetBytes(tmp)
            Array.Copy(tmpval, 0, Data, 24, 4)
        End Set
    End Property
    Public Property Time1ID() As Integer
        Get
            Time1ID = BitConverter.ToInt32(Data, 28)
        End Get
        Set(ByVal value As Integer)
            Dim tmp() As Byte
            tmp = BitConverter.GetBytes(value)
            Array.Copy(tmp, 0, Data, 28, 4)
        End Set
    End Property
    Public Property Time2Date() As DateTime
        Get
            Dim tmp As UInt32
            tmp = BitConverter.ToUInt32(Data, 32)
            If tmp = &HFFFFFFFF& Then tmp = 0
            Time2Date = New DateTime(630822816000000000).AddSeconds(tmp * 5)
        End Get
        Set(ByVal value As DateTime)
            Dim tmp As UInt32
            Dim tmpval() As Byte
            tmp = DateDiff(DateInterval.Second, New DateTime(630822816000000000), value) / 5
            tmpval = BitConverter.GetBytes(tmp)
            Array.Copy(tmpval, 0, Data, 32, 4)
        End Set
    End Property
    Public Property Time2ID() As Integer
        Get
            Time2ID = BitConverter.ToInt32(Data, 36)
        End Get
        Set(ByVal value As Integer)
            Dim tmp() As Byte
            tmp = BitConverter.GetBytes(value)
            Array.Copy(tmp, 0, Data, 36, 4)
        End Set
    End Property

    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            ' Same address-and-length layout as the other HRD commands: ADDRESS &H1C0, LENGTH
            ' &H40.
            ReadCommand = "HRD 01C00040"
        End Get
    End Property
    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            Dim tmp() As String
            ReDim tmp(0)
            ' One HWR in normal mode, two in slave mode, matching the one or two strings GetData
            ' returns.
            If Not SlaveMode Then
                tmp(0) = "HWR"
            Else
                ReDim tmp(1)
                tmp(0) = "HWR"
                tmp(1) = "HWR"
            End If
            Return tmp
        End Get
    End Property

    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim i As Integer
        ' Fills all 64 bytes from the first 128 hex characters of the reply.
        For i = 0 To &H3F
            Data(i) = Val("&H0" & DataString.Substring(i * 2, 2))
        Next
    End Sub
    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim tmp() As String
        ReDim tmp(0)
        If Not SlaveMode Then
            ' Address as four hex digits followed by two hex digits per byte, giving 132
            ' characters for the whole block.
            tmp(0) = Format(ADDRESS, "X4")
            For i As Integer = 0 To 63
                tmp(0) = tmp(0) & Format(Data(i), "X2")
            Next
        Else
            ReDim tmp(1)
            tmp(0) = Format(ADDRESS, "X4")
            For i As Integer = 0 To 31
                tmp(0) = tmp(0) & Format(Data(i), "X2")
            Next
            ' Slave mode splits the block in two 32-byte writes, the second at ADDRESS + 32
            ' (&H1E0), each string 68 characters long.
            tmp(1) = Format(ADDRESS + 32, "X4")
            For i As Integer = 32 To 63
                tmp(1) = tmp(1) & Format(Data(i), "X2")
            Next
        End If
        Return tmp
    End Function
End Class

End Namespace
