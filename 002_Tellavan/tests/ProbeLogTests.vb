''' <summary>
''' HygroClip and HL20 adjustment, logger and clock jobs against their stand-ins, and the log
''' rules they rest on.
''' </summary>
Public Class ProbeLogTests

    ''' <summary>
    ''' Shared form of the read helper: it takes any device, lets it fill the object in place and
    ''' hands back the same object with its own type.
    ''' </summary>
    Private Shared Function Read(Of T As IReadProperty)(device As DeviceBase, data As T) As T
        Dim p As IReadProperty = data
        device.Read(p)
        Return data
    End Function

    Private Shared Function Clip(standIn As StandIn) As HygroClip.Hygroclip
        Return New HygroClip.Hygroclip(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)
    End Function

    <Fact>
    Public Sub TemperatureIsAdjusted()
        Using standIn As New StandIn("hygroclip", "61000011")
            Dim device = Clip(standIn)
            device.AdjustTemp(25)
            ' After adjusting to 25, the measured temperature reads exactly 25, and the FDA info
            ' records one adjustment point of 25.
            Assert.Equal(25.0F, Read(device, New DeviceMeasurement).Probe(0).Temp)
            Dim fda = Read(device, New HygroClip.DeviceFDAInfo)
            Assert.Equal(1, fda.TempAdjustCount)
            Assert.Equal(25.0F, fda.TempAdjustPoints(0))
        End Using
    End Sub

    <Fact>
    Public Sub HumidityPointsAreAcquiredThenAdjustedAndRestored()
        Using standIn As New StandIn("hygroclip", "61000012")
            Dim device = Clip(standIn)
            device.AcquireHumi(35)
            device.AcquireHumi(75.5)
            ' Each AcquireHumi call counts one acquired point; after AdjustHumi the reading is
            ' 75.5, the last point acquired.
            Assert.Equal(2, Read(device, New HygroClip.DeviceStatusInfo).Aquired)
            device.AdjustHumi()
            Assert.Equal(75.5F, Read(device, New DeviceMeasurement).Probe(0).Humi)
            Dim fda = Read(device, New HygroClip.DeviceFDAInfo)
            Assert.Equal(2, fda.HumiAdjustCount)
            Assert.Equal({35.0F, 75.5F, 0F}, fda.HumiAdjustPoints.Take(3))
            device.RestoreFactoryAdjust()
            Assert.Equal(0, Read(device, New HygroClip.DeviceFDAInfo).HumiAdjustCount)
            Assert.Equal(45.2F, Read(device, New DeviceMeasurement).Probe(0).Humi)
        End Using
        ' An empty status reply reads as no acquired points.
        Dim empty As New HygroClip.DeviceStatusInfo
        empty.SetData("")
        Assert.Equal(0, empty.Aquired)
    End Sub

    <Fact>
    Public Sub HygroClipLogSettingsAndLog()
        Using standIn As New StandIn("hygroclip", "61000013")
            Dim device = Clip(standIn)
            ' The log file needs the log settings read first, set as its StatusInfo.
            Dim log As New HygroClip.DeviceLogFile With {.StatusInfo = Read(device, New HygroClip.DeviceLogSettings)}
            Read(device, log)
            Assert.Equal({45.0F, 45.5F, 46.0F, 46.5F, 47.0F}, log.LoggData.Select(Function(e) e.Humidity))
            Assert.Equal(21.4F, log.LoggData(4).Temperature, 3)
            ' Five entries spanning 4 minutes give a one-minute interval; the values rise by 0.5
            ' from 45.0, and the newest entry is at most 2 minutes old.
            Assert.Equal(TimeSpan.FromMinutes(4), log.LoggData(4).Time - log.LoggData(0).Time)
            Assert.InRange(log.LoggData(4).Time, DateTime.Now.AddMinutes(-2), DateTime.Now)
            Dim settings As New HygroClip.DeviceLogSettings With {.Status = HygroClip.DeviceLogSettings.eLogStatus.Started, .Mode = HygroClip.DeviceLogSettings.eLogMode.RingBuffer, .Intervall = TimeSpan.FromSeconds(30), .StartTime = DateTime.Now}
            device.Write(settings)
            settings = Read(device, New HygroClip.DeviceLogSettings)
            Assert.Equal(HygroClip.DeviceLogSettings.eLogMode.RingBuffer, settings.Mode)
            Assert.Equal(TimeSpan.FromSeconds(30), settings.Intervall)
        End Using
    End Sub

    <Fact>
    Public Sub HL20LogAndClock()
        Using standIn As New StandIn("hl20", "20000001")
            ' HL20 is set up through its properties instead of constructor arguments.
            Dim device As New HL20.HL20 With {.PortType = ePortType.TCP, .PortAddress = standIn.TcpAddress}
            Dim log As New HL20.HL20LogFile With {.StatusInfo = Read(device, New HL20.HL20LogSettings)}
            Read(device, log)
            Assert.Equal(5, log.LoggData.Count)
            Assert.Equal(47.0F, log.LoggData(4).Humidity)
            Dim time As New DateTime(2026, 6, 1, 8, 0, 0)
            device.Write(New HL20.HL20TimeInfo(time))
            Assert.InRange(Read(device, New HL20.HL20StatusInfo).DeviceTime, time, time.AddSeconds(5))
        End Using
    End Sub

    <Fact>
    Public Sub OverflowedRingIsUnwrappedFromItsMarker()
        Dim settings As New HygroClip.DeviceLogSettings
        settings.SetData("2;2;12;0;0;")
        Assert.Equal(2000, settings.Size)
        Dim log As New HygroClip.DeviceLogFile With {.StatusInfo = settings}
        Assert.Equal("ERD 0;2176;6003;", log.ReadCommand)
        ' The command asks for 6003 bytes, which is 2001 slots of three bytes each; this array
        ' holds one decimal string per byte, joined with ";" as the reply data.
        Dim bytes(6002) As String
        For i = 0 To bytes.Length - 1
            bytes(i) = "0"
        Next
        bytes(0) = "255" : bytes(1) = "3"                     ' slot 0: humidity 1023, no reading
        bytes(3) = "255" : bytes(4) = "255" : bytes(5) = "255" ' slot 1: the write position
        ' Humidity takes the first two bytes of a slot, low byte first, in tenths: 1 * 256 + 199 =
        ' 455, so 45.5.
        bytes(6) = "199" : bytes(7) = "1"                      ' slot 2: the oldest entry, 45.5
        log.SetData(String.Join(";", bytes) & ";")
        ' The all-255 slot marks the write position and is dropped, leaving 2000 entries; the list
        ' starts at the slot after the marker and wraps round, so slot 2 is entry 0 and slot 0 is
        ' entry 1999.
        Assert.Equal(2000, log.LoggData.Count)
        Assert.Equal(45.5F, log.LoggData(0).Humidity)
        Assert.True(Single.IsNaN(log.LoggData(1999).Humidity))
        ' Slot 0 is the entry its comment marks as having no reading: its humidity comes back as
        ' NaN and its temperature as -100.
        Assert.Equal(-100.0F, log.LoggData(1999).Temperature)

        Dim hl20Settings As New HL20.HL20LogSettings
        hl20Settings.SetData("3;2;12;0;7;")
        ' The HL20 settings give a different size from data of the same shape and are read with a
        ' hex HRD command instead of ERD.
        Assert.Equal(21500, hl20Settings.Size)
        Assert.Equal("HRD 0000FBF7", New HL20.HL20LogFile With {.StatusInfo = hl20Settings}.ReadCommand)
    End Sub

End Class
