''' <summary>
''' HygroClip and HF5 jobs, and the bus address change, against their stand-ins over TCP.
''' </summary>
Public Class ProbeJobTests

    <Fact>
    Public Sub HygroClipPropertiesAreWrittenWithTheirDate()
        Using standIn As New StandIn("hygroclip", "61000001")
            Dim clip As New HygroClip.Hygroclip(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)
            Dim properties As IReadProperty = New HygroClip.DeviceProperties
            clip.Read(properties)
            ' One field of the object just read is changed and the object is written whole, so the
            ' other fields go back with the values that were read.
            CType(properties, HygroClip.DeviceProperties).Description = "Store 4"
            clip.Write(CType(properties, IWriteProperty))
            Dim back As IReadProperty = New HygroClip.DeviceProperties
            clip.Read(back)
            Assert.Equal("Store 4", CType(back, HygroClip.DeviceProperties).Description)
            Dim fda As IReadProperty = New HygroClip.DeviceFDAInfo
            clip.Read(fda)
            ' The property write stamps PropertyDate in the FDA info with the present time, which
            ' is checked to within 10 seconds either way.
            Assert.InRange(CType(fda, HygroClip.DeviceFDAInfo).PropertyDate, DateTime.Now.AddSeconds(-10), DateTime.Now.AddSeconds(10))
        End Using
    End Sub

    <Fact>
    Public Sub HygroClipLanguageAndWriteProtectionAreWritten()
        Using standIn As New StandIn("hygroclip", "61000002")
            Dim clip As New HygroClip.Hygroclip(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)
            Dim language As New HygroClip.LanguageData With {.Language = "Deutsch"}
            clip.Write(language)
            Assert.Equal("Deutsch", Text.Encoding.ASCII.GetString(standIn.Device.LanguageBank, 0, 7))
            clip.SetWriteProtection(True)
            Assert.True(standIn.Device.WriteProtected)
        End Using
    End Sub

    <Fact>
    Public Sub AddressChangeMovesTheDevice()
        Using standIn As New StandIn("hygroclip", "61000003")
            Dim clip As New HygroClip.Hygroclip(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)
            clip.WriteAddress("61000003", 5)
            Assert.Equal(5, clip.Address)
            Assert.Equal(5, standIn.Device.Address)
            Dim properties As IReadProperty = New HygroClip.DeviceProperties
            clip.Read(properties)
            Assert.Equal(5, clip.ReceiveAddress)
        End Using
    End Sub

    <Fact>
    Public Sub HF5PropertiesLanguageAndWriteProtection()
        Using standIn As New StandIn("hf5", "55000001")
            Dim probe As New HF5.HF5(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)
            Dim properties As IReadProperty = New HF5.DeviceProperties
            probe.Read(properties)
            CType(properties, HF5.DeviceProperties).TrendEnable = True
            probe.Write(CType(properties, IWriteProperty))
            Dim back As IReadProperty = New HF5.DeviceProperties
            probe.Read(back)
            Assert.True(CType(back, HF5.DeviceProperties).TrendEnable)
            probe.Write(New HF5.LanguageData With {.Language = "Francais"})
            ' The HF5 text is only checked to appear somewhere in the EEPROM image, not at a fixed
            ' offset.
            Assert.Contains("Francais", Text.Encoding.ASCII.GetString(standIn.Device.Eeprom))
            probe.SetWriteProtection(True)
            Assert.True(standIn.Device.WriteProtected)
        End Using
    End Sub

End Class
