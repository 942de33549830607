' Keeps a shared registry of port drivers and hands out integer handles that other classes, such
' as BinaryProtocol, use for all port access. Open finds or creates the driver for a port type and
' address, opens it and stamps it with a new handle. Close, Config, Write and the read functions
' look the driver up by that handle and forward the call. The driver list, the handle counter and
' the timeout offsets are shared by all callers, and a driver is reused whenever the same port and
' address are opened again.
Imports System.Threading
Imports System.Threading.Thread
Friend Class Communication

  Enum ePortType
    COM
    USB
    TCP
    COM_API
  End Enum

  Enum eOpenResult
    Unknown
    Success
    Busy
    PortError
  End Enum

  ' instance communication driver
  Private Shared Driver As New List(Of IPortDriver)

  ' Handle for communication 
  Private Shared HandleCount As Integer = 0

  'time offsets 
  Private Shared m_EthernetTimeoutOffset As Integer = 500
  ''' <summary>
  ''' These offsets default to zero and, like the Ethernet offset, reach a driver only when it is
  ''' created, so changing them later affects only ports opened for the first time afterwards.
  ''' </summary>
  Private Shared m_USBTimeoutOffset As Integer
  Private Shared m_RS232TimeoutOffset As Integer
  Private Shared driverLock As New Object

  Public Shared Property EthernetTimeoutOffset As Integer
    Get
      Return m_EthernetTimeoutOffset
    End Get
    Set(value As Integer)
      m_EthernetTimeoutOffset = value
    End Set
  End Property

  Public Shared Property USBTimeoutOffset As Integer
    Get
      Return m_USBTimeoutOffset
    End Get
    Set(value As Integer)
      m_USBTimeoutOffset = value
    End Set
  End Property

  Public Shared Property RS232TimeoutOffset As Integer
    Get
      Return m_RS232TimeoutOffset
    End Get
    Set(value As Integer)
      m_RS232TimeoutOffset = value
    End Set
  End Property


  ''' <summary>
  ''' Returns a handle above zero on success, -1 when the driver reports an error or an exception is
  ''' thrown, and -2 when the wait loop never runs, as with a negative Wait. Each success gives the
  ''' driver a fresh handle, so any earlier handle for it stops matching.
  ''' </summary>
  Public Shared Function Open(Port As ePortType, Address As String, Wait As Integer) As Integer
    Static busy As Integer
    Dim d As Integer

    Try
      ' A static flag taken with Interlocked lets only one caller run Open at a time; the others
      ' poll every 10 ms.
      While Interlocked.CompareExchange(busy, 1, 0) = 1
        Sleep(10)
      End While

      Open = -2
      d = SearchDriver(Port, Address)

      If d = -1 Then
        SyncLock driverLock
        If Port = ePortType.COM Then Driver.Add(New RS232(CByte(Address), m_RS232TimeoutOffset))
        If Port = ePortType.COM_API Then Driver.Add(New RS232API(CByte(Address), m_RS232TimeoutOffset))
        If Port = ePortType.USB Then Driver.Add(New USB(CInt(Address), m_USBTimeoutOffset))
        If Port = ePortType.TCP Then Driver.Add(New TCP(Address, m_EthernetTimeoutOffset))
        d = Driver.Count - 1
        End SyncLock
      End If
      Dim res As eOpenResult
      Dim endTime = Environment.TickCount + Wait
      While Environment.TickCount <= endTime
        ' A busy port is retried every 10 ms until Wait milliseconds have passed since the loop
        ' began; each attempt is also passed the full Wait.
        res = Driver(d).Open(Wait)
        If res = eOpenResult.Success Then
          HandleCount += 1
          Driver(d).Handle = HandleCount
          Open = HandleCount
          Exit While
        ElseIf res = eOpenResult.Busy Then
          Sleep(10)
        Else
          Open = -1
          Exit While
        End If
      End While

      ' The flag is released on both the normal and the exception path, so later Open calls are
      ' not blocked.
      busy = 0 ' set free

    Catch ex As Exception
      Open = -1
      busy = 0
      Throw ' The exception is re-thrown
    End Try
  End Function

  ''' <summary>
  ''' The driver stays in the list after Close, so reopening the same port reuses it.
  ''' </summary>
  Public Shared Sub Close(Handle As Integer)
    Dim d = SearchDriver(Handle)
    If d >= 0 Then Driver(d).Close()
  End Sub

  Public Shared Sub Config(Handle As Integer, ConfigString As String)
    Dim d = SearchDriver(Handle)
    If d >= 0 Then Driver(d).SetConfig(ConfigString)
  End Sub

  Public Shared Sub Write(Handle As Integer, ByRef Data As Byte())
    Dim d = SearchDriver(Handle)
    If d >= 0 Then
      Driver(d).Write(Data)
    End If
  End Sub


  ''' <summary>
  ''' Asks the driver for exactly Data.Length bytes. Returns -1 for a missing buffer, -2 for an
  ''' unknown handle, and otherwise the driver's own result.
  ''' </summary>
  Public Shared Function Read(Handle As Integer, ByRef Data As Byte(), Timeout As Integer) As Integer
    If Data Is Nothing Then Return -1
    Dim d = SearchDriver(Handle)
    If d >= 0 Then
      Dim r = Driver(d).Read(Data.Length, Data, Timeout)
      Return r
    Else
      Return -2
    End If
  End Function

  ''' <summary>
  ''' Only TCP drivers support this; any other port type returns -2, the same as an unknown handle.
  ''' </summary>
  Public Shared Function ReadAll(Handle As Integer, ByRef Data As Byte(), Timeout As Integer) As Integer
    Dim d As Integer
    Dim r As Integer
    d = SearchDriver(Handle)
    If d >= 0 AndAlso TypeOf Driver(d) Is TCP Then
      Dim tcpDriver As TCP = Driver(d)
      r = tcpDriver.ReadAll(Data, Timeout)
      Return r
    Else
      Return -2
    End If

  End Function

  ''' <summary>
  ''' Collects bytes until EndChar arrives or a read returns zero or less, keeping the end character
  ''' in the result. After the first byte the timeout drops to 50, so a finished transmission ends
  ''' quickly. An unknown handle returns an empty string.
  ''' </summary>
  Public Shared Function ReadString(Handle As Integer, ByVal EndChar As Char, Timeout As Integer) As String
    Dim Buffer(0) As Byte
    Dim Data As String = ""
    Dim r As Integer
    Dim d As Integer = SearchDriver(Handle)
    If d >= 0 Then
      Do
        r = Driver(d).Read(1, Buffer, Timeout)
        If r = 1 Then
          Data &= Chr(Buffer(0))
          Timeout = 50
        End If
      Loop While (r > 0) And Buffer(0) <> Asc(EndChar)
      Return Data
    End If
    Return ""
  End Function

