' Frames, sends and receives messages of a binary device protocol over a handle supplied by
' Communication. Every message starts with an 8-byte header: the 0x1B start byte, the device ID
' character, the address with its top bit set for a slave, the command, a parameter or code byte,
' a little-endian 16-bit length, and a CRC8 over bytes 1 to 6. When the length is above zero, that
' many data bytes follow, then a little-endian CRC16 of the data. WriteMessage builds these frames
' and ReceiveHeader and ReadMessage parse them, with both sides using the same CRC functions, so
' any framing change must be made in both directions.
Imports System.IO.Ports
Friend Class BinaryProtocol
	Enum eInterface
		UART
		USB
		ETHERNET
		UART_API
	End Enum
	Enum Parity
		None
		Odd
		Even
	End Enum

#Region "declarations"
 ''' <summary>
 ''' Parsed form of a received message. Code holds header byte 4, the slot that carries Parameter
 ''' when sending. After ReadMessage, Data holds the payload followed by its two CRC bytes.
 ''' </summary>
 Structure tsProtocol
   Dim ID As Byte
   Dim Address As Byte
   Dim Command As Byte
   Dim Code As Byte
   Dim Length As Integer
   Dim Data() As Byte
 End Structure

 ''' <summary>
 ''' Status values returned by the read functions; the shown code produces only SUCCESS,
 ''' TIMEOUT_ERROR, CRC_ERROR and LENGTH_ERROR.
 ''' </summary>
 Enum eCODE
   SUCCESS = &H0
   UNDEFINED = &H64
   TIMEOUT_ERROR = &H65
   DATA_ERROR = &H66
   CRC_ERROR = &H67
   LENGTH_ERROR = &H68
   COMMAND_ERROR = &H69
   COMPORT_ERROR = &H6A
   COMSETTINGS_ERROR = &H6B
   UNKNOWN_ERROR = &H6C
   TCP_CONNECTION_BUSY = &H6D
   PORT_BUSY = &H6E
   IP_PING_ERROR = &H6F
   HANDLE_ERROR = &H70
   EXCEPTION_ERROR = &H71
 End Enum

 Public Event ReadByteProgress(ByVal ReadCount As Integer)
 Private m_DeviceID As Char
 Private m_Address As Byte
 Private m_Slave As Boolean
 Private m_ReadLength As Integer

#End Region

