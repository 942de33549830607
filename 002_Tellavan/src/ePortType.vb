
''' <summary>
''' Lists the port kinds a connection can use: COM, USB, TCP and COM_API.
''' </summary>
Public Enum ePortType
    COM
    USB
    TCP
    COM_API
End Enum
