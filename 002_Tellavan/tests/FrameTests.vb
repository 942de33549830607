''' <summary>
''' The ASCII frame rules every read and write rests on.
''' </summary>
Public Class FrameTests

    ''' <summary>
    ''' One protocol object serves this class, but xUnit builds a new class instance for each test,
    ''' so setting IsSlave in one test does not reach the others.
    ''' </summary>
    Private ReadOnly protocol As New AsciiProtocol("A"c, 1, False)

    <Fact>
    Public Sub RequestsCarryIdAddressCommandAndChecksum()
        ' A request is "{", the ID "A", the address as two digits ("01" for 1), the command, one
        ' checksum character over everything before it, and a carriage return; with empty data
        ' nothing follows the command.
        Dim frame = protocol.AssembleWriteString("RDS", "")
        Assert.Equal("{A01RDS" & protocol.Checksum("{A01RDS") & vbCr, frame)
        Assert.Equal("#"c, protocol.Checksum("AB"))
        protocol.IsSlave = True
        ' With IsSlave set, the frame gains a leading "|" and the data follows the command after a
        ' space; only the first 17 characters are compared, so the checksum and carriage return go
        ' unchecked here.
        Assert.Equal("|{A01HRD 020000C0", protocol.AssembleWriteString("HRD", "020000C0").Substring(0, 17))
    End Sub

    <Fact>
    Public Sub RepliesAreCheckedBeforeUse()
        Dim good = "{A05rds 1;2" & protocol.Checksum("{A05rds 1;2") & vbCr
        Dim reply = protocol.CheckReceivedString(good)
        Assert.Equal(AsciiProtocol.eCODE.SUCCESS, reply.Status)
        Assert.Equal(5, reply.Address)
        Assert.Equal("rds", reply.Command)
        Assert.Equal("1;2", reply.Data)
        ' A "}" checksum is taken without verification.
        Assert.Equal(AsciiProtocol.eCODE.SUCCESS, protocol.CheckReceivedString("{A05rds 1;2}" & vbCr).Status)
        ' The data is changed to "1;3" while the checksum is the one computed for "1;2", and that
        ' mismatch is reported as CRC_ERROR.
        Assert.Equal(AsciiProtocol.eCODE.CRC_ERROR, protocol.CheckReceivedString("{A05rds 1;3" & protocol.Checksum("{A05rds 1;2") & vbCr).Status)
        Assert.Equal(AsciiProtocol.eCODE.DATA_ERROR, protocol.CheckReceivedString("{A05rd}" & vbCr).Status)
        Assert.Equal(AsciiProtocol.eCODE.DATA_ERROR, protocol.CheckReceivedString(Nothing).Status)
        ' A frame this short read from the line is DATA_ERROR as well.
        Dim line As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port; the task reads the request up to byte 13, sends
        ' a three-byte reply, then blocks on one more read so the connection stays open while the
        ' client handles the reply.
        line.Start()
        Dim answer = Threading.Tasks.Task.Run(Sub()
                                                  Using client = line.AcceptTcpClient(), stream = client.GetStream()
                                                      Do : Loop Until stream.ReadByte() = 13
                                                      stream.Write({123, 125, 13}, 0, 3)
                                                      stream.ReadByte()
                                                  End Using
                                              End Sub)
        Dim device As New HP23.HP23(ePortType.TCP, "127.0.0.1:" & CType(line.LocalEndpoint, Net.IPEndPoint).Port, " "c, 99, False)
        Assert.Equal("DATA_ERROR", Assert.Throws(Of ReadDataException)(Sub() device.Read(New DeviceStatusInfo)).Message)
        line.Stop()
    End Sub

    <Fact>
    Public Sub SlaveEchoIsSkipped()
        Using standIn As New StandIn("hp23", "23000005")
            Dim device As New HP23.HP23(ePortType.TCP, standIn.TcpAddress, " "c, 99, True)
            Dim status As IReadProperty = New DeviceStatusInfo
            device.Read(status)
            Assert.Equal("English", CType(status, DeviceStatusInfo).Language)
        End Using
    End Sub

End Class
