' Wraps one addressed device behind a port and turns read, write, address-change and test requests
' into request/reply exchanges. Each operation opens a port through Communication and sets the
' baud rate. It can rewrap the command for relay through a probe (MakeHCC) or send it as a binary
' frame (WriteBinaryMessage), then reads the reply through the ASCII protocol and closes the port.
' In slave mode a first reply that echoes the sent command is skipped. Failures surface as a
' ReadDataException named after an eCODE value, and progress is forwarded through the two progress
' events.
Imports System.ComponentModel

Public Class DeviceBase
    ''' <summary>
    ''' Total byte count used as the denominator for read progress; SetupReadProgress sets it only
    ''' for large reads, so otherwise it keeps the value left by an earlier large read (zero at
    ''' first).
    ''' </summary>
    Private _ExpectedReadCount As Integer
    ''' <summary>
    ''' Created by every constructor; used for every reply and for non-binary writes, and its
    ''' ReadByteProgress drives ByteReceived.
    ''' </summary>
    Friend WithEvents Protocol As AsciiProtocol
    ''' <summary>
    ''' Stays Nothing until WriteBinaryMessage first runs, which is why the setters below check it
    ''' for Nothing.
    ''' </summary>
    Friend WithEvents Protocol2 As BinaryProtocol

    Public Event WriteDataProgress(sender As Object, e As ProgressEventArgs)
    ''' <summary>
    ''' Lets derived classes raise the event, since RaiseEvent only works inside the declaring
    ''' class.
    ''' </summary>
    Protected Sub OnWriteDataProgress(sender As Object, e As ProgressEventArgs)
        RaiseEvent WriteDataProgress(sender, e)
    End Sub

    Public Event ReadDataProgress(sender As Object, e As ProgressEventArgs)
    Protected Sub OnReadDataProgress(sender As Object, e As ProgressEventArgs)
        RaiseEvent ReadDataProgress(sender, e)
    End Sub

    ''' <summary>
    ''' Turns each byte-count notification from the ASCII protocol into a ReadDataProgress event
    ''' measured against the total estimated by SetupReadProgress.
    ''' </summary>
    Private Sub ByteReceived(Count As Integer) Handles Protocol.ReadByteProgress
        RaiseEvent ReadDataProgress(Me, New ProgressEventArgs(Count, _ExpectedReadCount))
    End Sub

    ''' <summary>
    ''' Estimates the reply size from the command text before a read. For an HRD command the four
    ''' characters at offset 8 are read as hex: "0100" gives 256, which is above 128, so the total
    ''' is 256*2+10 = 522. For an ERD command split on ';' the third field is used: 60 gives 60*4+10
    ''' = 250. Smaller counts leave the previous value in place.
    ''' </summary>
    Private Sub SetupReadProgress(ByRef ReadObject As IReadProperty)
        Dim ReadArray() As String
        If ReadObject.ReadCommand.StartsWith("HRD") Then
            ' Val with the "&h" prefix parses the substring as hexadecimal; the command must be at
            ' least 12 characters long or Substring throws.
            If ((Val("&h0" & ReadObject.ReadCommand.Substring(8, 4)) > 128)) Then
                _ExpectedReadCount = Val("&h0" & ReadObject.ReadCommand.Substring(8, 4)) * 2 + 10
            End If
        Else
            ReadArray = ReadObject.ReadCommand.Split(";"c)
            If ReadArray(0).StartsWith("ERD") Then
                ' Needs at least three ';' fields, and CType throws if the third one is not
                ' numeric.
                If CType(ReadArray(2), Double) > 50 Then
                    _ExpectedReadCount = (CType(ReadArray(2), Double) * 4) + 10
                End If
            End If
        End If
    End Sub

    Private m_DeviceID As Char = " "c
    ''' <summary>
    ''' CategoryAttribute groups these properties in a property browser; the setters also keep the
    ''' protocol objects in step.
    ''' </summary>
    <CategoryAttribute("Protokoll")>
    Public Property DeviceID() As Char
        Get
            Return m_DeviceID
        End Get
        Set(value As Char)
            m_DeviceID = value
            ' Pushes the ID into the existing protocol objects so later frames use it without
            ' rebuilding them.
            Protocol.DeviceID = value
            If Protocol2 IsNot Nothing Then Protocol2.DeviceID = value
        End Set
    End Property

    Private m_DeviceAddress As Integer = 99
    <CategoryAttribute("Protokoll")>
    Public Property Address() As Integer
        Get
            Return m_DeviceAddress
        End Get
        Set(value As Integer)
            m_DeviceAddress = value
            ' CType to Byte throws an OverflowException for values outside 0 to 255.
            Protocol.Address = CType(value, Byte)
            If Protocol2 IsNot Nothing Then Protocol2.Address = CType(value, Byte)
        End Set
    End Property

    ''' <summary>
    ''' True after a Read or Write whose reply carried the expected command, false after one that
    ''' did not; WriteAddress does not change it.
    ''' </summary>
    Private m_DeviceAvailable As Boolean = False

    Private m_DeviceIsSlave As Boolean
    <CategoryAttribute("Protokoll")>
    Property Slave() As Boolean
        Get
            Return m_DeviceIsSlave
        End Get
        Set(value As Boolean)
            m_DeviceIsSlave = value
            Protocol.IsSlave = value
            If Protocol2 IsNot Nothing Then Protocol2.IsSlave = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text because it is passed as-is to Communication.Config.
    ''' </summary>
    Private m_DeviceBaudrate As String
    <CategoryAttribute("Protokoll")>
    Property DeviceBaudrate() As String
        Get
            Return m_DeviceBaudrate
        End Get
        Set(value As String)
            m_DeviceBaudrate = value
        End Set
    End Property

    ''' <summary>
    ''' PortType and PortAddress are read only when an operation opens the port, so a change takes
    ''' effect on the next call.
    ''' </summary>
    Private m_PortType As Communication.ePortType
    <CategoryAttribute("Settings")>
    Property PortType() As ePortType
        Get
            Return m_PortType
        End Get
        Set(value As ePortType)
            m_PortType = value
        End Set
    End Property

    Private m_PortAddress As String
    <CategoryAttribute("Settings")>
    Property PortAddress() As String
        Get
            Return m_PortAddress
        End Get
        Set(value As String)
            m_PortAddress = value
        End Set
    End Property

    Private m_CommViaHCC As Boolean
    <CategoryAttribute("HCC")>
    Property CommViaHCC() As Boolean
        Get
            Return m_CommViaHCC
        End Get
        Set(value As Boolean)
            m_CommViaHCC = value
        End Set
    End Property

    Private m_CommViaHygroLog As Boolean
    <CategoryAttribute("HCC")>
    Property CommViaHygroLog() As Boolean
        Get
            Return m_CommViaHygroLog
        End Get
        Set(value As Boolean)
            m_CommViaHygroLog = value
        End Set
    End Property

    Private m_HCCProbeNumber As Integer
    <CategoryAttribute("HCC")>
    Property HCCProbeNumber As Integer
        Get
            Return m_HCCProbeNumber
        End Get
        Set(value As Integer)
            m_HCCProbeNumber = value
        End Set
    End Property

    <CategoryAttribute("Status")>
    ReadOnly Property ReceiveCount As Integer
        Get
            ' Reads straight through to the ASCII protocol, so it reflects that protocol's last
            ' reply.
            Return Me.Protocol.ReadLength
        End Get
    End Property

    ''' <summary>
    ''' ReceiveAddress and ReceiveID are filled from accepted Read or Write replies and keep their
    ''' old values after a failure.
    ''' </summary>
    Private m_ReceiveAddress As Integer
    <CategoryAttribute("Status")>
    ReadOnly Property ReceiveAddress() As Integer
        Get
            Return m_ReceiveAddress
        End Get
    End Property

    Private m_ReceiveID As Char
    <CategoryAttribute("Status")>
    ReadOnly Property ReceiveID As Char
        Get
            Return m_ReceiveID
        End Get
    End Property

    ''' <summary>
    ''' Only this constructor takes a port; the others default to USB, port address 0 and device
    ''' address 99.
    ''' </summary>
    Friend Sub New(Port As ePortType, PortAddress As String, DeviceID As Char, DeviceAddress As Integer, Slave As Boolean)
        m_DeviceID = DeviceID
        m_DeviceBaudrate = "19200"
        m_DeviceAddress = DeviceAddress
        m_DeviceIsSlave = Slave
        m_PortType = Port
        m_PortAddress = PortAddress
        ' The protocol is built from the fields directly, not through the property setters, which
        ' need it to exist already.
        Protocol = New AsciiProtocol(DeviceID, m_DeviceAddress, Slave)
    End Sub

    Friend Sub New(DeviceID As Char)
        m_DeviceID = DeviceID
        m_DeviceBaudrate = "19200"
        m_DeviceAddress = 99
        m_DeviceIsSlave = False
        m_PortType = Communication.ePortType.USB
        ' The integer 0 is converted to the string "0" for the String field.
        m_PortAddress = 0
        Protocol = New AsciiProtocol(m_DeviceID, m_DeviceAddress, False)
    End Sub

    Friend Sub New()
        m_DeviceID = " "c
        m_DeviceBaudrate = "19200"
        m_DeviceAddress = 99
        m_DeviceIsSlave = False
        m_PortType = Communication.ePortType.USB
        m_PortAddress = 0
        Protocol = New AsciiProtocol(m_DeviceID, m_DeviceAddress, False)
    End Sub

    ''' <summary>
    ''' Read NODE-Parameter from Connected Node
    ''' </summary>
    ''' <param name="deviceData">Data from connected Node</param>
    ''' <exception cref="Tellavan.ReadDataException">Throw this Exception if Reading was not succesfull</exception>
    Public Sub Read(ByRef deviceData As IReadProperty)
        ' Base timeout 800; Read adds relay delays on top of it.
        Read(deviceData, 800)
    End Sub


    ''' <summary>
    ''' Sends deviceData.ReadCommand and waits for the reply. SetData receives the reply data only
    ''' when the reply succeeded, carries the same three-letter command in lower case and is not
    ''' "ERR". Each relay option adds 500 to the timeout, so 800 with both HCC and HygroLog becomes
    ''' 1800.
    ''' </summary>
    Public Sub Read(ByRef deviceData As IReadProperty, readTimeout As Integer)

        Dim ReadCommand As String, ReadData As String = ""
        Dim Response As AsciiProtocol.Response
        Dim Handle As Integer
        Dim status As AsciiProtocol.eCODE

        Try
            ' A positive handle means the port opened; -2 is reported as PORT_BUSY and any other
            ' non-positive value as COMPORT_ERROR.
            Handle = Communication.Open(m_PortType, m_PortAddress, 10)
            If Handle > 0 Then
                Communication.Config(Handle, Me.m_DeviceBaudrate)
                ReadCommand = deviceData.ReadCommand
                ' MakeHCC turns ReadCommand into "HCC" and moves the original command into
                ' ReadData, which starts empty here.
                If Me.CommViaHCC Then MakeHCC(ReadCommand, ReadData)
                If Me.CommViaHCC Then readTimeout = readTimeout + 500
                If Me.CommViaHygroLog Then readTimeout = readTimeout + 500

                If Me.CommViaHygroLog Then
                    ' HygroLog sends the request as a binary frame, but the reply below is still
                    ' read with the ASCII protocol.
                    WriteBinaryMessage(Handle, ReadCommand, ReadData)
                Else
                    Protocol.WriteMessage(Handle, ReadCommand, ReadData)
                End If

                ' Must run before ReadMessage so ByteReceived reports against the right total.
                Me.SetupReadProgress(deviceData)
                Response = Protocol.ReadMessage(Handle, readTimeout)
                ' A slave first receives its own request echoed back: if the first reply matches
                ' the sent command in its original upper case, a second ReadMessage fetches the
                ' real answer. Under HCC the sent command is "HCC".
                If m_DeviceIsSlave Then
                    If Response.Status = AsciiProtocol.eCODE.SUCCESS And Response.Command = (ReadCommand.Substring(0, 3)) Then
                        Response = Protocol.ReadMessage(Handle, readTimeout)
                    End If
                End If
                ' The port is closed before the reply is judged, so the throw below needs no
                ' cleanup.
                Communication.Close(Handle)
                RaiseEvent ReadDataProgress(Me, New ProgressEventArgs(100))

                ' Compared with the unwrapped command from deviceData, so an ERD request relayed
                ' through HCC still expects "erd".
                If (Response.Status = AsciiProtocol.eCODE.SUCCESS And Response.Command = deviceData.ReadCommand.Substring(0, 3).ToLower) Then
                    m_DeviceAvailable = True
                    m_ReceiveID = Response.ID
                    m_ReceiveAddress = Response.Address
                    If Response.Data = "ERR" Then
                        status = AsciiProtocol.eCODE.DATA_ERROR
                    Else
                        status = AsciiProtocol.eCODE.SUCCESS
                        deviceData.SetData(Response.Data)
                    End If
                Else
                    m_DeviceAvailable = False
                    ' A successful frame with the wrong command is treated as a data error, not as
                    ' success.
                    If Response.Status = AsciiProtocol.eCODE.SUCCESS Then
                        status = AsciiProtocol.eCODE.DATA_ERROR
                    Else
                        status = Response.Status
                    End If
                End If
            Else
                If Handle = -2 Then
                    status = AsciiProtocol.eCODE.PORT_BUSY
                Else
                    status = AsciiProtocol.eCODE.COMPORT_ERROR
                End If
            End If

            ' The exception message is the enum member name, for example "PORT_BUSY".
            If status <> AsciiProtocol.eCODE.SUCCESS Then
                Throw New Tellavan.ReadDataException(([Enum].GetName(GetType(AsciiProtocol.eCODE), status)))
            End If

        Catch readException As ReadDataException
            ' Already built with the port closed, so it passes through unchanged.
            Throw
        Catch ex As ApplicationException
            ' Other application errors close the port and are reported as EXCEPTION_ERROR; any
            ' other exception closes the port and propagates as-is.
            Communication.Close(Handle)
            status = AsciiProtocol.eCODE.EXCEPTION_ERROR
            Throw New Tellavan.ReadDataException(([Enum].GetName(GetType(AsciiProtocol.eCODE), status)))
        Catch ex As Exception
            Communication.Close(Handle)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Write NODE-Parameter to Connected Node
    ''' </summary>
    ''' <param name="deviceData">Data to Write to connected Node</param>
    ''' <exception cref="Tellavan.ReadDataException">Throw this Exception if Writing was not succesfull</exception>
    Friend Sub Write(ByRef deviceData As IWriteProperty)
        ' Base timeout 1000 for each command.
        Write(deviceData, 1000)
    End Sub

    ''' <summary>
    ''' Sends each entry of deviceData.WriteCommand with the matching entry of GetData, in order,
    ''' reading one reply per command. The loop stops at the first reply that is not a success with
    ''' data "OK" and a matching lower-case command; for HCC-wrapped commands the command is not
    ''' compared. The reply of the last command sent decides the result. With three commands,
    ''' WriteDataProgress reports 0/2, 1/2 and 2/2, then the one-argument form.
    ''' </summary>
    Friend Sub Write(ByRef deviceData As IWriteProperty, readTimeout As Integer)
        Dim Response As AsciiProtocol.Response
        Dim Handle As Integer
        Dim status As AsciiProtocol.eCODE
        Dim writeCommand() As String
        Dim eomTimeout As Integer
        Dim hccDelay As Integer = 0
        Dim idx_cmd As Integer
        Dim ReadDataArray() As String
        Dim writeIndex As Integer

        Try
            ' Response is used without New, so it is a value type; its strings start empty so the
            ' checks after the loop have values to compare.
            Response.Command = ""
            Response.Data = ""

            eomTimeout = readTimeout
            ' Relay paths add 500 to each reply wait, while eomTimeout stays at readTimeout, so
            ' MakeHCC and WriteBinaryMessage choose the probe form from the base value.
            If Me.CommViaHCC Then hccDelay = 500
            If Me.CommViaHygroLog Then hccDelay = 500

            Handle = Communication.Open(m_PortType, m_PortAddress, 1000)
            If Handle > 0 Then
                Communication.Config(Handle, Me.m_DeviceBaudrate)
                writeCommand = deviceData.WriteCommand
                ReadDataArray = deviceData.GetData

                For idx_cmd = 0 To writeCommand.Length - 1
                    ' GetData must return at least as many entries as WriteCommand; MakeHCC
                    ' rewrites both array entries in place, turning the command into "HCC".
                    If Me.CommViaHCC Then MakeHCC(writeCommand(idx_cmd), ReadDataArray(idx_cmd), eomTimeout)

                    writeIndex = idx_cmd
                    RaiseEvent WriteDataProgress(Me, New ProgressEventArgs(writeIndex, writeCommand.Length - 1))
                    If Me.CommViaHygroLog Then
                        WriteBinaryMessage(Handle, writeCommand(writeIndex), ReadDataArray(writeIndex), eomTimeout)
                    Else
                        Me.Protocol.WriteMessage(Handle, writeCommand(writeIndex), ReadDataArray(writeIndex))
                    End If
                    Response = Me.Protocol.ReadMessage(Handle, eomTimeout + hccDelay)

                    If m_DeviceIsSlave Then
                        If Response.Status = AsciiProtocol.eCODE.SUCCESS And Response.Command = (writeCommand(idx_cmd).Substring(0, 3)) Then
                            Response = Me.Protocol.ReadMessage(Handle, eomTimeout + hccDelay)
                        End If
                    End If

                    ' For a command rewritten to "HCC" only the status and the "OK" data are
                    ' checked here, not the reply command.
                    If Response.Status = AsciiProtocol.eCODE.SUCCESS And _
                       (writeCommand(writeIndex) = "HCC" Or Response.Command = writeCommand(writeIndex).Substring(0, 3).ToLower) And _
                        Response.Data = "OK" Then
                        If (writeIndex < writeCommand.Length - 1) Then
                            ' A 50 ms pause separates consecutive commands; none follows the last
                            ' one.
                            System.Threading.Thread.Sleep(50)
                        End If
                    Else
                        Exit For
                    End If
                Next

                RaiseEvent WriteDataProgress(Me, New ProgressEventArgs(100))
                Communication.Close(Handle)

                ' Re-checks the reply of the last command sent; under HCC the expected command is
                ' "hcc", because the array entry was rewritten.
                If Response.Status = AsciiProtocol.eCODE.SUCCESS And Response.Command = (writeCommand(writeIndex).Substring(0, 3).ToLower) Then
                    ' The status and command matched, but the data was not "OK".
                    If Response.Data <> "OK" Then
                        status = AsciiProtocol.eCODE.DATA_ERROR
                    End If
                    m_ReceiveID = Response.ID
                    m_ReceiveAddress = Response.Address
                    m_DeviceAvailable = True
                Else
                    m_DeviceAvailable = False
                    status = Response.Status
                End If
            Else
                If Handle = -2 Then
                    status = AsciiProtocol.eCODE.PORT_BUSY
                Else
                    status = AsciiProtocol.eCODE.COMPORT_ERROR
                End If
            End If

            If status <> AsciiProtocol.eCODE.SUCCESS Then
                Throw New Tellavan.ReadDataException(([Enum].GetName(GetType(AsciiProtocol.eCODE), status)))
            End If

        Catch writeException As ReadDataException
            Throw

        Catch appException As ApplicationException
            Communication.Close(Handle)
            ' The original ApplicationException message is kept here, whereas Read reports
            ' EXCEPTION_ERROR.
            Throw New Tellavan.ReadDataException(appException.Message)
        Catch ex As Exception
            Communication.Close(Handle)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Write Address to Connected Node
    ''' </summary>
    ''' <param name="SerialNumber">Serialnumner from Node which gets New Address</param>
    ''' <param name="Address">New Address from Node</param>
    ''' <exception cref="Tellavan.ReadDataException">Throw this Exception if Writing was not succesfull</exception>
    Public Sub WriteAddress(SerialNumber As String, Address As Integer)
        ' Sends a REN command with the serial number padded to ten characters and the new address,
        ' then reads one reply with a fixed timeout of 1000.
        Dim Response As AsciiProtocol.Response
        Dim ReadCommand As String, ReadData As String
        Dim Handle As Integer
        Dim status As AsciiProtocol.eCODE

        Try

            Response.Command = ""
            Response.Data = ""

            ' These checks run before the port is opened; an ArgumentException is not an
            ' ApplicationException, so it reaches the last Catch and propagates unchanged.
            If String.IsNullOrEmpty(SerialNumber) OrElse (SerialNumber.Length < 8 Or SerialNumber.Length > 10) Then
                Throw New ArgumentException("Length of Serialnumber must be 8..10")
            End If
            If Address < 0 Or Address > 64 Then
                Throw New ArgumentException("Address out of valid range (0...64)")
            End If

            Handle = Communication.Open(m_PortType, m_PortAddress, 1000)
            If Handle > 0 Then
                Communication.Config(Handle, Me.m_DeviceBaudrate)
                ' For example " 12345678" trims to "12345678" and pads to "12345678  ", so address
                ' 5 gives the data "12345678  ;5;".
                SerialNumber = SerialNumber.Trim.PadRight(10, " "c)
                ReadCommand = "REN"
                ReadData = SerialNumber & ";" & Address & ";"
                If Me.CommViaHCC Then MakeHCC(ReadCommand, ReadData)

                If CommViaHygroLog Then
                    ' Passes 800, which is not above 1000, so WriteBinaryMessage uses the probe
                    ' number unshifted.
                    WriteBinaryMessage(Handle, ReadCommand, ReadData, 800)
                Else
                    Me.Protocol.WriteMessage(Handle, ReadCommand, ReadData)
                End If
                Response = Me.Protocol.ReadMessage(Handle, 1000)

                If m_DeviceIsSlave Then
                    If Response.Status = AsciiProtocol.eCODE.SUCCESS And Response.Command = (ReadCommand.Substring(0, 3)) Then
                        Response = Me.Protocol.ReadMessage(Handle, 1000)
                    End If
                End If
                Communication.Close(Handle)

                If Response.Status = AsciiProtocol.eCODE.SUCCESS Then
                    If Response.Data = "OK" And Response.Command = "ren" Then
                        ' Takes the address reported in the reply through the property setter,
                        ' which also updates the protocols; this is skipped when relayed through
                        ' HCC.
                        If Not Me.CommViaHCC Then Me.Address = Response.Address
                        status = AsciiProtocol.eCODE.SUCCESS
                    Else
                        status = AsciiProtocol.eCODE.DATA_ERROR
                    End If
                Else
                    status = Response.Status
                End If
            Else
                If Handle = -2 Then
                    status = AsciiProtocol.eCODE.PORT_BUSY
                Else
                    status = AsciiProtocol.eCODE.COMPORT_ERROR
                End If
            End If

            If status <> AsciiProtocol.eCODE.SUCCESS Then
                Throw New Tellavan.ReadDataException(([Enum].GetName(GetType(AsciiProtocol.eCODE), status)))
            End If
        Catch writeException As ReadDataException
            Throw

        Catch appException As ApplicationException
            Communication.Close(Handle)
            Throw New Tellavan.ReadDataException(appException.Message)
        Catch ex As Exception
            Communication.Close(Handle)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' TEST Command to Connected Node
    ''' </summary>
    ''' <param name="TestParameter">Parameter to run TEST command</param>
    ''' <exception cref="Tellavan.ReadDataException">Throw this Exception if Test was not succesfull</exception>
    Friend Sub TestCommand(ByRef TestParameter As ITestCommand)

        ' Runs a TST command with the test number as two digits, so test 5 with parameter "x"
        ' sends "05;x;". TestParameter.TestDelay is both the reply timeout and the switch for
        ' whether a reply is expected: zero means no reply is read and Result gets a single
        ' placeholder. Otherwise the reply data is split on ';' into Result.
        Dim Response As AsciiProtocol.Response
        Dim ReadCommand As String, ReadData As String
        Dim Handle As Integer
        Dim testDelay As Integer = 400
        Dim testResponse() As String
        Dim testResults() As String
        Dim indexT As Integer

        Try
            Handle = Communication.Open(Me.PortType, Me.PortAddress, 1000)
            If Handle > 0 Then
                Communication.Config(Handle, Me.DeviceBaudrate)
                testDelay = TestParameter.TestDelay

                ReadCommand = "TST"
                ReadData = Format(TestParameter.TestNumber, "00") & ";" & TestParameter.Parameter & ";"
                ' A delay above 1000 makes MakeHCC use the letter form of the probe.
                If Me.CommViaHCC Then MakeHCC(ReadCommand, ReadData, testDelay)
                ' A zero delay stays zero under HCC, but HygroLog always adds 500, so a HygroLog
                ' test with delay 0 still waits 500 for a reply.
                If Me.CommViaHCC And testDelay > 0 Then testDelay = testDelay + 400
                If Me.CommViaHygroLog Then testDelay = testDelay + 500

                If Me.CommViaHygroLog Then
                    WriteBinaryMessage(Handle, ReadCommand, ReadData, testDelay)
                Else
                    Me.Protocol.WriteMessage(Handle, ReadCommand, ReadData)
                End If
                If testDelay > 0 Then
                    Response = Me.Protocol.ReadMessage(Handle, testDelay)
                    ' The same echo skip as in Read, done through the Slave property instead of
                    ' the field.
                    If Me.Slave Then
                        If Response.Status = AsciiProtocol.eCODE.SUCCESS And Response.Command = (ReadCommand.Substring(0, 3)) Then
                            Response = Me.Protocol.ReadMessage(Handle, testDelay)
                        End If
                    End If
                End If
                Communication.Close(Handle)

                If testDelay = 0 Then
                    ' Result gets a new array before it is filled, so any previous result is
                    ' replaced.
                    ReDim testResults(0)
                    TestParameter.Result = testResults
                    TestParameter.Result(0) = "[Test has no Answer]"
                    ' Forced to success because no reply was awaited.
                    Response.Status = AsciiProtocol.eCODE.SUCCESS
                Else
                    If Response.Status = AsciiProtocol.eCODE.SUCCESS Then
                        If Response.Command = "tst" Then
                            testResponse = Response.Data.Split(";"c)
                            ReDim testResults(testResponse.Length - 1)
                            TestParameter.Result = testResults

                            For indexT = 0 To testResponse.Length - 1
                                TestParameter.Result(indexT) = testResponse(indexT)
                            Next
                        End If
                    End If
                End If
            Else
                ' Any failed open is reported as PORT_BUSY here; the other methods report -2 and
                ' other failures separately.
                Response.Status = AsciiProtocol.eCODE.PORT_BUSY
            End If

            If Response.Status <> AsciiProtocol.eCODE.SUCCESS Then
                Throw New Tellavan.ReadDataException(([Enum].GetName(GetType(AsciiProtocol.eCODE), Response.Status)))
            End If
        Catch writeException As ReadDataException
            Throw

        Catch appException As ApplicationException
            Communication.Close(Handle)
            Throw New Tellavan.ReadDataException(appException.Message)
        Catch ex As Exception
            Communication.Close(Handle)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rewraps a command for relay to a probe: the data becomes the probe selector, ';', the
    ''' original command, a space and the original data, and the command becomes "HCC". Timeouts
    ''' above 1000 choose a letter (probe 0 gives "A", probe 2 gives "C"), otherwise a single digit,
    ''' so probe 3 with ERD and "1;2" gives "3;ERD 1;2". Both parameters are ByRef and are changed
    ''' for the caller.
    ''' </summary>
    Protected Sub MakeHCC(ByRef Command As String, ByRef Data As String, Optional Timeout As Integer = 500)
        If Timeout > 1000 Then
            Data = Chr(Me.HCCProbeNumber + 65) & ";" & Command & " " & Data
        Else
            Data = Format(Me.HCCProbeNumber, "0") & ";" & Command & " " & Data
        End If
        Command = "HCC"
    End Sub

    ''' <summary>
    ''' Builds the same text frame the ASCII protocol would carry and passes its bytes to the binary
    ''' protocol as payload. That protocol is created on first use from the current ID, address and
    ''' slave setting.
    ''' </summary>
    Protected Sub WriteBinaryMessage(Handle As Integer, Command As String, Data As String, Optional Timeout As Integer = 500)
        If Protocol2 Is Nothing Then
            Protocol2 = New BinaryProtocol(DeviceID, Address, Slave)
        End If
        Dim ByteArray() As Byte
        Dim indexByte As Integer

        ' Frame layout: "{ 99", the command, a space and the data when the data is non-empty, the
        ' ASCII protocol's checksum over that text, then a carriage return.
        Dim Txbuffer As String = "{ " & "99" & Command
        If Data > "" Then Txbuffer = Txbuffer & " " & Data
        Txbuffer = Txbuffer & Protocol.Checksum(Txbuffer) & vbCr

        ReDim ByteArray(Txbuffer.Length - 1)
        For indexByte = 0 To Txbuffer.Length - 1
            ' Asc maps each character to its character code, giving one byte per character.
            ByteArray(indexByte) = Asc(Txbuffer(indexByte))
        Next

        ' As in MakeHCC, a timeout above 1000 shifts the probe value, here by 17, instead of using
        ' it directly.
        If Timeout > 1000 Then
            Protocol2.WriteMessage(Handle, 43, HCCProbeNumber + 17, ByteArray.Length, ByteArray)
        Else
            Protocol2.WriteMessage(Handle, 43, HCCProbeNumber, ByteArray.Length, ByteArray)
        End If
    End Sub

End Class
