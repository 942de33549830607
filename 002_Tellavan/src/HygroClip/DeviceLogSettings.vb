' Holds the logger's status, mode, interval and start time as exchanged through the LGC command.
' SetData parses the device's semicolon-separated reply, in which interval and start time count
' 5-second steps and start time is offset from a fixed epoch. It then derives Size and shifts
' StartTime according to status and mode. GetData writes back status, mode, interval and start
' time, but not the entry count. Only Mode and IntervallSeconds take part in XML serialization, so
' the interval travels through IntervallSeconds.
Imports System.Xml.Serialization
Imports System.ComponentModel


Namespace HygroClip


'Logg Settings
<Serializable()> _
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
<System.ComponentModel.Description("Logg Settings")> _
Public Class DeviceLogSettings
Implements IReadProperty, _
           IWriteProperty
#Region "Enums"
    ''' <summary>
    ''' The numeric values match the status field of the LGC reply, which SetData assigns directly
    ''' from Val.
    ''' </summary>
    Public Enum eLogStatus
        Stopped = 0
        Started = 1
        StartedAndOverflow = 2
        StoppedAndOverflow = 3
    End Enum
    Public Enum eLogMode
        Off = 0
        StartStop = 1
        RingBuffer = 2
    End Enum
#End Region
#Region "Variable Declarations"
    Protected m_Status As eLogStatus = eLogStatus.Stopped
    Protected m_Mode As eLogMode = eLogMode.Off
    Protected m_Intervall As TimeSpan = TimeSpan.FromSeconds(60)
    Protected m_StartTime As Date = New Date(2000, 1, 1)
#End Region
#Region "Properties"
    <System.ComponentModel.Category("Settings")> _
    <XmlIgnore()> _
    Public Property Status() As eLogStatus
        Get
            Return m_Status
        End Get
        Set(ByVal Value As eLogStatus)
            m_Status = Value
        End Set
    End Property
    <System.ComponentModel.Category("Settings")> _
    Public Property Mode() As eLogMode
        Get
            Return m_Mode
        End Get
        Set(ByVal Value As eLogMode)
            m_Mode = Value
        End Set
    End Property
    <System.ComponentModel.Category("Settings")> _
    <XmlIgnore()> _
    Public Property Intervall() As TimeSpan
        Get
            Return m_Intervall
        End Get
        Set(ByVal Value As TimeSpan)
            m_Intervall = Value
        End Set
    End Property
    ''' <summary>
    ''' Whole-second view of Intervall for serialization; fractional seconds are rounded when
    ''' TotalSeconds is converted to Integer.
    ''' </summary>
    <Browsable(False)> _
    Public Property IntervallSeconds() As Integer
        Get
            Return Intervall.TotalSeconds
        End Get
        Set(ByVal value As Integer)
            Intervall = TimeSpan.FromSeconds(value)
        End Set
    End Property
    <System.ComponentModel.Category("Settings")> _
    <XmlIgnore()> _
    Public Property StartTime() As Date
        Get
            Return m_StartTime
        End Get
        Set(ByVal Value As Date)
            m_StartTime = Value
        End Set
    End Property
    <System.ComponentModel.Category("Status")> _
    <XmlIgnore()> _
    Public ReadOnly Property Size() As Integer
        Get
            Return m_Size
        End Get
    End Property
    ''' <summary>
    ''' Set only by SetData: 2000 after an overflow, otherwise the device's count field.
    ''' </summary>
    Protected m_Size As Integer
#End Region
#Region "Interface Methods"
    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            Return "LGC"
        End Get
    End Property

    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            Return New String() {"LGC"}
        End Get
    End Property

    Protected Friend Overridable Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim Temp() As String = DataString.Split(";")
        Dim StaticFaktor As Integer
        ' A reply with fewer than five fields leaves every setting unchanged.
        If Temp.Length >= 5 Then
            ' A status of 255 marks erased memory: all five fields are treated as 0, which gives
            ' Stopped, Off, a zero interval, the epoch as start time and Size 0.
            If Temp(0) = "255" Then
                Temp(0) = "0"
                Temp(1) = "0"
                Temp(2) = "0"
                Temp(3) = "0"
                Temp(4) = "0"
            End If
            m_Status = Val(Temp(0))
            m_Mode = Val(Temp(1))
            ' Field 2 counts 5-second units and the string is converted implicitly, so 12 gives a
            ' 60-second interval.
            m_Intervall = TimeSpan.FromSeconds((Temp(2) * 5))
            m_StartTime = New Date(630822816000000000).AddSeconds((Val(Temp(3)) * 5))
            StaticFaktor = Val(Temp(4))
            ' After an overflow the device count is ignored and Size is fixed at 2000, the number
            ' of entries DeviceLogFile reads around the ring.
            If m_Status = eLogStatus.StartedAndOverflow Or m_Status = eLogStatus.StoppedAndOverflow Then            'fix 16completed
                m_Size = 2000
            Else
                m_Size = StaticFaktor
            End If
            ' A stopped log below 2000 entries has its start time moved back by Size intervals, so
            ' 100 entries at 60 s move it 6000 s earlier; this branch takes precedence over the
            ' ring-buffer branch.
            If m_Status = eLogStatus.Stopped And m_Size < 2000 Then
                'Das ist falsch.. nicht vereinbar mit Logg Ag
                StartTime = m_StartTime.AddSeconds(m_Intervall.TotalSeconds * m_Size * -1)
            ElseIf m_Mode = eLogMode.RingBuffer Then
                ' A running, wrapped ring buffer takes the current time cut to the minute and
                ' subtracts 2000 intervals, which at 60 s is 33 h 20 min before now.
                If m_Status = eLogStatus.StartedAndOverflow Then
                    'Startzeit setzen mit einuhbereich
                    StartTime = Now.Date.AddHours(Now.Hour).AddMinutes(Now.Minute).AddSeconds((-2000) * m_Intervall.TotalSeconds)
                End If
                ' A stopped, wrapped ring buffer keeps the device time as its reference and moves
                ' it back by 2000 intervals.
                If m_Status = eLogStatus.StoppedAndOverflow Then
                    'Startzeit setzen mit einuhbereich     'fix 12complete
                    StartTime = m_StartTime.AddSeconds((-2000) * m_Intervall.TotalSeconds)
                End If
            End If
        End If
    End Sub

    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim Result(0) As String
        Result(0) &= Format(CByte(m_Status), "0") & ";"
        Result(0) &= Format(CByte(m_Mode), "0") & ";"
        ' Integer division turns the interval back into 5-second units, so 60 s gives 12.
        Result(0) &= Format(m_Intervall.TotalSeconds \ 5, "0") & ";"
        ' The start time sent is the current m_StartTime, which after SetData may already hold one
        ' of the shifted values rather than the device's raw field.
        Result(0) &= Format((DateDiff(DateInterval.Second, New Date(630822816000000000), m_StartTime, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) \ 5), "0") & ";"
        Return Result
    End Function

    Sub New()

    End Sub
#End Region

End Class

End Namespace