#Region "search driver instance"
  ''' <summary>
  ''' The last matching driver in the list wins. For USB, an address whose Val is 0 (which includes
  ''' non-numeric text) matches the last USB driver of any address, if at least one exists.
  ''' </summary>
  Private Shared Function SearchDriver(Port As ePortType, Address As String) As Integer
    Dim d As IPortDriver
    Dim i As Integer, c As Integer = 0
    SearchDriver = -1
    If Driver Is Nothing Then Return SearchDriver
    For Each d In Driver
      If d.Port = ePortType.USB Then c += 1
      If d.Port = Port And d.Address = Address Then SearchDriver = Driver.IndexOf(d)
    Next
    If Port = ePortType.USB Then
      If c >= 1 And Val(Address) = 0 Then
        For i = 0 To Driver.Count - 1
          If Driver(i).Port = ePortType.USB Then SearchDriver = i
        Next
      End If
    End If
  End Function


  ''' <summary>
  ''' A later entry with the same handle overrides an earlier one; -1 means no driver holds the
  ''' handle.
  ''' </summary>
  Private Shared Function SearchDriver(Handle As Integer) As Integer
    Dim d As IPortDriver
    SearchDriver = -1
    If Driver Is Nothing Then Return SearchDriver
    SyncLock driverLock
    For Each d In Driver
      If d.Handle = Handle Then SearchDriver = Driver.IndexOf(d)
    Next
    End SyncLock
  End Function
#End Region

End Class
