' Drives a serial port through the .NET SerialPort class behind the IPortDriver interface. The
' constructor fixes the port name from a device number and sets 57600 baud, 8 data bits, no parity
' and one stop bit, which SetConfig can change. Open and Close flip m_PortOpen under a lock, and
' Write and Read act only while that flag is set. A typical exchange is a Write, which first
' empties the input buffer, followed by a Read, which polls until the requested count has arrived
' or the timeout expires.
Imports System.IO.Ports

Friend Class RS232
    Implements IPortDriver

    Dim ComPort As SerialPort
    Dim m_PortOpen As Boolean

    Dim PortNumber As Integer
    Dim m_Handle As Integer
    ''' <summary>
    ''' Milliseconds added to the Timeout of every Read; set by the constructor and the
    ''' TimeoutOffset property.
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
    ''' DeviceNumber picks the port name, so 3 gives "COM3". Nothing is opened here.
    ''' </summary>
    Public Sub New(ByVal DeviceNumber As Byte, ByVal Timeout As Integer)
        PortNumber = DeviceNumber
        m_TimeoutOffset = Timeout

        ComPort = New SerialPort
        ComPort.BaudRate = 57600
        ComPort.DataBits = 8
        ComPort.Parity = Parity.None
        ComPort.StopBits = StopBits.One
        ComPort.PortName = "COM" & PortNumber.ToString()
    End Sub

    ReadOnly Property Port() As Communication.ePortType Implements IPortDriver.Port
        Get
            Return Communication.ePortType.COM
        End Get
    End Property
    ReadOnly Property Address() As String Implements IPortDriver.Address
        Get
            Return PortNumber.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Matches the exact name built from the number, so 4 is found only if GetPortNames lists
    ''' "COM4".
    ''' </summary>
    Public Shared Function PortExists(ByVal PortNumber As Integer) As Boolean
        Dim Ports() As String = SerialPort.GetPortNames()
        If Not Ports Is Nothing Then
            For i As Integer = 0 To Ports.Length - 1
                If Ports(i) = "COM" & PortNumber.ToString() Then Return True
            Next
        End If
        Return False
    End Function
    Public Shared Function GetPortAdressses() As String()
        Return SerialPort.GetPortNames()

    End Function


    ReadOnly Property IsOpen() As Boolean Implements IPortDriver.IsOpen
        Get
            Return m_PortOpen
        End Get
    End Property

    ''' <summary>
    ''' Returns Busy when this instance already holds the port. I/O and access-denied errors from
    ''' SerialPort.Open, such as a port held by another program, map to PortError.
    ''' </summary>
    Public Function Open(ByVal WaitTime As Integer) As Communication.eOpenResult Implements IPortDriver.Open
        SyncLock Me
            Try
                If Not m_PortOpen Then
                    ComPort.Open()


                    If ComPort.IsOpen Then
                        m_PortOpen = True
                        Return Communication.eOpenResult.Success
                    Else
                        Return Communication.eOpenResult.PortError
                    End If
                Else
                    Return Communication.eOpenResult.Busy

                End If
            Catch ex As System.IO.IOException
                Return Communication.eOpenResult.PortError
            Catch ex As System.UnauthorizedAccessException
                Return Communication.eOpenResult.PortError
            Finally

            End Try
        End SyncLock


    End Function

    ''' <summary>
    ''' m_PortOpen is cleared even when closing throws InvalidOperationException, so a later Open
    ''' can try again.
    ''' </summary>
    Public Sub Close() Implements IPortDriver.Close

        SyncLock Me
            Try
                If m_PortOpen Then
                    ComPort.Close()
                    m_PortOpen = False
                End If
            Catch ex As System.InvalidOperationException
                m_PortOpen = False
            Finally

            End Try
        End SyncLock
    End Sub

    Public Sub Write(ByRef Data() As Byte) Implements IPortDriver.Write
        Try
            If m_PortOpen Then
                If Data Is Nothing Then Exit Sub
                ' Dropping unread input before sending means the next Read sees only bytes that
                ' arrive after this write.
                ComPort.DiscardInBuffer()
                ComPort.Write(Data, 0, Data.Length)
                ' Fixed 50 ms pause after each send. InvalidOperationException and
                ' TimeoutException from the write are swallowed, so the caller gets no error.
                System.Threading.Thread.Sleep(50)
            End If


        Catch ex As System.InvalidOperationException
        Catch ex As System.TimeoutException
        End Try
    End Sub

    ''' <summary>
    ''' Expects "baud,parity,data,stop", e.g. "9600,e,7,1". Val reads only the leading digits,
    ''' giving 9600. The other fields apply only when there are exactly four parts, and an unknown
    ''' letter or digit leaves that setting as it was. Changes go straight to the SerialPort.
    ''' </summary>
    Public Sub SetConfig(ByVal ConfigString As String) Implements IPortDriver.SetConfig

        Dim s() As String

        s = ConfigString.Split(","c)
        ComPort.BaudRate = CInt(Val(ConfigString))
        If s.Length = 4 Then
            If s(1) = "n" Then
                ComPort.Parity = Parity.None
            End If
            If s(1) = "e" Then
                ComPort.Parity = Parity.Even
            End If
            If s(1) = "o" Then ComPort.Parity = Parity.Odd
            If s(2) = "7" Then
                ComPort.DataBits = 7
            End If
            If s(2) = "8" Then
                ComPort.DataBits = 8
            End If
            If s(3) = "1" Then
                ComPort.StopBits = StopBits.One
            End If
            If s(3) = "2" Then ComPort.StopBits = StopBits.Two


        End If

    End Sub

    ''' <summary>
    ''' Polls BytesToRead until Length bytes are buffered, then reads them into Data, which the
    ''' caller must size to at least Length. Returns Length, or -1 when the port is closed or the
    ''' wait runs out. For example, Timeout 200 with an offset of 50 gives up once more than 250 ms
    ''' have passed.
    ''' </summary>
    Public Function Read(ByVal Length As Integer, ByRef Data() As Byte, ByVal Timeout As Integer) As Integer Implements IPortDriver.Read
        Dim StartTick As Integer

        Dim tmp_length As Integer
        Read = -1

        If m_PortOpen Then
            StartTick = Environment.TickCount

            Do While True
                If Environment.TickCount - StartTick > (Timeout + m_TimeoutOffset) Then
                    Read = -1
                    Exit Do
                End If

                If ComPort.BytesToRead >= Length Then

                    tmp_length = ComPort.Read(Data, 0, Length)

                    ' SerialPort.Read may return fewer bytes than asked for, so the rest is read
                    ' at the advancing offset.
                    While tmp_length < Length
                        tmp_length += ComPort.Read(Data, tmp_length, Length - tmp_length)

                    End While

                    Read = tmp_length
                    Exit Do
                End If
            Loop

        End If
    End Function
End Class
