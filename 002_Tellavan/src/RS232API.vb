' Drives a serial port through direct kernel32 calls behind the same IPortDriver interface,
' keeping the line settings in fields rather than in a SerialPort object. The constructor and
' SetConfig only record baud rate, parity, data bits and stop bits. Open turns them into a DCB and
' applies them to a handle from CreateFile, so settings changed later take effect at the next
' Open. Read and Write work synchronously on that handle; Read rewrites the port timeouts first
' and Write purges both queues first. mhRS holds INVALID_HANDLE_VALUE whenever no port is held,
' and Close and Dispose reset it to that.
Imports System.Runtime.InteropServices

Friend Class RS232API
    Implements IPortDriver, IDisposable

#Region "Member Variable"
    ''' <summary>
    ''' Win32 handle from CreateFile; INVALID_HANDLE_VALUE whenever no port is held.
    ''' </summary>
    Private mhRS As Integer = INVALID_HANDLE_VALUE
    Private miPort As Integer = 1
    ''' <summary>
    ''' Total read timeout in milliseconds passed to SetCommTimeouts. Every Read overwrites it with
    ''' its own Timeout plus m_TimeoutOffset.
    ''' </summary>
    Private miTimeout As Integer = 70
    Private miBaudRate As Integer = 9600
    Private meParity As DataParity = DataParity.Parity_None
    Private meStopBit As DataStopBit = CType(0, DataStopBit)
    Private miDataBit As Integer = 8
    ''' <summary>
    ''' Size of each driver queue requested in SetupComm, and the Read length used when 0 is asked
    ''' for.
    ''' </summary>
    Private miBufferSize As Integer = 512
    ''' <summary>
    ''' Receive buffer, reallocated on each Read and then handed to the caller as Data.
    ''' </summary>
    Private mabtRxBuf() As Byte
    Private mbDisposed As Boolean

#End Region

