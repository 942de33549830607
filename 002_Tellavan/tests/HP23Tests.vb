''' <summary>
''' Each test starts a StandIn instrument with its own serial, connects an HP23 to it over TCP or
''' USB, and reads a status and a measurement to check the values that instrument reports. The Using
''' block stops the instrument afterwards.
''' </summary>
Public Class HP23Tests

    <Fact>
    Public Sub StatusAndMeasurementOverTcp()
        Using standIn As New StandIn("hp23", "23000001")
            Dim device As New HP23.HP23(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)
            Dim status As IReadProperty = New DeviceStatusInfo
            device.Read(status)
            Assert.Equal("English", CType(status, DeviceStatusInfo).Language)
            Dim measurement As IReadProperty = New DeviceMeasurement
            device.Read(measurement)
            Assert.Equal("23000001", CType(measurement, DeviceMeasurement).Serialnumber)
        End Using
    End Sub

    <Fact>
    Public Sub StatusAndMeasurementOverUsb()
        Using standIn As New StandIn("hp23", "23000002")
            ' StandIn publishes its location through FTD2XX_DEVICES, so the USB port list is
            ' expected to hold exactly that one location.
            Assert.Equal({standIn.Location.ToString}, Tools.GetAvailableUSBPorts)
            Dim device As New HP23.HP23(ePortType.USB, standIn.Location.ToString, " "c, 99, False)
            Dim status As IReadProperty = New DeviceStatusInfo
            device.Read(status)
            Assert.Equal(3, CType(status, DeviceStatusInfo).BatchSize1)
            Dim measurement As IReadProperty = New DeviceMeasurement
            device.Read(measurement)
            Assert.Equal("HP23", CType(measurement, DeviceMeasurement).Description)
        End Using
    End Sub

End Class
