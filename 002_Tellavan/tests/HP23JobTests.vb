''' <summary>
''' The HP23 jobs H1-H11 against the HP23 stand-in over TCP, and with the slave cable.
''' </summary>
Public Class HP23JobTests
    Implements IDisposable

    Private ReadOnly standIn As New StandIn("hp23", "23000003")
    Private ReadOnly device As New HP23.HP23(ePortType.TCP, standIn.TcpAddress, " "c, 99, False)

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Dispose()
    End Sub

    ''' <summary>
    ''' Passes the object to device.Read through a variable of interface type and returns that same
    ''' object, which the read fills in place, so callers keep the concrete type without a cast.
    ''' </summary>
    Private Function Read(Of T As IReadProperty)(data As T) As T
        Dim p As IReadProperty = data
        device.Read(p)
        Return data
    End Function

    Private Sub Write(data As IWriteProperty)
        device.Write(data)
    End Sub

    ''' <summary>A date stamp of the FDA block at 0x1C0: 5-second steps since 2000.</summary>
    Private Function Stamp(offset As Integer) As DateTime
        ' The stored value counts 5-second steps, so a value of 12 gives 60 seconds, which is 1
        ' January 2000 00:01:00; offsets 8, 16, 24 and 32 are the stamps checked after property,
        ' log-setting and clock writes.
        Return New DateTime(2000, 1, 1).AddSeconds(BitConverter.ToUInt32(standIn.Device.Ram, &H1C0 + offset) * 5.0)
    End Function

    Private Shared Sub AssertNow(time As DateTime)
        Assert.InRange(time, DateTime.Now.AddSeconds(-10), DateTime.Now.AddSeconds(10))
    End Sub

    <Fact>
    Public Sub StatusGivesClockBatchesAndLanguage()
        Dim status = Read(New DeviceStatusInfo)
        AssertNow(status.DeviceTime)
        Assert.Equal({3, 0, 2, 0, 0, 0, 0, 0}, Enumerable.Range(0, 8).Select(Function(i) status.GetBatchSize(i)))
        Assert.Equal("English", status.Language)
    End Sub

    <Fact>
    Public Sub PropertiesAreWrittenWithTheirDate()
        Dim properties = Read(New HP23Properties)
        Assert.Equal("HP23", properties.Description)
        properties.Description = "Cellar"
        properties.DeltaTTrend = 0.3F
        Write(properties)
        properties = Read(New HP23Properties)
        Assert.Equal("Cellar", properties.Description)
        Assert.Equal(0.3F, properties.DeltaTTrend)
        AssertNow(Stamp(8))
    End Sub

    <Fact>
    Public Sub LogSettingsAreWrittenWithTheirDate()
        Dim settings As New DeviceLogSettings With {.Status = DeviceLogSettings.eLogStatus.LOG_RUNNING, .Mode = DeviceLogSettings.eLogMode.RingBuffer, .Probe1 = True, .Intervall = TimeSpan.FromSeconds(90)}
        Write(settings)
        settings = Read(New DeviceLogSettings)
        Assert.Equal(DeviceLogSettings.eLogMode.RingBuffer, settings.Mode)
        Assert.True(settings.Probe1)
        Assert.False(settings.Probe2)
        Assert.Equal(TimeSpan.FromSeconds(90), settings.Intervall)
        AssertNow(Stamp(16))
    End Sub

    <Fact>
    Public Sub LogFileGivesItsEntries()
        Dim log As New DeviceLogFile
        ' The log read needs the log settings and the file size from the status to be set before
        ' it runs.
        log.StatusInfo = Read(New DeviceLogSettings)
        log.ReadFileSize = Read(New DeviceStatusInfo).LoggFileSize
        Read(log)
        Assert.Equal(4, log.LoggData.Count)
        Assert.Equal({45.1F, 21.3F, 50.05F, 22.1F}, log.LoggData(0).Values)
        Dim marked = log.LoggData(1).Time
        Assert.Equal(marked.AddSeconds(-60), log.LoggData(0).Time)
        ' Entries 0 and 1 are 60 seconds apart, entry 1 lies about an hour before now, and the
        ' last entry lies at now.
        AssertNow(marked.AddHours(1))
        AssertNow(log.LoggData(3).Time)
    End Sub

    <Fact>
    Public Sub BatchGivesItsEntries()
        ' BatchNumber 2 matches GetBatchSize(2) = 2 in the status, and the read returns exactly
        ' two entries, 600 seconds apart.
        Dim batch As New DeviceBatchFile With {.StatusInfo = Read(New DeviceStatusInfo), .BatchNumber = 2}
        Read(batch)
        Assert.Equal({40.02F, 41.02F}, batch.LoggData.Select(Function(e) e.Humi))
        Assert.Equal(600, (batch.LoggData(1).Time - batch.LoggData(0).Time).TotalSeconds)
    End Sub

    <Fact>
    Public Sub BatchNamesAreWritten()
        Dim names = Read(New DeviceBatchNames)
        names.BatchName1 = "Cellar north"
        names.BatchName8 = "Attic"
        Write(names)
        names = Read(New DeviceBatchNames)
        ' The setters are numbered from 1 and GetBatchName from 0, so BatchName1 is index 0 and
        ' BatchName8 is index 7.
        Assert.Equal("Cellar north", names.GetBatchName(0))
        Assert.Equal("Attic", names.GetBatchName(7))
    End Sub

    <Fact>
    Public Sub ClearBatchEmptiesIt()
        ' ClearBatch is zero-based as well: clearing 0 takes BatchSize1 from 3 to 0 and leaves
        ' BatchSize3 at 2.
        device.ClearBatch(0)
        Assert.Equal(0, Read(New DeviceStatusInfo).BatchSize1)
        Assert.Equal(2, Read(New DeviceStatusInfo).BatchSize3)
    End Sub

    <Fact>
    Public Sub WriteProtectionIsSet()
        device.SetWriteProtection(True)
        Assert.True(standIn.Device.WriteProtected)
        device.SetWriteProtection(False)
        Assert.False(standIn.Device.WriteProtected)
    End Sub

    <Fact>
    Public Sub ClockIsSetWithItsDates()
        Dim time As New DateTime(2026, 3, 1, 12, 0, 0)
        Write(New DeviceTimeInfo(time))
        ' The clock may run up to 5 seconds past the set time before it is read back, while both
        ' stamps at offsets 24 and 32 take the present time, not the time written.
        Assert.InRange(Read(New DeviceStatusInfo).DeviceTime, time, time.AddSeconds(5))
        AssertNow(Stamp(24))
        AssertNow(Stamp(32))
    End Sub

    Private Shared Function German() As HP23LanguageData
        Return New HP23LanguageData With {.LanguageNumber = 1, .Text_21Chars = {"Deutsch", "Messen"}, .Text_10Char = {"Ja", "Nein"}}
    End Function

    <Fact>
    Public Sub LanguageIsWritten()
        Write(German())
        Assert.Equal("Deutsch", Read(New DeviceStatusInfo).Language)
        ' The texts start at byte 1024 + 2048 of RAM: "Deutsch" padded with spaces to 12
        ' characters, one carriage return, then "Messen", giving 12 + 1 + 6 = 19 bytes.
        Assert.Equal("Deutsch     " & vbCr & "Messen", Text.Encoding.ASCII.GetString(standIn.Device.Ram, 1024 + 2048, 19))
    End Sub

    <Fact>
    Public Sub FormulaIsWritten()
        Dim formula = Read(New HP23FormulaInterpreter)
        formula.Formula1 = "T*2"
        formula.Enable = True
        Write(formula)
        formula = Read(New HP23FormulaInterpreter)
        Assert.Equal("T*2", formula.Formula1)
        Assert.True(formula.Enable)
    End Sub

    <Fact>
    Public Sub SlaveCableWritesInChunks()
        device.Slave = True
        Dim properties = Read(New HP23Properties)
        properties.Description = "Slave"
        Write(properties)
        Dim names = Read(New DeviceBatchNames)
        names.BatchName8 = "Last"
        Write(names)
        Write(German())
        Write(New DeviceLogSettings With {.Probe2 = True, .Intervall = TimeSpan.FromSeconds(30)})
        device.Slave = False
        Assert.Equal("Slave", Read(New HP23Properties).Description)
        Assert.Equal("Last", Read(New DeviceBatchNames).BatchName8)
        Assert.Equal("Deutsch", Read(New DeviceStatusInfo).Language)
        Assert.Equal("Deutsch", Text.Encoding.ASCII.GetString(standIn.Device.Ram, 1024 + 2048, 7))
        Assert.True(Read(New DeviceLogSettings).Probe2)
    End Sub

    <Fact>
    Public Sub FailuresRaiseReadDataException()
        ' The device answers "ERR" to a rename for another serial number.
        Assert.Equal("DATA_ERROR", Assert.Throws(Of ReadDataException)(Sub() device.WriteAddress("99999999", 5)).Message)
        ' No device answers at address 7.
        device.Address = 7
        ' With the address set to 7, the request goes unanswered and the read ends in
        ' TIMEOUT_ERROR.
        Assert.Equal("TIMEOUT_ERROR", Assert.Throws(Of ReadDataException)(Sub() Read(New DeviceStatusInfo)).Message)
        ' No device listens on the port.
        standIn.Dispose()
        device.Address = 99
        Assert.Throws(Of ReadDataException)(Sub() Read(New DeviceStatusInfo))
        Dim missing As New HP23.HP23(ePortType.USB, "4242", " "c, 99, False)
        Assert.Equal("COMPORT_ERROR", Assert.Throws(Of ReadDataException)(Sub() missing.Read(New DeviceStatusInfo)).Message)
    End Sub

End Class
