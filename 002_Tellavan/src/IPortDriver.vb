''' <summary>
''' Common contract for port drivers: opening with a result code, byte reads with timeouts, writes,
''' close, a configuration string, and the handle, address and port type that identify a driver.
''' </summary>
Friend Interface IPortDriver
    Property Handle() As Integer
    ReadOnly Property Address() As String
    ReadOnly Property IsOpen() As Boolean
    ReadOnly Property Port() As Communication.ePortType

    Function Open(ByVal WaitTime As Integer) As Communication.eOpenResult

    Function Read(ByVal Length As Integer, ByRef Data() As Byte, ByVal Timeout As Integer) As Integer


    Sub Close()
    Sub Write(ByRef Data() As Byte)
    Sub SetConfig(ByVal ConfigString As String)
End Interface
