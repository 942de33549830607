''' <summary>
''' Builds and parses frames of "{", device ID, two-digit address, three-character command, optional
''' space plus data, a checksum character and CR, prefixed with "|" when the slave flag is set.
''' WriteMessage sends a frame from AssembleWriteString and returns SUCCESS unconditionally.
''' ReadMessage skips up to 251 bytes seeking "{", reads to CR and raises ReadByteProgress every 128
''' bytes; CheckReceivedString applies the same rules to an already received string. The checksum is
''' the sum of the preceding character codes mod 64 plus 32, so "{A01ABC" sums to 483 and gives "C".
''' A "}" in its place passes unchecked, and frames under nine characters are DATA_ERROR.
''' </summary>
Friend Class AsciiProtocol
    Structure Response
        Dim ID As Char
        Dim Address As Integer
        Dim Command As String
        Dim Data As String
        Dim Status As eCODE
    End Structure
    Public Delegate Sub ReadByteProgressEventHandler(ByVal ReadCount As Integer)
    Public Event ReadByteProgress As ReadByteProgressEventHandler

    Private m_DeviceID As Char
    Public Property DeviceID() As Char
        Get
            Return m_DeviceID
        End Get
        Set(ByVal value As Char)
            m_DeviceID = value
        End Set
    End Property

    Enum eCODE
        SUCCESS = 0
        UNDEFINED = 100
        TIMEOUT_ERROR = 101
        DATA_ERROR = 102
        CRC_ERROR = 103
        LENGTH_ERROR = 104
        COMMAND_ERROR = 105
        COMPORT_ERROR = 106
        COMSETTINGS_ERROR = 107
        UNKNOWN_ERROR = 108
        TCP_CONNECTION_BUSY = 109
        PORT_BUSY = 110
        IP_PING_ERROR = 111
        HANDLE_ERROR = 112
        EXCEPTION_ERROR = 113
    End Enum

    Private m_Address As Byte
    Private m_Slave As Boolean
    Private m_ReadLength As Integer

    ReadOnly Property ReadLength() As Integer
        Get
            Return m_ReadLength
        End Get
    End Property

    Property Address() As Byte
        Get
            Return m_Address
        End Get
        Set(ByVal value As Byte)
            m_Address = value
        End Set
    End Property

    Property IsSlave() As Boolean
        Get
            Return m_Slave
        End Get
        Set(ByVal value As Boolean)
            m_Slave = value
        End Set
    End Property

    Sub New(ByVal Id As Char, ByVal Address As Byte, ByVal Slave As Boolean)
        m_DeviceID = Id
        m_Address = Address
        m_Slave = Slave
    End Sub

    Function AssembleWriteString(ByVal Command As String, ByRef Data As String) as String
        Dim tmp As String = "{" & m_DeviceID & Format(m_Address, "00") & Command
        If Data > "" Then tmp = tmp & " " & Data
        tmp = tmp & Checksum(tmp) & vbCr
        If m_Slave Then tmp = "|" & tmp
        Return tmp
    End Function

    Function WriteMessage(ByVal Handle As Integer, ByVal Command As String, ByRef Data As String) As eCODE
        Dim tmp As String = AssembleWriteString(Command, Data)
        Dim ByteArray(tmp.Length - 1) As Byte
        Dim x As Integer
        For x = 0 To tmp.Length - 1
            ByteArray(x) = Asc(tmp.Chars(x))
        Next
        Communication.Write(Handle, ByteArray)
        Return eCODE.SUCCESS
    End Function

    Function CheckReceivedString(receivedString As String) As Response
        Dim result As AsciiProtocol.Response
        result.Status = eCODE.DATA_ERROR
        If receivedString Is Nothing Then Return result
        If receivedString.Length < 9 Then Return result
        If receivedString(0) = "{"c And receivedString(receivedString.Length - 1) = vbCr Then
            Dim checkSumByte As Char = receivedString.Chars(receivedString.Length - 2)
            If checkSumByte = "}" OrElse Checksum(receivedString.Substring(0, receivedString.Length - 2)) = checkSumByte Then
                result.ID = receivedString.Chars(1)
                result.Address = Val(receivedString.Substring(2, 2))
                result.Command = receivedString.Substring(4, 3)
                If receivedString.Length > 9 Then
                    result.Data = receivedString.Substring(7, receivedString.Length - 9).Trim
                Else
                    result.Data = ""
                End If

                result.Status = eCODE.SUCCESS
            Else
                result.Status = eCODE.CRC_ERROR
            End If
          
        End If
        Return result
    End Function



    Function ReadMessage(ByVal Handle As Integer, ByVal Timeout As Integer) As Response
        Dim Result As Integer
        Dim ReadByte(0) As Byte
        Dim ReadList As Generic.List(Of Byte)
        ReadList = New Generic.List(Of Byte)
        Dim s As String
        Dim checkSumChar As Char
        Dim i As Integer

        ReadMessage.Status = eCODE.UNDEFINED
        ReadMessage.Data = ""
        ReadMessage.Command = ""

        i = 0
        Do
            Result = Communication.Read(Handle, ReadByte, Timeout)
            i += 1
        Loop While i <= 250 AndAlso (Result = 1 And ReadByte(0) <> Asc("{"))
        If Result = 1 And ReadByte(0) = Asc("{") Then
            ReadList.Add(ReadByte(0))
            Do
                Result = Communication.Read(Handle, ReadByte, 500)
                If Result = 1 Then
                    ReadList.Add(ReadByte(0))
                End If
                m_ReadLength = ReadList.Count
                If m_ReadLength Mod 128 = 0 Then RaiseEvent ReadByteProgress(m_ReadLength)
            Loop While Result = 1 And ReadByte(0) <> 13
            If ReadList(0) = Asc("{") And ReadByte(0) = 13 Then
                checkSumChar = Chr(ReadList(ReadList.Count - 2))
                Dim ascii As Text.Encoding = System.Text.Encoding.Default
                s = ascii.GetString(ReadList.ToArray, 0, ReadList.Count - 2)
                ' Checksum(Byte()) sums all bytes but the last two, the same span the string
                ' version covers in CheckReceivedString. As there, a frame shorter than nine
                ' bytes is DATA_ERROR.
                If ReadList.Count < 9 Then
                    ReadMessage.Status = eCODE.DATA_ERROR
                ElseIf Checksum(ReadList.ToArray) = Asc(checkSumChar) Or checkSumChar = "}" Then
                    ReadMessage.ID = s(1)
                    ReadMessage.Address = Val(s.Substring(2, 2))
                    ReadMessage.Command = s.Substring(4, 3)
                    ReadMessage.Data = s.Substring(7).Trim
                    ReadMessage.Status = eCODE.SUCCESS
                Else
                    ReadMessage.Status = eCODE.CRC_ERROR
                End If
            Else
                ReadMessage.Status = eCODE.TIMEOUT_ERROR
            End If
        Else
            ReadMessage.Status = eCODE.TIMEOUT_ERROR
        End If
       
    End Function

    Function Checksum(ByVal Data As String) As Char

        Dim i, tmp As Integer
        If Data = "" Then
            Checksum = "}"
            Exit Function
        End If
        For i = 0 To Data.Length - 1
            tmp += Asc(Data.Chars(i))
        Next
        Return Chr(tmp Mod 64 + 32)
    End Function

    Private Function Checksum(ByVal Data() As Byte) As Byte
        Dim i, tmp As Integer
        If Data.Length < 3 Then
            Checksum = Asc("}")
            Exit Function
        End If
        For i = 0 To Data.Length - 3
            tmp += Data(i)
        Next
        Return CByte(tmp Mod 64 + 32)
    End Function

End Class
