''' <summary>
''' The calls every device kind shares: gateway modes, XML files, progress events, measurement.
''' </summary>
Public Class SharedJobTests
    Implements IDisposable

    Private ReadOnly standIn As New StandIn("hp23", "23000004")
    Private ReadOnly device As New HP23.HP23(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Dispose()
    End Sub

    ''' <summary>
    ''' Round trip shared by the gateway and progress tests: read the names, change BatchName2,
    ''' write them, then read them back into a new object.
    ''' </summary>
    Private Function ReadThenWriteName() As String
        Dim names As IReadProperty = New DeviceBatchNames
        device.Read(names)
        CType(names, DeviceBatchNames).BatchName2 = "Gateway"
        device.Write(CType(names, IWriteProperty))
        Dim back As IReadProperty = New DeviceBatchNames
        device.Read(back)
        Return CType(back, DeviceBatchNames).BatchName2
    End Function

    <Fact>
    Public Sub ReadAndWriteThroughTheHccGateway()
        device.CommViaHCC = True
        ' Going through the HCC gateway to probe 1 must give the same round trip as the direct
        ' connection.
        device.HCCProbeNumber = 1
        Assert.Equal("Gateway", ReadThenWriteName())
    End Sub

    <Fact>
    Public Sub ReadAndWriteThroughTheHygroLog()
        device.CommViaHygroLog = True
        Assert.Equal("Gateway", ReadThenWriteName())
    End Sub

    <Fact>
    Public Sub DeviceDataIsSavedAndLoadedAsXml()
        Dim properties As IReadProperty = New HP23Properties
        device.Read(properties)
        ' Saves the read object to a temporary file and loads it into a new one; the file is
        ' deleted before the asserts run.
        Dim file = IO.Path.GetTempFileName()
        Tools.SaveToXML(file, properties)
        Dim loaded As Object = New HP23Properties
        Tools.LoadFromXML(file, loaded)
        IO.File.Delete(file)
        Assert.Equal("HP23", CType(loaded, HP23Properties).Description)
        Assert.Equal(CType(properties, HP23Properties).DeltaTTrend, CType(loaded, HP23Properties).DeltaTTrend)
    End Sub

    <Fact>
    Public Sub ProgressEventsReachTheEnd()
        Dim reads As New List(Of Single), writes As New List(Of Single)
        AddHandler device.ReadDataProgress, Sub(s, e) reads.Add(e.Progress)
        AddHandler device.WriteDataProgress, Sub(s, e) writes.Add(e.Progress)
        ReadThenWriteName()
        ' A read ends with a progress of 100, and a write reports 0 and then 100 twice.
        Assert.Equal(100, reads.Last)
        Assert.Equal({0F, 100F, 100F}, writes.Take(3))
        ' A handler that throws stops the read or write, and the USB port is free for the next call.
        Dim usb As New HP23.HP23(ePortType.USB, standIn.Location.ToString, " "c, 99, False)
        Dim stopping = True
        AddHandler usb.ReadDataProgress, Sub(s, e)
                                             ' This handler throws only below 100, so the read is
                                             ' stopped part way through.
                                             If stopping And e.Progress < 100 Then Throw New ApplicationException("Stopped")
                                         End Sub
        AddHandler usb.WriteDataProgress, Sub(s, e)
                                              If stopping Then Throw New ApplicationException("Stopped")
                                          End Sub
        ' An exception from a progress handler reaches the caller as ReadDataException, for reads
        ' and writes alike.
        Assert.Throws(Of ReadDataException)(Sub() usb.Read(New HP23Properties))
        Assert.Throws(Of ReadDataException)(Sub() usb.Write(New DeviceBatchNames))
        stopping = False
        ' With stopping cleared, the handlers stay attached but no longer throw, so this read runs
        ' to completion.
        usb.Read(New DeviceBatchNames)
    End Sub

    <Fact>
    Public Sub MeasurementGivesProbesRelayAndDevice()
        Dim measurement As IReadProperty = New DeviceMeasurement
        device.Read(measurement)
        Dim m = CType(measurement, DeviceMeasurement)
        Assert.Equal({45.2F, 50.1F}, m.Probe.Select(Function(p) p.Humi))
        Assert.Equal("%rH", m.Probe(1).HumiUnit)
        Assert.Equal("Relay 1", m.Relais(0).Description)
        Assert.Equal("V2.1", m.Version)
        ' A type-1 record cut short is skipped, and the device record after it is still read.
        m.SetData("1;45.2;%rH;0;=;6;HP23;V2.2;23000004;Desc;0")
        ' SetData replaces the earlier version, V2.1, with the V2.2 from the device record.
        Assert.Equal("V2.2", m.Version)
    End Sub

End Class