#Region "Parameters"
    ''' <summary>
    ''' The values equal the Win32 parity codes written into DCB.Parity, and Open also uses them to
    ''' index the letters of "NOEM".
    ''' </summary>
    Public Enum DataParity
        Parity_None = 0
        Parity_Odd = 1
        Parity_Even = 2
        Parity_Mark = 3
    End Enum
    Public Enum DataStopBit
        StopBit_1 = 1
        StopBit_2 = 2
    End Enum
    ''' <summary>
    ''' Mirrors the Win32 DCB; Bits1 carries its packed flag bits as one integer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Private Structure DCB
        Public DCBlength As Integer
        Public BaudRate As Integer
        Public Bits1 As Integer
        Public wReserved As Int16
        Public XonLim As Int16
        Public XoffLim As Int16
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Char
        Public XoffChar As Char
        Public ErrorChar As Char
        Public EofChar As Char
        Public EvtChar As Char
        Public wReserved2 As Int16
    End Structure
    ''' <summary>
    ''' Mirrors Win32 COMMTIMEOUTS, with all values in milliseconds; pSetTimeout fills it in.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Private Structure COMMTIMEOUTS
        Public ReadIntervalTimeout As Integer
        Public ReadTotalTimeoutMultiplier As Integer
        Public ReadTotalTimeoutConstant As Integer
        Public WriteTotalTimeoutMultiplier As Integer
        Public WriteTotalTimeoutConstant As Integer
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure COMMCONFIG
        Dim dwSize As Integer
        Dim wVersion As Short
        Dim wReserved As Short
        Dim dcbx As DCB
        Dim dwProviderSubType As Integer
        Dim dwProviderOffset As Integer
        Dim dwProviderSize As Integer
        Dim wcProviderData As Byte
    End Structure
    ''' <summary>
    ''' Passed zeroed to ReadFile and WriteFile. The handle is opened without FILE_FLAG_OVERLAPPED,
    ''' so those calls finish before returning.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim Offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure

    Private Enum Lines
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum
    Private Enum PurgeBuffers
        RXAbort = &H2
        RXClear = &H8
        TxAbort = &H1
        TxClear = &H4
    End Enum

    <Flags()> _
    Public Enum EventMasks
        RxChar = &H1
        RXFlag = &H2
        TxBufferEmpty = &H4
        ClearToSend = &H8
        DataSetReady = &H10
        ReceiveLine = &H20
        Break = &H40
        StatusError = &H80
        Ring = &H100
    End Enum

    <Flags()> _
    Public Enum ModemStatusBits
        ClearToSendOn = &H10
        DataSetReadyOn = &H20
        RingIndicatorOn = &H40
        CarrierDetect = &H80
    End Enum

    Public Enum Mode
        NonOverlapped
        Overlapped
    End Enum
    ''' <summary>
    ''' PurgeComm flags; RXCLEAR and TXCLEAR discard the receive and transmit queues.
    ''' </summary>
    Const PURGE_RXABORT As Integer = &H2
    Const PURGE_RXCLEAR As Integer = &H8
    Const PURGE_TXABORT As Integer = &H1
    Const PURGE_TXCLEAR As Integer = &H4
    Const GENERIC_READ As Integer = &H80000000
    Const GENERIC_WRITE As Integer = &H40000000
    Const OPEN_EXISTING As Integer = 3
    ''' <summary>
    ''' CreateFile returns this on failure, and mhRS holds it whenever no port is held.
    ''' </summary>
    Const INVALID_HANDLE_VALUE As Integer = -1
    Const IO_BUFFER_SIZE As Integer = 1024
    Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Const ERROR_IO_PENDING As Integer = 997
    Const WAIT_OBJECT_0 As Integer = 0
    Const ERROR_IO_INCOMPLETE As Integer = 996
    Const WAIT_TIMEOUT As Integer = &H102
    Const INFINITE As Integer = -1
#End Region

#Region "API Declarations"
    <DllImport("kernel32.dll")> Private Shared Function SetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function GetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function BuildCommDCB(ByVal lpDef As String, ByRef lpDCB As DCB) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function SetupComm(ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function SetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function GetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function ClearCommError(ByVal hFile As Integer, ByVal lpErrors As Integer, ByVal l As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function PurgeComm(ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function EscapeCommFunction(ByVal hFile As Integer, ByVal ifunc As Long) As Boolean
    End Function
    <DllImport("kernel32.dll")> Private Shared Function WaitCommEvent(ByVal hFile As Integer, ByRef Mask As EventMasks, ByRef lpOverlap As OVERLAPPED) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function WriteFile(ByVal hFile As Integer, ByVal Buffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function ReadFile(ByVal hFile As Integer, ByVal Buffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function CreateFile(<MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function FormatMessage(ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Public Shared Function GetCommModemStatus(ByVal hFile As Integer, ByRef lpModemStatus As Integer) As Boolean
    End Function
    <DllImport("kernel32.dll")> Private Shared Function CreateEvent(ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpName As String) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function GetLastError() As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function WaitForSingleObject(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function GetOverlappedResult(ByVal hFile As Integer, ByRef lpOverlapped As OVERLAPPED, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function SetCommMask(ByVal hFile As Integer, ByVal lpEvtMask As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")> Private Shared Function GetDefaultCommConfig(ByVal lpszName As String, ByRef lpCC As COMMCONFIG, ByRef lpdwSize As Long) As Long
    End Function
#End Region


    Dim m_PortOpen As Boolean

    Dim PortNumber As Integer
    ''' <summary>
    ''' Stored for IPortDriver and kept apart from mhRS, the Win32 handle.
    ''' </summary>
    Dim m_Handle As Integer
    ''' <summary>
    ''' Milliseconds added to the Timeout of every Read.
    ''' </summary>
    Dim m_TimeoutOffset As Integer

    Public Property TimeoutOffset() As Integer
        Get
            Return m_TimeoutOffset
        End Get
        Set(ByVal value As Integer)
            m_TimeoutOffset = value
        End Set
    End Property

    Public Property Handle() As Integer Implements IPortDriver.Handle
        Get
            Return m_Handle
        End Get
        Set(ByVal value As Integer)
            m_Handle = value
        End Set
    End Property
    ''' <summary>
    ''' Records settings only: the COM number, the timeout offset and 19200 baud 8-N-1, which
    ''' replace the field initial values. No handle exists until Open.
    ''' </summary>
    Public Sub New(ByVal DeviceNumber As Byte, ByVal Timeout As Integer)
        PortNumber = DeviceNumber
        miPort = DeviceNumber
        m_TimeoutOffset = Timeout
        miBaudRate = 19200
        miDataBit = 8
        meParity = DataParity.Parity_None
        meStopBit = DataStopBit.StopBit_1
    End Sub


    ReadOnly Property Port() As Communication.ePortType Implements IPortDriver.Port
        Get
            Return Communication.ePortType.COM_API
        End Get
    End Property
    ReadOnly Property Address() As String Implements IPortDriver.Address
        Get
            Return PortNumber.ToString()
        End Get
    End Property
    ReadOnly Property Timeout() As Integer
        Get
            Return miTimeout
        End Get
    End Property
    ReadOnly Property Parity() As DataParity
        Get
            Return meParity
        End Get
    End Property

    ReadOnly Property StopBit() As DataStopBit
        Get
            Return meStopBit
        End Get
    End Property

    ReadOnly Property BaudRate() As Integer
        Get
            Return miBaudRate
        End Get
    End Property

    ReadOnly Property DataBit() As Integer
        Get
            Return miDataBit
        End Get
    End Property

    ReadOnly Property BufferSize() As Integer
        Get
            Return miBufferSize
        End Get
    End Property

    ReadOnly Property IsOpen() As Boolean Implements IPortDriver.IsOpen
        Get
            Return m_PortOpen
        End Get
    End Property


    Public Shared Function PortExists(ByVal PortNumber As Integer) As Boolean
        Dim Ports() As String = System.IO.Ports.SerialPort.GetPortNames()
        If Not Ports Is Nothing Then
            For i As Integer = 0 To Ports.Length - 1
                If Ports(i) = "COM" & PortNumber.ToString() Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Busy when already open, and PortError for a port number below 1 or for any failure.
    ''' The ApplicationExceptions raised inside are all caught before this method returns.
    ''' </summary>
    Public Function Open(ByVal WaitTime As Integer) As Communication.eOpenResult Implements IPortDriver.Open
        SyncLock Me

            Dim portDcb As New DCB()
            Dim lwParameters As Integer
            Dim lpError As Integer

            Try
                If Not m_PortOpen Then


                    lwParameters = 0
                    If (miPort > 0) Then

                        Try
                            ' Share mode 0 asks for exclusive access, and lwParameters 0 gives a
                            ' synchronous handle, which Read and Write rely on. The \\.\ prefix
                            ' lets the name reach ports numbered above 9 as well.
                            mhRS = CreateFile("\\.\COM" & miPort.ToString(), GENERIC_WRITE Or GENERIC_READ, _
                                              0, 0, OPEN_EXISTING, lwParameters, 0)
                            If (mhRS <> INVALID_HANDLE_VALUE) Then

                                ' Clears any pending line error and both queues, so leftover bytes
                                ' are not taken as a reply.
                                lpError = ClearCommError(mhRS, lpError, 0)
                                lpError = PurgeComm(mhRS, PURGE_TXCLEAR Or PURGE_RXCLEAR)

                                ' Starts from the port's current DCB, so fields the mode string
                                ' does not set keep the driver's values.
                                lpError = GetCommState(mhRS, portDcb)

                                ' Picks the parity letter by enum value, so Parity_Even (2)
                                ' selects "E". With the constructor settings the string becomes
                                ' "baud=19200 parity=N data=8 stop=1".
                                Dim cMode As String = "NOEM"
                                cMode = cMode.Substring(meParity, 1)
                                Dim CommParams As String = String.Format("baud={0} parity={1} data={2} stop={3}", _
                                                          miBaudRate, cMode, miDataBit, CInt(meStopBit))

                                lpError = BuildCommDCB(CommParams, portDcb)
                                ' Overwrites the packed flags so that only the lowest bit, binary
                                ' mode, stays set, which clears every other flag including parity
                                ' checking and flow control. The parity code is then written
                                ' directly.
                                portDcb.Bits1 = 1
                                portDcb.Parity = CByte(meParity)

                                lpError = SetCommState(mhRS, portDcb)

                                ' SetCommState returns 0 on failure. The handle is released before
                                ' the "Open Error:" exception, which the filter below lets through
                                ' to the outer handler.
                                If lpError = 0 Then
                                    Call Close()
                                    Throw New ApplicationException("Open Error: " & _
                                          "Failed to set the communication parameters.")
                                End If

                                lpError = SetupComm(mhRS, miBufferSize, miBufferSize)

                                ' Applies the current miTimeout before any Read rewrites it.
                                pSetTimeout()

                                m_PortOpen = True
                                Return Communication.eOpenResult.Success
                            Else
                                Throw New ApplicationException("Open Error: " & _
                                      "Failed to Open COM port.")
                            End If
                        Catch x As Exception When Not (x.Message.StartsWith("Open Error:"))
                            Call Close()
                            Throw New ApplicationException(x.Message, x)
                        End Try

                    Else
                        Return Communication.eOpenResult.PortError


                    End If
                Else

                    Return Communication.eOpenResult.Busy
                End If
            Catch ex As ApplicationException
                Return Communication.eOpenResult.PortError
            End Try

        End SyncLock
    End Function
    ''' <summary>
    ''' With the interval and the multiplier both 0, ReadFile waits at most miTimeout ms in total
    ''' for the requested count, then returns whatever has arrived. A write may take 10 ms per byte
    ''' plus 100 ms, so 20 bytes are allowed 300 ms. Does nothing without a handle.
    ''' </summary>
    Private Sub pSetTimeout()
        Dim ct As COMMTIMEOUTS
        If mhRS = INVALID_HANDLE_VALUE Then
            Exit Sub
        End If

        ct.ReadIntervalTimeout = 0
        ct.ReadTotalTimeoutMultiplier = 0
        ct.ReadTotalTimeoutConstant = miTimeout
        ct.WriteTotalTimeoutMultiplier = 10
        ct.WriteTotalTimeoutConstant = 100

        SetCommTimeouts(mhRS, ct)
    End Sub
    Public Sub Close() Implements IPortDriver.Close


        SyncLock Me
            Try
                ' Also closes a handle left by a failed Open, where m_PortOpen is still False.
                ' Resetting mhRS makes a second Close do nothing.
                If m_PortOpen Or mhRS <> INVALID_HANDLE_VALUE Then
                    If mhRS <> INVALID_HANDLE_VALUE Then
                        CloseHandle(mhRS)
                        mhRS = INVALID_HANDLE_VALUE
                    End If
                    m_PortOpen = False
                End If
            Catch ex As System.InvalidOperationException
                m_PortOpen = False
            Finally

            End Try
        End SyncLock

    End Sub

    Public Sub Write(ByRef Data() As Byte) Implements IPortDriver.Write
        Dim BytesWritten As Integer
        Dim lResult As Integer
        Try
            If m_PortOpen Then
                If Data Is Nothing Then Exit Sub
                If mhRS = INVALID_HANDLE_VALUE Then Throw New ApplicationException("Write Error: No open com port.")

                Try
                    ' Empties both queues first, so the next Read sees only the reply to this
                    ' frame.
                    PurgeComm(mhRS, PURGE_RXCLEAR Or PURGE_TXCLEAR)

                    ' Blocks until the write completes or its timeout from pSetTimeout expires.
                    lResult = WriteFile(mhRS, Data, Data.Length, BytesWritten, New OVERLAPPED())

                    ' Failures become an ApplicationException, which the outer handler swallows,
                    ' so the caller sees no error.
                    If (lResult = 0) Then
                        Throw New ApplicationException("Write Error - Bytes Written " & BytesWritten.ToString() & " of " & Data.Length.ToString())
                    End If

                Catch x As Exception
                    Throw New ApplicationException("Write Error: " & x.Message, x)
                End Try


            End If


        Catch ex As System.InvalidOperationException
        Catch ex As ApplicationException
        End Try
    End Sub

    ''' <summary>
    ''' Updates only the stored settings that the next Open uses; an open port keeps its current
    ''' line settings. Parsing matches "9600,e,7,1": Val takes the leading 9600. The other fields
    ''' need exactly four parts, and a value that matches none of the cases leaves that setting
    ''' unchanged.
    ''' </summary>
    Public Sub SetConfig(ByVal ConfigString As String) Implements IPortDriver.SetConfig


        Dim s() As String
        s = ConfigString.Split(","c)

        miBaudRate = CInt(Val(ConfigString))
        If s.Length = 4 Then
            If s(1) = "n" Then
                meParity = DataParity.Parity_None


            End If
            If s(1) = "e" Then
                meParity = DataParity.Parity_Even


            End If
            If s(1) = "o" Then meParity = DataParity.Parity_Odd
            If s(2) = "7" Then
                miDataBit = 7
            End If
            If s(2) = "8" Then
                miDataBit = 8
            End If
            If s(3) = "1" Then
                meStopBit = DataStopBit.StopBit_1

            End If
            If s(3) = "2" Then meStopBit = DataStopBit.StopBit_2

        End If
    End Sub

    ''' <summary>
    ''' Blocks in ReadFile until Length bytes arrive or Timeout plus m_TimeoutOffset ms pass, then
    ''' returns the number read. Data is replaced by a new array of exactly Length bytes, so the
    ''' caller need not size it. Returns 0 on any failure, and also when the port is closed, because
    ''' nothing is assigned to the result.
    ''' </summary>
    Public Function Read(ByVal Length As Integer, ByRef Data() As Byte, ByVal Timeout As Integer) As Integer Implements IPortDriver.Read
        Dim BytesRead As Integer

        Dim lResult As Integer

        Try
            If m_PortOpen Then
                ' 0 means read up to the 512-byte buffer size. With a 300 ms limit, a 10-byte
                ' reply comes back as 10 once the timer runs out.
                If Length = 0 Then Length = miBufferSize
                If mhRS = INVALID_HANDLE_VALUE Then Throw New ApplicationException("Read Error: No open com port.")

                Try
                    ' The port timeout is rewritten on every call, so each Read can use its own
                    ' limit; for example, 200 plus an offset of 50 gives 250 ms.
                    miTimeout = Timeout + m_TimeoutOffset
                    pSetTimeout()
                    ReDim mabtRxBuf(Length - 1)
                    lResult = ReadFile(mhRS, mabtRxBuf, Length, BytesRead, New OVERLAPPED())

                    If (lResult = 0) Then Throw New ApplicationException("Read Error - Bytes Read " & BytesRead.ToString() & " of " & Length.ToString() & ".")

                    ' A timeout shows up as a short read: the count is returned, possibly 0. Data
                    ' is replaced by any bytes that did arrive and left untouched when none did.
                    If (BytesRead < Length) Then
                        If BytesRead > 0 Then Data = mabtRxBuf
                        Return BytesRead
                    Else
                        Read = BytesRead
                        Data = mabtRxBuf
                    End If

                Catch x As Exception
                    ' Every inner failure, including a failed ReadFile, becomes one exception,
                    ' which the outer Catch turns into a return value of 0.
                    Throw New ApplicationException()
                End Try


            End If


        Catch ex As System.ApplicationException
            Return 0
        End Try
    End Function

#Region "Dispose"
    ' Dispose management backing field.
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Close runs only when a handle is held, and mbDisposed and disposedValue make any later call
    ''' do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Shall we dispose of managed objects?
            If (disposing) Then
                ' Dispose managed objects here.
                If Not mbDisposed Then
                    If mhRS = INVALID_HANDLE_VALUE Then
                        ' do nothing
                    Else
                        Try
                            Call Close()
                        Finally
                            mbDisposed = True
                            GC.SuppressFinalize(Me)
                        End Try
                    End If

                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' Instantiated objects disposed by user.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
