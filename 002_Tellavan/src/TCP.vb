' Drives a TCP client socket as a port. Open parses an optional port suffix from the address,
' checks the address as dotted IPv4, pings the host and connects. Only after that does it set the
' open flag that Write, Read and ReadAll check before they touch the socket. Open and Close
' serialize on the instance lock; the data calls do not lock. Write clears unread bytes before
' sending, so a following Read or ReadAll sees only the reply, and every read timeout is the
' caller's value plus TimeoutOffset, in milliseconds measured with TickCount.
Imports System
Imports System.IO.Ports
Imports System.Threading

Imports System.Net.Sockets
Imports System.IO

Friend Class TCP
    Implements IPortDriver

    Private TCPserver As Socket
    Private m_PortOpen As Boolean
    Private m_IPAddress As String

    Private m_Handle As Integer
    Private m_TCPPort As Integer
    ''' <summary>
    ''' Milliseconds added to every Read and ReadAll timeout; the constructor replaces this default
    ''' with its Timeout argument.
    ''' </summary>
    Private m_TimeoutOffset As Integer = 500

    Public Property TimeoutOffset() As Integer
        Get
            Return m_TimeoutOffset
        End Get
        Set(ByVal value As Integer)
            m_TimeoutOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Stored for callers; no other member of this class reads it.
    ''' </summary>
    Public Property Handle() As Integer Implements IPortDriver.Handle
        Get
            Return m_Handle
        End Get
        Set(ByVal value As Integer)
            m_Handle = value
        End Set
    End Property
    Public Property TCPPort() As Integer
        Get
            Return m_TCPPort
        End Get
        Set(ByVal value As Integer)
            m_TCPPort = value
        End Set
    End Property
    Public ReadOnly Property Port() As Communication.ePortType Implements IPortDriver.Port
        Get
            Return Communication.ePortType.TCP
        End Get
    End Property
    Public ReadOnly Property Address() As String Implements IPortDriver.Address
        Get
            Return m_IPAddress
        End Get
    End Property

    Public ReadOnly Property IsOpen() As Boolean Implements IPortDriver.IsOpen
        Get
            Return m_PortOpen
        End Get
    End Property

    Public Sub New(ByVal Address As String, ByVal Timeout As Integer)
        m_IPAddress = Address  'Address contains default port number - split that if existing
        m_TimeoutOffset = Timeout

        m_TCPPort = 2101
    End Sub
    Private Function CheckIP(ByVal IPToCheck As String) As Boolean
        Dim ValidIP As New System.Text.RegularExpressions.Regex("^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$")
        CheckIP = ValidIP.IsMatch(IPToCheck)

        If IPToCheck = "0.0.0.0" Then CheckIP = False
        If IPToCheck = "255.255.255.255" Then CheckIP = False

    End Function
    ''' <summary>
    ''' Returns Busy if already open. It returns Unknown when the address fails CheckIP or the ping
    ''' gets no success reply, PortError when the new connection is at once readable or closed, and
    ''' Success after a connect.
    ''' </summary>
    Public Function Open(ByVal WaitTime As Integer) As Communication.eOpenResult Implements IPortDriver.Open
        SyncLock Me
            Try
                Open = Communication.eOpenResult.Unknown
                If m_PortOpen = False Then
                    ' The address field is overwritten with the bare IP, so later opens keep the
                    ' parsed port. The suffix is converted to an integer implicitly.
                    If m_IPAddress.Contains(":") Then
                        Dim T() As String = m_IPAddress.Split(":")
                        m_IPAddress = T(0) : m_TCPPort = T(1)
                    End If

                    If CheckIP(m_IPAddress) = True Then
                        TCPserver = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        Dim hostIPAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(m_IPAddress)
                        Dim hostIPEndPoint As New System.Net.IPEndPoint(hostIPAddress, m_TCPPort)
                        Dim clientPing As System.Net.NetworkInformation.Ping
                        Dim Result As System.Net.NetworkInformation.PingReply

                        clientPing = New System.Net.NetworkInformation.Ping
                        ' A 100 ms ping gates the connect. Without a success reply Open stays
                        ' Unknown and the new socket is closed below.
                        Result = clientPing.Send(hostIPAddress, 100)

                        If Result.Status = Net.NetworkInformation.IPStatus.Success Then
                            TCPserver.Connect(hostIPEndPoint)
                            If TCPserver.Connected = True Then
                                Open = Communication.eOpenResult.Success
                            End If
                            ' Poll with SelectRead is true when data is waiting or the peer has
                            ' closed, so a connection that does either within 10,000 microseconds
                            ' (10 ms) is closed and reported as PortError. Loopback skips this
                            ' check.
                            If Open = Communication.eOpenResult.Success And m_IPAddress <> "127.0.0.1" Then
                                Dim timeOutMicroSeconds As Integer = 1000 * 10
                                If TCPserver.Poll(timeOutMicroSeconds, SelectMode.SelectRead) Then
                                    TCPserver.Close() : Return Communication.eOpenResult.PortError
                                End If
                            End If

                        End If
                        If Open <> Communication.eOpenResult.Success Then TCPserver.Close()

                    End If
                    ' Any result other than Success leaves the open flag false.
                    If Open <> Communication.eOpenResult.Success Then Exit Try

                    m_PortOpen = True
                Else
                    Open = Communication.eOpenResult.Busy
                End If

            Catch ex As Net.Sockets.SocketException
                If TCPserver IsNot Nothing Then TCPserver.Close()
                Open = Communication.eOpenResult.PortError
                ' A socket error with code 10061 is reported as Busy instead of PortError.
                If ex.ErrorCode = 10061 Then Open = Communication.eOpenResult.Busy
                m_PortOpen = False
            Catch ex2 As Threading.AbandonedMutexException
                Open = Communication.eOpenResult.PortError
                m_PortOpen = False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Does nothing when not open. Otherwise it closes the socket and waits 10 ms before clearing
    ''' the flag, which lets Open connect again.
    ''' </summary>
    Public Sub Close() Implements IPortDriver.Close
        SyncLock Me
            If m_PortOpen = True Then
                TCPserver.Close()
                Thread.Sleep(10)
                m_PortOpen = False
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Does nothing when the port is closed or Data is Nothing, and socket errors are swallowed, so
    ''' the caller gets no signal of a failed send here.
    ''' </summary>
    Public Sub Write(ByRef Data() As Byte) Implements IPortDriver.Write
        Try
            If m_PortOpen = True Then

                If Data Is Nothing Then Exit Sub
                ' Pending bytes are received into a throwaway buffer, so stale input cannot be
                ' taken for the reply to this write.
                If TCPserver.Available > 0 Then
                    Dim garbage(TCPserver.Available) As Byte
                    TCPserver.Receive(garbage, garbage.Length, Nothing)  'trash handling if the reset string was malformed
                End If
                Dim Ret As Integer
                Ret = TCPserver.Send(Data, Data.Length, Nothing)

            End If
        Catch ex As Net.Sockets.SocketException
        End Try

    End Sub
    ''' <summary>
    ''' The configuration string has no effect on this driver.
    ''' </summary>
    Public Sub SetConfig(ByVal ConfigString As String) Implements IPortDriver.SetConfig
    End Sub


    ''' <summary>
    ''' Busy-waits until at least Length bytes are buffered, then receives exactly Length bytes into
    ''' Data, which must already hold that many. Returns -1 when the port is closed or disconnected,
    ''' or on a socket error.
    ''' </summary>
    Public Function Read(ByVal Length As Integer, ByRef Data() As Byte, ByVal Timeout As Integer) As Integer Implements IPortDriver.Read

        Dim TimeDiff As Integer
        Dim ReadLength As Integer
        Dim dw As Integer

        Try
            Read = -1
            If m_PortOpen = True Then
                If TCPserver.Connected = False Then Exit Try

                Dim InitialTime As Integer = System.Environment.TickCount
                ' Example: Timeout 200 with an offset of 500 gives a 700 ms deadline.
                Timeout = Timeout + m_TimeoutOffset
                Do
                    TimeDiff = System.Environment.TickCount - InitialTime
                    ' At the deadline whatever has arrived is returned instead. With 4 of 10 bytes
                    ' pending, Data is resized to 4 elements and 4 is returned; with nothing
                    ' pending, the result is -1.
                    If TimeDiff > Timeout Then
                        Read = -1
                        dw = TCPserver.Available

                        If dw > 0 Then
                            ReDim Data(dw - 1)
                            TCPserver.Receive(Data, dw, Nothing)
                            Read = dw
                        End If

                        Exit Do
                    End If

                    If TCPserver.Available >= Length Then

                        ReadLength = TCPserver.Receive(Data, Length, Nothing)

                        ' Receive can return fewer bytes than asked, so the rest is requested at
                        ' offset ReadLength until Length bytes are in Data.
                        Do While ReadLength < Length
                            ReadLength = ReadLength + TCPserver.Receive(Data, ReadLength, Length - ReadLength, Nothing)
                        Loop
                        Read = ReadLength
                        Exit Do
                    End If
                Loop

            End If
        Catch ex As Net.Sockets.SocketException
            Read = -1
        End Try
    End Function
    ''' <summary>
    ''' Reads a reply of unknown length. It waits in 10 ms steps for the first byte, then until the
    ''' buffered count stops growing, and takes all of it. Data is resized to the count returned;
    ''' the result is -1 on timeout, a closed port or a socket error.
    ''' </summary>
    Public Function ReadAll(ByRef Data() As Byte, ByVal Timeout As Integer) As Integer

        Dim TimeDiff As Integer
        Dim TempAvailable As Integer

        Try
            ReadAll = -1
            If m_PortOpen = True Then
                If TCPserver.Connected = False Then Exit Try
                Dim InitialTime As Integer = System.Environment.TickCount
                Timeout = Timeout + m_TimeoutOffset
                ' The deadline covers only this wait for the first byte; the settling loop below
                ' has no deadline.
                Do Until TCPserver.Available <> 0

                    Thread.Sleep(10)

                    TimeDiff = System.Environment.TickCount - InitialTime
                    If TimeDiff > Timeout Then
                        ReadAll = -1
                        Exit Try

                    End If

                Loop

                ' TempAvailable starts at 0, so the loop runs at least once and ends when a 10 ms
                ' pause brings no new bytes.
                Do While TCPserver.Available > TempAvailable
                    TempAvailable = TCPserver.Available
                    Thread.Sleep(10)
                Loop

                ' Sized to the count seen after the last pause, so one Receive fills the whole
                ' array.
                ReDim Data(TCPserver.Available - 1)
                TCPserver.Receive(Data)
                ReadAll = Data.Length

            End If
        Catch ex As Net.Sockets.SocketException
            ReadAll = -1
        End Try
    End Function


End Class
