' Models the HL20 datalogger on top of the Hygroclip base classes. HL20LogSettings parses the
' semicolon-separated status reply into status, mode, interval, start time and record count.
' HL20LogFile uses those settings to build its read command, then decodes the returned hex dump of
' 3-byte records into timestamped humidity and temperature entries. HL20Properties and
' HL20StatusInfo read single fields of the inherited Data, and HL20TimeInfo builds the command and
' payload for the device clock. The settings have to be parsed before the log file's read command
' or decode is used.
Imports System.ComponentModel

Namespace HL20
    ''' <summary>
    ''' The HL20 datalogger
    ''' </summary>
    Public NotInheritable Class HL20
        Inherits Tellavan.HygroClip.Hygroclip

        ''' <summary>
        ''' Initializes a new instance of the <see cref="HL20"/> class.
        ''' </summary>
        Public Sub New()

        End Sub

    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class HL20LogFile

        Inherits Tellavan.HygroClip.DeviceLogFile

        ''' <summary>
        ''' Created in New and read by both ReadCommand and SetData, so it decides how many bytes
        ''' are requested and how they are decoded.
        ''' </summary>
        Protected m_StatusInfo As HL20LogSettings


        Public Property StatusInfo() As HL20LogSettings
            Get
                Return m_StatusInfo
            End Get

            Set(ByVal value As HL20LogSettings)
                m_StatusInfo = value
            End Set
        End Property


        <Browsable(False)> _
        Protected Friend Overrides ReadOnly Property ReadCommand() As String
            Get
                Dim Block As Integer
                Dim Size As String
                Dim Start As String


                ' An overflowed log reads the whole memory of 21501 records (64503 bytes);
                ' otherwise it reads only Size records of 3 bytes each.
                If m_StatusInfo.Status = HL20LogSettings.eLogStatus.StartedAndOverflow Or m_StatusInfo.Status = HL20LogSettings.eLogStatus.StoppedAndOverflow Then
                    Block = 64503
                Else
                    Block = m_StatusInfo.Size * 3
                End If

                Start = Format(0, "X4")
                Size = Format(Block, "X4")

                ' Start and length are four hex digits each. For Size 100 the length is 300,
                ' giving "HRD 0000012C".
                Return "HRD " & Start & Size

            End Get
        End Property

        Protected Friend Overrides Sub SetData(ByRef DataString As String)

            Dim Data As New List(Of Byte)
            Dim bData As Byte
            Dim Humi As Single
            Dim Druck As Single
            Dim Index As Integer
            Dim TotalIndex As Integer
            Dim Value As Integer
            Dim tPressure As Integer
            Dim tHumi As Integer
            Dim Zeit As Date
            Dim Temp As Single
            Dim Humidity As Single
            Dim sValue As UShort
            Dim Offset As Integer


            ' Each pair of hex digits becomes one byte.
            For i As Integer = 0 To CInt((DataString.Length / 2) - 1)
                bData = CByte(Val("&H0" & DataString.Substring(i * 2, 2)))
                Data.Add(bData)
            Next

            Zeit = m_StatusInfo.StartTime
            Offset = 0

            ' In an overflowed ring buffer the record FF FF FF marks the write position and the
            ' oldest record follows it. The scan runs only if all 64503 bytes arrived; otherwise
            ' Offset stays 0.
            If m_StatusInfo.Mode = HL20LogSettings.eLogMode.RingBuffer Then
                If m_StatusInfo.Status = HL20LogSettings.eLogStatus.StartedAndOverflow Or m_StatusInfo.Status = HL20LogSettings.eLogStatus.StoppedAndOverflow Then
                    If Data.Count >= 64503 Then
                        For i As Integer = 0 To 64500 Step 3
                            If Data(i) = 255 And Data(i + 1) = 255 And Data(i + 2) = 255 Then
                                Offset = i / 3 + 1
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            ' Cleared first so that a repeated decode replaces the entries instead of appending to
            ' them.
            m_LoggData.Clear()

            ' Reads m_Size records starting at Offset and wraps after record 21500. With the
            ' marker at record 100, Offset is 101: entry 0 comes from record 101 and entry 21400
            ' from record 0.
            For i As Integer = 0 To m_StatusInfo.Size - 1

                If i + Offset < 21501 Then
                    TotalIndex = (i + Offset) * 3
                Else
                    TotalIndex = (i + Offset - 21501) * 3

                End If
                ' Records are 24-bit little-endian, so Data needs three bytes for every record
                ' read.
                Value = Data(TotalIndex) + 256 * Data(TotalIndex + 1) + 65536 * Data(TotalIndex + 2)

                ' The low 10 bits are humidity in tenths, and 1023 means no value; 455 gives 45.5.
                sValue = CUShort(Value And &H3FF)
                If sValue = 1023 Then
                    Humidity = Single.NaN
                Else
                    Humidity = CSng(sValue / 10)
                End If


                ' The upper 14 bits are temperature in twentieths, offset by 100, and 16383 means
                ' no value; 2500 gives 25.0.
                sValue = CUShort(Value \ 1024)
                If sValue = 16383 Then
                    Temp = Single.NaN
                Else
                    Temp = CSng(sValue / 20 - 100)
                End If

                m_LoggData.Add(New Tellavan.HygroClip.DeviceLogFile.LoggEntry(Zeit, Humidity, Temp))
                ' Entry n is stamped StartTime plus n intervals.
                Zeit = Zeit.Add(m_StatusInfo.Intervall)

            Next

        End Sub

        Public Sub New()
            MyBase.New()
            m_StatusInfo = New HL20LogSettings
        End Sub

    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class HL20LogSettings
        Inherits Tellavan.HygroClip.DeviceLogSettings


        Public Sub New()
            MyBase.New()
        End Sub

        Public Enum eLogStatus As Integer
            Stopped = 0
            Started
            StartedAndOverflow
            StoppedAndOverflow
        End Enum


        Public Enum eLogMode As Integer
            Off = 0
            StartStop
            RingBuffer
        End Enum


        Protected Friend Overrides Sub SetData(ByRef DataString As String)

            Dim Index As Integer
            Dim Data() As String
            Dim mData As String
            Dim Size As Integer


            mData = DataString
            Index = 0

            Data = mData.Split(New Char() {";"c})

            ' With fewer than five fields every setting stays unchanged.
            If Data.Length >= 5 Then

                ' A status of 255 zeroes all five fields, giving Stopped, Off, a zero interval, a
                ' start of 1 January 2000 and no records.
                If Data(0) = "255" Then
                    Data(0) = "0"
                    Data(1) = "0"
                    Data(2) = "0"
                    Data(3) = "0"
                    Data(4) = "0"
                End If

                m_Status = CType(CInt(Val(Data(0))), eLogStatus)
                m_Mode = CType(CInt(Val(Data(1))), eLogMode)
                ' Interval and start time come in 5-second units, so 12 gives 60 seconds. Unlike
                ' the other fields this one uses CDbl, which throws on non-numeric text instead of
                ' yielding 0.
                m_Intervall = TimeSpan.FromSeconds(CDbl(Data(2)) * 5)
                m_StartTime = New DateTime(2000, 1, 1).AddSeconds(Val(Data(3)) * 5)
                Size = CInt(Val(Data(4)))

                ' An overflowed log counts as 21500 records, whatever count was reported.
                If m_Status = eLogStatus.StartedAndOverflow Or m_Status = eLogStatus.StoppedAndOverflow Then
                    m_Size = 21500
                Else
                    m_Size = Size
                End If

                'correction of starttime at ringbuffer mode if we reading incomplete data
                If m_Status = eLogStatus.Stopped And m_Size < 21500 Then
                    ' A stopped log under 21500 records is moved back by its length: 100 records
                    ' at 60 seconds put StartTime 6000 seconds earlier.
                    StartTime = m_StartTime.AddSeconds(m_Intervall.TotalSeconds * m_Size * -1)
                ElseIf m_Mode = eLogMode.RingBuffer Then

                    If m_Status = eLogStatus.StartedAndOverflow Then
                        Dim Zeit As DateTime
                        ' A running, overflowed ring buffer is dated 21500 intervals before the
                        ' current time, truncated to the minute.
                        StartTime = Now.Date.AddHours(Now.Hour).AddMinutes(Now.Minute).AddSeconds(-1 * 21500 * m_Intervall.TotalSeconds)
                    End If

                    If m_Status = eLogStatus.StoppedAndOverflow Then
                        ' A stopped, overflowed ring buffer is dated 21500 intervals before the
                        ' stored start time.
                        StartTime = m_StartTime.AddSeconds(-1 * 21500 * m_Intervall.TotalSeconds)
                    End If

                End If

            End If

        End Sub

    End Class


    Public Class HL20Properties
        Inherits Tellavan.HygroClip.DeviceProperties

        Public Enum eDisplayTimeout As Integer
            TimeoutOff = 0
            Timeout1Min
            Timeout5min
            Timeout10Min
            Timeout20min
        End Enum

        <Category("Display")> _
        Public Property DisplayTimeout() As eDisplayTimeout
            Get
                ' The timeout is the byte at index 19 of the inherited Data, cast directly to the
                ' enum.
                Return CType(Data(19), eDisplayTimeout)
            End Get

            Set(ByVal value As eDisplayTimeout)
                Data(19) = CByte(CInt(value))
            End Set
        End Property

    End Class


    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Friend NotInheritable Class HL20StatusInfo
        Inherits Tellavan.HygroClip.DeviceStatusInfo

        <Category("Device")> _
        Public ReadOnly Property DeviceTime() As DateTime
            Get
                ' Field 8 holds seconds since 1 January 2000.
                Return New DateTime(2000, 1, 1).AddSeconds(Val(Data(8)))
            End Get
        End Property

        <Category("Device")> _
        Public ReadOnly Property Password() As String
            Get
                Return Data(9)
            End Get
        End Property

        <Category("Device")> _
        Public ReadOnly Property BatteryStatusString() As String
            Get
                Dim ReturnValue As Integer

                ' Maps Battery linearly from 3600..4500 onto 0..100 and clamps the result, so 4050
                ' gives 50. BatteryStatusPercent repeats this formula.
                ReturnValue = CInt((Battery - 3600) / 900 * 100)

                If ReturnValue > 100 Then
                    ReturnValue = 100
                End If
                If ReturnValue < 0 Then
                    ReturnValue = 0
                End If

                Return Format(ReturnValue, "0") & "%"

            End Get
        End Property

        <Category("Device")> _
        Public ReadOnly Property BatteryStatusPercent() As Integer
            Get
                Dim ReturnValue As Integer

                ReturnValue = CInt((Battery - 3600) / 900 * 100)

                If ReturnValue > 100 Then
                    ReturnValue = 100
                End If
                If ReturnValue < 0 Then
                    ReturnValue = 0
                End If

                Return ReturnValue

            End Get
        End Property

    End Class


    <TypeConverter(GetType(ExpandableObjectConverter)), Serializable()> _
    Public Class HL20TimeInfo
        Implements IWriteProperty

        Private m_Time As Date

        Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
            Get
                ' This single command pairs with the single payload line from GetData.
                Return New String() {"TID"}
            End Get
        End Property

        Public Property Time() As Date
            Get
                Return m_Time
            End Get
            Set(ByVal value As Date)
                m_Time = value
            End Set
        End Property

        Protected Friend Function GetData() As String() Implements IWriteProperty.GetData

            Dim cmd(0) As String
            Dim Value As UInteger


            ' Counts seconds since 1 January 2000, so midnight on 2 January 2000 gives 86400, sent
            ' as "0000086400;". A time before 2000 is negative and fails the conversion to
            ' UInteger.
            Value = DateDiff(DateInterval.Second, New Date(2000, 1, 1), m_Time)

            cmd(0) = Format(Value, "0000000000") & ";"
            Return cmd

        End Function


        Public Sub New()
            ' Defaults to the moment of construction, which GetData encodes unless Time is
            ' changed.
            m_Time = Now
        End Sub

        Public Sub New(ByVal userTime As Date)
            m_Time = userTime
        End Sub

    End Class

End Namespace
