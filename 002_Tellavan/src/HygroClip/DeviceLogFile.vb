' Turns the device's raw log memory into a list of timestamped humidity and temperature readings.
' It relies on a DeviceLogSettings instance for entry count, status, mode, start time and
' interval, so that object must already hold the device's LGC reply before ReadCommand or SetData
' are used here. ReadCommand requests three bytes per entry. SetData finds the oldest entry in a
' wrapped ring buffer, decodes each entry and stamps it with the start time plus one interval per
' entry.
Namespace HygroClip


'Logg File
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
<System.ComponentModel.Description("Logg File")> _
Public Class DeviceLogFile
    Implements IReadProperty

    Protected Settings As DeviceLogSettings
    Public Property StatusInfo() As DeviceLogSettings
        Get
            Return Settings
        End Get
        Set(ByVal Value As DeviceLogSettings)
            Settings = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt from scratch by each SetData; LoggData hands out this same list instance.
    ''' </summary>
    Protected m_LoggData As New List(Of LoggEntry)
    Public ReadOnly Property LoggData() As List(Of LoggEntry)
        Get
            Return m_LoggData
        End Get
    End Property
    ''' <summary>
    ''' One decoded reading; Humidity and Temperature are NaN when the raw field holds its all-ones
    ''' code.
    ''' </summary>
    Public Class LoggEntry
        Sub New(ByVal Time As DateTime, ByVal Humi As Single, ByVal Temp As Single)
            m_Time = Time
            m_Humidity = Humi
            m_Temperature = Temp
        End Sub
        Private m_Time As Date
        Public Property Time() As Date
            Get
                Return m_Time
            End Get
            Set(ByVal value As Date)
                m_Time = value
            End Set
        End Property
        Private m_Humidity As Single
        Public Property Humidity() As Single
            Get
                Return m_Humidity
            End Get
            Set(ByVal value As Single)
                m_Humidity = value
            End Set
        End Property
        Private m_Temperature As Single
        Public Property Temperature() As Single
            Get
                Return m_Temperature
            End Get
            Set(ByVal value As Single)
                m_Temperature = value
            End Set
        End Property
    End Class

    Protected Friend Overridable ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            Dim LoggCount As Integer
            ' When the log has wrapped, the whole ring of 2001 three-byte slots is read (6003
            ' bytes); otherwise only Size slots are read, so Size 150 gives ERD 0;2176;0450;.
            If Settings.Status = DeviceLogSettings.eLogStatus.StartedAndOverflow Or Settings.Status = DeviceLogSettings.eLogStatus.StoppedAndOverflow Then            'fix 16complete
                LoggCount = 2001 * 3
            Else
                LoggCount = Settings.Size * 3
            End If
            Return "ERD 0;2176;" & Format(LoggCount, "0000") & ";"
        End Get
    End Property

    Protected Friend Overridable Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim Data As Byte()
        Dim Temp() As String = DataString.Split(";")
        ReDim Data(Temp.Length - 1)
        Dim I As Integer, Time As Date, Humi As Single, rawdata As Integer, Pos As Integer, Temp2 As UInt16, Temp_ As Single
        For I = 0 To Temp.Length - 2
            Data(I) = Temp(I)
        Next
        Dim TimeStartet As Date = Settings.StartTime
        Dim OverflowIndex As Integer = 0
        If Settings.Mode = DeviceLogSettings.eLogMode.RingBuffer Then
            ' The 255,255,255 marker is only searched for when the ring has wrapped and all 6003
            ' bytes arrived; in every other case reading starts at slot 0.
            If (Settings.Status = DeviceLogSettings.eLogStatus.StartedAndOverflow Or Settings.Status = DeviceLogSettings.eLogStatus.StoppedAndOverflow) AndAlso Data.Length >= 2001 * 3 Then
                'Sepzialfall mit > als 2000 kann nicht eintreten..
                For I = 0 To 2000 * 3 Step 3
                    If Data(I) = 255 And Data(I + 1) = 255 And Data(I + 2) = 255 Then
                        ' The slot after the marker holds the oldest entry, so a marker at bytes
                        ' 300-302 (slot 100) gives OverflowIndex 101.
                        OverflowIndex = (I / 3) + 1
                        Exit For
                    End If
                Next
            End If
        End If
        m_LoggData.Clear()
        Time = TimeStartet
        For I = 0 To Settings.Size - 1
            ' Slot indices wrap modulo 2001: with OverflowIndex 101, entry 1900 maps to slot 0, so
            ' the 2000 entries cover every slot except the marker.
            If I + OverflowIndex < 2001 Then
                Pos = (I + OverflowIndex) * 3
            Else
                Pos = (I + OverflowIndex - 2001) * 3
            End If
            ' Three bytes form a 24-bit value with the first byte least significant, so 199, 17,
            ' 39 give 2560455.
            rawdata = Data(Pos) + Data(Pos + 1) * 256 + Data(Pos + 2) * 65536
            ' The low 10 bits are humidity in tenths of a percent, so 2560455 gives 455, which is
            ' 45.5; the value 1023 marks a missing reading.
            Temp2 = CUShort(rawdata And 1023)            '0...9
            If Temp2 = 1023 Then
                Humi = Single.NaN
            Else
                Humi = Temp2 / 10 '0.0 ...99.9%    0.1%
            End If
            ' The upper 14 bits are temperature in twentieths of a degree offset by -100, so 2500
            ' gives 25.0; the value 16383 marks a missing reading.
            Temp2 = CUShort(rawdata \ 1024)                    '10..23
            If Temp2 = 16383 Then
                Temp_ = Single.NaN
            Else
                Temp_ = (Temp2 / 20) - 100 '-100...227
            End If
            m_LoggData.Add(New LoggEntry(Time, Humi, Temp_))
            ' Entries are spaced evenly by the logging interval from Settings.StartTime, with no
            ' gaps.
            Time = Time.Add(Settings.Intervall)
        Next
    End Sub

    Sub New()
        ' Default settings keep ReadCommand and SetData from dereferencing Nothing; StatusInfo can
        ' swap in a populated instance.
        Settings = New DeviceLogSettings
    End Sub

End Class
End Namespace