#Region "Propertys"
 Public Property DeviceID() As Char
   Get
     Return m_DeviceID
   End Get
   Set(ByVal Value As Char)
     m_DeviceID = Value
   End Set
 End Property
 Public ReadOnly Property ReadLength() As Integer
   Get
     Return m_ReadLength
   End Get
 End Property

 Public Property Address() As Byte
   Get
     Return m_Address
   End Get
   Set(ByVal Value As Byte)
     m_Address = Value
   End Set
 End Property
 Public Property IsSlave() As Boolean
   Get
     Return m_Slave
   End Get
   Set(ByVal Value As Boolean)
     m_Slave = Value
   End Set
 End Property

 Public Sub New(ByVal Id As Char, ByVal Address As Byte, ByVal Slave As Boolean)

   m_DeviceID = Id
   m_Address = Address
   m_Slave = Slave

 End Sub
 ''' <summary>
 ''' The default instance uses a space as device ID, address 0xFF, and master mode.
 ''' </summary>
 Public Sub New()
   m_DeviceID = " "c
   m_Address = &HFF
   m_Slave = False
 End Sub
#End Region

#Region "Read/Write Message"
 ''' <summary>
 ''' Send command with parameter
 ''' </summary>
 ''' <param name="Handle"></param>
 ''' <param name="Command"></param>
 ''' <param name="Parameter"></param>
 ''' <remarks></remarks>
 Public Sub WriteMessage(ByVal Handle As Integer, ByVal Command As Integer, ByVal Parameter As Integer)
   ' Fixed 8-byte header-only frame: both length bytes are zero, so no data block or CRC16
   ' follows.
   Dim Buffer(7) As Byte


   Buffer(0) = &H1B
   Buffer(1) = Asc(m_DeviceID)
   Buffer(2) = m_Address
   ' The slave flag travels in the top bit of the address byte, so an address that already has
   ' that bit set looks the same in master and slave mode.
   If m_Slave Then Buffer(2) = Buffer(2) Or &H80
   ' Command and Parameter are Integers narrowed into bytes here; values outside 0 to 255 raise an
   ' OverflowException.
   Buffer(3) = Command
   Buffer(4) = Parameter
   Buffer(5) = 0
   Buffer(6) = 0
   ' CRC8 reads only bytes 1 to 6, so it must run after those bytes are filled in; byte 7 itself
   ' is not part of the sum.
   Buffer(7) = CRC8(Buffer)

   ' Write does nothing when the handle matches no driver, so a stale handle is silently ignored.
   Communication.Write(Handle, Buffer)

 End Sub

 ''' <summary>
 ''' Send message with data
 ''' </summary>
 ''' <param name="Handle"></param>
 ''' <param name="Command"></param>
 ''' <param name="Parameter"></param>
 ''' <param name="Length"></param>
 ''' <param name="Data"></param>
 ''' <remarks></remarks>
 Public Sub WriteMessage(ByVal Handle As Integer, ByVal Command As Byte, ByVal Parameter As Byte, ByVal Length As Integer, ByVal Data() As Byte)
   Dim i As Integer
   Dim CRC As Integer
   ' The upper bound is Length + 9 for a data frame (8 header bytes, Length data bytes and 2 CRC
   ' bytes) and 7 for a bare header. For Length = 3 the indices run 0 to 12, with data at 8 to 10
   ' and the CRC at 11 and 12.
   Dim offset As Integer = 9
   If Length = 0 Then offset = 7
   Dim Buffer(Length + offset) As Byte   '- no data 
   'Copy header information into buffer
   Buffer(0) = &H1B
   Buffer(1) = Asc(m_DeviceID)
   Buffer(2) = m_Address
   If m_Slave Then Buffer(2) = Buffer(2) Or &H80 '- set MSB
   Buffer(3) = Command
   Buffer(4) = Parameter
   ' Length is sent low byte first, so 300 gives 0x2C then 0x01; lengths above 65535 make the high
   ' byte overflow.
   Buffer(5) = Length Mod 256
   Buffer(6) = Length \ 256
   ' The header CRC covers the length bytes, so it is computed only after they are set.
   Buffer(7) = CRC8(Buffer)
   ' Data must hold at least Length bytes; any extra bytes are ignored by both the copy and the
   ' CRC16.
   If Length > 0 Then
     ' Get check sum for package
     CRC = CRC16(Data, Length)
     'copy array data into package
     For i = 8 To Length + 7
       Buffer(i) = Data(i - 8)
     Next i
     'add crc
     Buffer(Length + 8) = CRC Mod 256
     ' CRC16 is sent low byte first, the same order ReadMessage uses to rebuild it on receive.
     Buffer(Length + 9) = CRC \ 256
   End If

   Communication.Write(Handle, Buffer)

 End Sub

 '****************************************************************
 '* Message Handling
 '****************************************************************
 Private Function ReceiveHeader(ByVal Handle As Integer, ByVal Timeout As Integer, ByRef Header As tsProtocol) As eCODE
   ' Hunts for the 0x1B start byte one byte at a time, dropping anything before it, then reads the
   ' other seven header bytes and checks the CRC8. Header is filled in only when the check passes.
   Dim RxByte(0) As Byte
   Dim Buffer(7) As Byte
   Dim ReadBytes As Integer, BufferIndex As Integer
   Dim Status As eCODE
   Dim RX(6) As Byte

   'only for UART
   BufferIndex = 0
   ' The hunt stops on a start byte, after 251 reads, or as soon as a read returns anything other
   ' than one byte.
   Do
     ReadBytes = Communication.Read(Handle, RxByte, Timeout)
     BufferIndex = BufferIndex + 1
   Loop Until RxByte(0) = &H1B Or BufferIndex > 250 Or ReadBytes <> 1
   ' Any exit without a start byte, including running out of tries, is reported as a timeout.
   If RxByte(0) <> &H1B Then Return eCODE.TIMEOUT_ERROR

   ReadBytes = Communication.Read(Handle, RX, Timeout)
   Status = eCODE.SUCCESS

   ' A short read of the seven bytes after the start byte is also reported as a timeout.
   If ReadBytes <> 7 Then Return eCODE.TIMEOUT_ERROR
   Buffer(0) = &H1B 'Header.ID
   ' Rebuilds the full 8-byte header with the start byte at index 0, so CRC8 sees the same layout
   ' as on sending.
   Array.Copy(RX, 0, Buffer, 1, 7)

   If Status = eCODE.SUCCESS Then
     If CRC8(Buffer) = Buffer(7) And Buffer(0) = &H1B Then  'header ok!!
       Header.ID = Buffer(1)
       Header.Address = Buffer(2)
       Header.Command = Buffer(3)
       Header.Code = Buffer(4)
       ' Length is little-endian: bytes 0x10 and 0x01 give 16 + 256 = 272.
       Header.Length = Buffer(5) + 256 * Buffer(6)
       Status = eCODE.SUCCESS ' Erfolgreicher Header 
     Else
       Status = eCODE.CRC_ERROR
     End If
   End If
   Return Status
 End Function

 ''' <summary>
 ''' Reads one reply. A header whose command is 0x7F or below is treated as a preceding message: its
 ''' data block is read and dropped, and the next header is read in its place. Response is assigned
 ''' only when a header is accepted.
 ''' </summary>
 Public Function ReadMessage(ByVal Handle As Integer, ByVal Timeout As Integer, ByRef Response As tsProtocol) As eCODE
   Dim CRC As Integer, ReadBytes As Integer, Status As eCODE

   Dim Buffer As tsProtocol

   'ReadHeader
   Status = ReceiveHeader(Handle, Timeout, Buffer)

   'command < 0x80
   If (Status = eCODE.SUCCESS) And (Buffer.Command <= &H7F) Then
     If Buffer.Length > 0 Then  'only at nessage length >0
       ReDim Buffer.Data(Buffer.Length - 1)
       Communication.Read(Handle, Buffer.Data, Timeout)
     End If
     ' The second header replaces the first in Buffer, so only the later message reaches Response.
     Status = ReceiveHeader(Handle, Timeout, Buffer)
   End If

   If Status = eCODE.SUCCESS Then
     Response = Buffer
     If Buffer.Length > 0 Then
       ' Sized to Length + 2 so the payload and its trailing CRC16 both stay in the returned
       ' array. For Length 4 the indices run 0 to 5, with the CRC at 4 and 5.
       ReDim Response.Data(Buffer.Length + 1)
       ReadBytes = Communication.Read(Handle, Response.Data, Timeout)
       If ReadBytes = Buffer.Length + 2 Then 'Check read correct bytes
         ' Only the first Length bytes are hashed; the received CRC is rebuilt low byte first, as
         ' WriteMessage sends it.
         CRC = CRC16(Response.Data, Buffer.Length)
         If (CRC = (Response.Data(Buffer.Length) + 256 * Response.Data(Buffer.Length + 1))) Then
           Status = eCODE.SUCCESS
         Else
           Status = eCODE.CRC_ERROR
         End If
       Else
         ' A short data read is reported as LENGTH_ERROR, and Response already holds the header
         ' and the partial Data.
         Status = eCODE.LENGTH_ERROR
       End If
     End If
   End If
   Return Status
 End Function

#End Region

#Region "CRC Calculation"

 ''' <summary>
 ''' CRC8 calculation
 ''' </summary>
 ''' <param name="Data"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Private Function CRC8(ByVal Data() As Byte) As Byte
   Dim CRC As Byte = 0
   Dim Index As Byte
   Dim i As Byte

   ''' preload CRC 8 table
   Static CRC8Table8 As Byte() _
   = {&H0, &H7, &HE, &H9, &H1C, &H1B, &H12, &H15, _
      &H38, &H3F, &H36, &H31, &H24, &H23, &H2A, &H2D, _
      &H70, &H77, &H7E, &H79, &H6C, &H6B, &H62, &H65, _
      &H48, &H4F, &H46, &H41, &H54, &H53, &H5A, &H5D, _
      &HE0, &HE7, &HEE, &HE9, &HFC, &HFB, &HF2, &HF5, _
      &HD8, &HDF, &HD6, &HD1, &HC4, &HC3, &HCA, &HCD, _
      &H90, &H97, &H9E, &H99, &H8C, &H8B, &H82, &H85, _
      &HA8, &HAF, &HA6, &HA1, &HB4, &HB3, &HBA, &HBD, _
      &HC7, &HC0, &HC9, &HCE, &HDB, &HDC, &HD5, &HD2, _
      &HFF, &HF8, &HF1, &HF6, &HE3, &HE4, &HED, &HEA, _
      &HB7, &HB0, &HB9, &HBE, &HAB, &HAC, &HA5, &HA2, _
      &H8F, &H88, &H81, &H86, &H93, &H94, &H9D, &H9A, _
      &H27, &H20, &H29, &H2E, &H3B, &H3C, &H35, &H32, _
      &H1F, &H18, &H11, &H16, &H3, &H4, &HD, &HA, _
      &H57, &H50, &H59, &H5E, &H4B, &H4C, &H45, &H42, _
      &H6F, &H68, &H61, &H66, &H73, &H74, &H7D, &H7A, _
      &H89, &H8E, &H87, &H80, &H95, &H92, &H9B, &H9C, _
      &HB1, &HB6, &HBF, &HB8, &HAD, &HAA, &HA3, &HA4, _
      &HF9, &HFE, &HF7, &HF0, &HE5, &HE2, &HEB, &HEC, _
      &HC1, &HC6, &HCF, &HC8, &HDD, &HDA, &HD3, &HD4, _
      &H69, &H6E, &H67, &H60, &H75, &H72, &H7B, &H7C, _
      &H51, &H56, &H5F, &H58, &H4D, &H4A, &H43, &H44, _
      &H19, &H1E, &H17, &H10, &H5, &H2, &HB, &HC, _
      &H21, &H26, &H2F, &H28, &H3D, &H3A, &H33, &H34, _
      &H4E, &H49, &H40, &H47, &H52, &H55, &H5C, &H5B, _
      &H76, &H71, &H78, &H7F, &H6A, &H6D, &H64, &H63, _
      &H3E, &H39, &H30, &H37, &H22, &H25, &H2C, &H2B, _
      &H6, &H1, &H8, &HF, &H1A, &H1D, &H14, &H13, _
      &HAE, &HA9, &HA0, &HA7, &HB2, &HB5, &HBC, &HBB, _
      &H96, &H91, &H98, &H9F, &H8A, &H8D, &H84, &H83, _
      &HDE, &HD9, &HD0, &HD7, &HC2, &HC5, &HCC, &HCB, _
      &HE6, &HE1, &HE8, &HEF, &HFA, &HFD, &HF4, &HF3}

   'CRC Berechnung 8bit
   For i = 1 To 6
     ' Each step XORs the next byte into the running value and replaces it with the table entry at
     ' that index; both operands are bytes, so the index stays within 0 to 255.
     Index = CRC Xor Data(i)
     CRC = CRC8Table8(Index)
   Next
   Return CRC
 End Function

 ''' <summary>
 ''' Calculatin of 16b CRC
 ''' </summary>
 ''' <param name="Data"></param>
 ''' <param name="Length"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Public Shared Function CRC16(ByVal Data() As Byte, ByVal Length As Integer) As Integer
   Dim i, TblIndex As Integer
   Dim CRC As Long

   'CRC table initialisation
   Static CRC16Table As Integer() = New Integer() _
      {&H0, &H1021, &H2042, &H3063, &H4084, &H50A5, &H60C6, &H70E7, _
        &H8108, &H9129, &HA14A, &HB16B, &HC18C, &HD1AD, &HE1CE, &HF1EF, _
        &H1231, &H210, &H3273, &H2252, &H52B5, &H4294, &H72F7, &H62D6, _
        &H9339, &H8318, &HB37B, &HA35A, &HD3BD, &HC39C, &HF3FF, &HE3DE, _
        &H2462, &H3443, &H420, &H1401, &H64E6, &H74C7, &H44A4, &H5485, _
        &HA56A, &HB54B, &H8528, &H9509, &HE5EE, &HF5CF, &HC5AC, &HD58D, _
        &H3653, &H2672, &H1611, &H630, &H76D7, &H66F6, &H5695, &H46B4, _
        &HB75B, &HA77A, &H9719, &H8738, &HF7DF, &HE7FE, &HD79D, &HC7BC, _
        &H48C4, &H58E5, &H6886, &H78A7, &H840, &H1861, &H2802, &H3823, _
        &HC9CC, &HD9ED, &HE98E, &HF9AF, &H8948, &H9969, &HA90A, &HB92B, _
        &H5AF5, &H4AD4, &H7AB7, &H6A96, &H1A71, &HA50, &H3A33, &H2A12, _
        &HDBFD, &HCBDC, &HFBBF, &HEB9E, &H9B79, &H8B58, &HBB3B, &HAB1A, _
        &H6CA6, &H7C87, &H4CE4, &H5CC5, &H2C22, &H3C03, &HC60, &H1C41, _
        &HEDAE, &HFD8F, &HCDEC, &HDDCD, &HAD2A, &HBD0B, &H8D68, &H9D49, _
        &H7E97, &H6EB6, &H5ED5, &H4EF4, &H3E13, &H2E32, &H1E51, &HE70, _
        &HFF9F, &HEFBE, &HDFDD, &HCFFC, &HBF1B, &HAF3A, &H9F59, &H8F78, _
        &H9188, &H81A9, &HB1CA, &HA1EB, &HD10C, &HC12D, &HF14E, &HE16F, _
        &H1080, &HA1, &H30C2, &H20E3, &H5004, &H4025, &H7046, &H6067, _
        &H83B9, &H9398, &HA3FB, &HB3DA, &HC33D, &HD31C, &HE37F, &HF35E, _
        &H2B1, &H1290, &H22F3, &H32D2, &H4235, &H5214, &H6277, &H7256, _
        &HB5EA, &HA5CB, &H95A8, &H8589, &HF56E, &HE54F, &HD52C, &HC50D, _
        &H34E2, &H24C3, &H14A0, &H481, &H7466, &H6447, &H5424, &H4405, _
        &HA7DB, &HB7FA, &H8799, &H97B8, &HE75F, &HF77E, &HC71D, &HD73C, _
        &H26D3, &H36F2, &H691, &H16B0, &H6657, &H7676, &H4615, &H5634, _
        &HD94C, &HC96D, &HF90E, &HE92F, &H99C8, &H89E9, &HB98A, &HA9AB, _
        &H5844, &H4865, &H7806, &H6827, &H18C0, &H8E1, &H3882, &H28A3, _
        &HCB7D, &HDB5C, &HEB3F, &HFB1E, &H8BF9, &H9BD8, &HABBB, &HBB9A, _
        &H4A75, &H5A54, &H6A37, &H7A16, &HAF1, &H1AD0, &H2AB3, &H3A92, _
        &HFD2E, &HED0F, &HDD6C, &HCD4D, &HBDAA, &HAD8B, &H9DE8, &H8DC9, _
        &H7C26, &H6C07, &H5C64, &H4C45, &H3CA2, &H2C83, &H1CE0, &HCC1, _
        &HEF1F, &HFF3E, &HCF5D, &HDF7C, &HAF9B, &HBFBA, &H8FD9, &H9FF8, _
        &H6E17, &H7E36, &H4E55, &H5E74, &H2E93, &H3EB2, &HED1, &H1EF0}

   CRC = &HFFFFL

   For i = 0 To Length - 1

     ' The high byte of the running value XORed with the next data byte selects the table entry.
     TblIndex = CInt((((CRC \ &H100) Xor Data(i)) And &HFF))

     ' The shift by 8 is done in a Long, and the mask on the next line keeps that Long bounded.
     ' Bits above 16 do no harm, because each index takes only 8 bits and the final result is cut
     ' to 16 bits.
     CRC = CRC16Table(TblIndex) Xor (CRC * &H100)

     CRC = CRC And &HFFFFFFFFL

   Next

   ' The result lies in 0 to 65535; with Length 0 it is 0xFFFF.
   CRC16 = CInt((CRC And &HFFFFL))
 End Function

#End Region


End Class
