''' <summary>
''' Drives a USB serial device through the FTD2XX.DLL functions declared here, opening it by
''' location id. The constructor's number is used as that id, except that 0 makes Open first look up
''' the location of list entry 0. Open claims the instance through an interlocked flag and Close
''' releases it, so a second Open before Close returns Busy. SetConfig, Write and Read act only
''' while the port is open, and Write purges received bytes before sending so that Read returns the
''' reply. Shared helpers count devices, list their location ids and reload the driver.
''' </summary>
Friend Class USB
    Implements IPortDriver


    ''' <summary>
    ''' Status codes from the D2XX calls; FT_OK is the only one this class compares against.
    ''' </summary>
    Private Const FT_OK = 0
    Private Const FT_INVALID_HANDLE = 1
    Private Const FT_DEVICE_NOT_FOUND = 2
    Private Const FT_DEVICE_NOT_OPENED = 3
    Private Const FT_IO_ERROR = 4
    Private Const FT_INSUFFICIENT_RESOURCES = 5
    Private Const FT_INVALID_PARAMETER = 6
    Private Const FT_INVALID_BAUD_RATE = 7
    Private Const FT_DEVICE_NOT_OPENED_FOR_ERASE = 8
    Private Const FT_DEVICE_NOT_OPENED_FOR_WRITE = 9
    Private Const FT_FAILED_TO_WRITE_DEVICE = 10
    Private Const FT_EEPROM_READ_FAILED = 11
    Private Const FT_EEPROM_WRITE_FAILED = 12
    Private Const FT_EEPROM_ERASE_FAILED = 13
    Private Const FT_EEPROM_NOT_PRESENT = 14
    Private Const FT_EEPROM_NOT_PROGRAMMED = 15
    Private Const FT_INVALID_ARGS = 16
    Private Const FT_OTHER_ERROR = 17

    ''' <summary>
    ''' Open flags. Only FT_OPEN_BY_LOCATION is used: to open a device, and together with
    ''' FT_LIST_ALL to make FT_ListDevices fill an array with location ids.
    ''' </summary>
    Private Const FT_OPEN_BY_SERIAL_NUMBER = 1
    Private Const FT_OPEN_BY_DESCRIPTION = 2
    Private Const FT_OPEN_BY_LOCATION = 4

    ''' <summary>
    ''' FT_LIST_NUMBER_ONLY makes the listing call report just the device count, which
    ''' FT_GetNumDevices depends on.
    ''' </summary>
    Private Const FT_LIST_NUMBER_ONLY As Long = &H80000000
    Private Const FT_LIST_BY_INDEX As Long = &H40000000
    Private Const FT_LIST_ALL As Long = &H20000000

    ''' <summary>
    ''' Purge mask values; Write clears only the receive buffer.
    ''' </summary>
    Private Const FT_PURGE_RX = 1
    Private Const FT_PURGE_TX = 2

    ''' <summary>
    ''' Same entry point as FT_ListDevices, declared with a ByRef count so that FT_LIST_NUMBER_ONLY
    ''' can write the number of devices.
    ''' </summary>
    Public Declare Function FT_GetNumDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef arg1 As Int32, ByVal arg2 As String, ByVal dwFlags As Int32) As Int32

    Public Declare Function FT_ListDevices Lib "FTD2XX.DLL" (ByVal arg1() As Int32, ByVal arg2 As String, ByVal dwFlags As Int32) As Int32

    Public Declare Function FT_Open Lib "FTD2XX.DLL" (ByVal intDeviceNumber As Int32, ByRef ftHandle As Int32) As Int32

    Public Declare Function FT_OpenEx Lib "FTD2XX.DLL" (ByVal arg1 As Int32, ByVal arg2 As Int32, ByRef ftHandle As Int32) As Int32

    Public Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal ftHandle As Int32) As Int32

    Public Declare Function FT_Read Lib "FTD2XX.DLL" (ByVal ftHandle As Int32, ByVal lpszBuffer() As Byte, ByVal dwBufferSize As Int32, ByRef lpdwBytesReturned As Int32) As Int32


    Public Declare Function FT_Write Lib "FTD2XX.DLL" (ByVal ftHandle As Int32, ByVal lpszBuffer() As Byte, ByVal dwBufferSize As Int32, ByRef lpdwBytesWritten As Int32) As Int32

    Public Declare Function FT_SetBaudRate Lib "FTD2XX.DLL" (ByVal ftHandle As Int32, ByVal dwBaudRate As Int32) As Int32

    Public Declare Function FT_SetDataCharacteristics Lib "FTD2XX.DLL" (ByVal ftHandle As Int32, ByVal dbWordLength As Byte, ByVal dbStopBits As Byte, ByVal dbParity As Byte) As Int32


    Public Declare Function FT_SetFlowControl Lib "FTD2XX.DLL" (ByVal ftHandle As Int32, ByVal dwFlowControl As Int32, ByVal dbXonChar As Byte, ByVal dbXoffChar As Byte) As Int32

    Public Declare Function FT_SetChars Lib "FTD2XX.DLL" (ByVal ftHandle As Int32, ByVal dbEventChar As Byte, ByVal dbEventCharEnabled As Byte, ByVal dbErrorChar As Byte, ByVal dbErrorCharEnabled As Byte) As Int32

    Public Declare Function FT_SetTimeouts Lib "FTD2XX.DLL" (ByVal ftHandle As Int32, ByVal dwReadTimeout As Int32, ByVal dwWriteTimeout As Int32) As Int32

    Public Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByVal lngMask As Int32) As Int32
    Public Declare Function FT_Rescan Lib "FTD2XX.DLL" () As Int32
    Public Declare Function FT_Reload Lib "FTD2XX.DLL" (ByVal VID As Int32, ByVal PID As Int32) As Int32

    Public Declare Function FT_CreateDeviceInfoList Lib "FTD2XX.DLL" (ByRef lpdwNumDevs As Int32) As Int32
    Public Declare Function FT_ResetPort Lib "FTD2XX.DLL" (ByVal lngHandle As Int32) As Int32
    Public Declare Function FT_CyclePort Lib "FTD2XX.DLL" (ByVal lngHandle As Int32) As Int32


    ''' <summary>
    ''' Handle set by FT_OpenEx and passed to every later call on the open device.
    ''' </summary>
    Private FT_Handle As Int32
    Private m_PortOpen As Boolean
    ''' <summary>
    ''' Both start as the constructor's number. SetDeviceLocation overwrites both with the looked-up
    ''' location id, so Address then shows that id rather than the list index.
    ''' </summary>
    Private USBIndex As Integer
    Private USBLocID As Integer
    ''' <summary>
    ''' Milliseconds added to each Read timeout.
    ''' </summary>
    Private m_TimeoutOffset As Integer

    Public Property TimeoutOffset() As Integer
        Get
            Return m_TimeoutOffset
        End Get
        Set(ByVal value As Integer)
            m_TimeoutOffset = value
        End Set
    End Property

    Private m_Handle As Integer
    ''' <summary>
    ''' Stored for callers; the device calls use FT_Handle instead.
    ''' </summary>
    Public Property Handle() As Integer Implements IPortDriver.Handle
        Get
            Return m_Handle
        End Get
        Set(ByVal value As Integer)
            m_Handle = value
        End Set
    End Property

    Public ReadOnly Property Port() As Communication.ePortType Implements IPortDriver.Port
        Get
            Return Communication.ePortType.USB
        End Get
    End Property
    Public ReadOnly Property Address() As String Implements IPortDriver.Address
        Get
            Return USBIndex.ToString
        End Get
    End Property

    Public ReadOnly Property IsOpen() As Boolean Implements IPortDriver.IsOpen
        Get
            Return m_PortOpen
        End Get
    End Property

    ''' <summary>
    ''' Returns the attached device count as written by the listing call; its status code is
    ''' ignored.
    ''' </summary>
    Public Shared Function ListDevices() As Long
        Dim lngNumDevs As Int32
        Dim strSerial As String = ""
        Dim ftRes As Int32

        ftRes = FT_GetNumDevices(lngNumDevs, strSerial, FT_LIST_NUMBER_ONLY)
        ListDevices = lngNumDevs

    End Function
    ''' <summary>
    ''' Returns the location ids of attached devices as strings, or Nothing when the count is 0.
    ''' Only the first 16 listed ids are copied; with more than 16 devices the extra entries stay
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetPortAdressses() As String()
        Dim PortAddress(15) As Integer
        Dim PortLocation(15) As String

        Dim lngNumDevs As Int32
        Dim ftRes As Int32

        ftRes = FT_ListDevices(PortAddress, lngNumDevs, FT_LIST_ALL Or FT_OPEN_BY_LOCATION)
        ' The count comes from a separate call and bounds how many slots are copied; for example,
        ' 2 devices give a two-element array of their ids.
        ftRes = FT_GetNumDevices(lngNumDevs, "", FT_LIST_NUMBER_ONLY)
        If lngNumDevs > 0 Then
            ReDim Preserve PortLocation(lngNumDevs - 1)
            For i As Integer = 0 To Math.Min(lngNumDevs - 1, PortAddress.Length - 1)
                PortLocation(i) = PortAddress(i)
            Next
            Return PortLocation
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Does nothing when no devices are counted. Otherwise, if any of the first 16 listed devices
    ''' has location id 0, it reloads the driver for the fixed vendor and product id, once.
    ''' </summary>
    Public Shared Sub CheckReloadDriver()
        Dim PortAddress(15) As Integer
        Dim i, lngNumDevs As Integer
        Dim buf(15) As Char
        Dim ftres As Integer
        ftres = FT_ListDevices(PortAddress, lngNumDevs, FT_LIST_ALL Or FT_OPEN_BY_LOCATION)
        ftres = FT_GetNumDevices(lngNumDevs, "", FT_LIST_NUMBER_ONLY)
        If lngNumDevs > 0 Then
            For i = 0 To Math.Min(lngNumDevs - 1, PortAddress.Length - 1)
                If PortAddress(i) = 0 Then
                    Call FT_Reload(&H403, &HECA2)
                    Exit For
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Unconditional form of the reload that CheckReloadDriver performs.
    ''' </summary>
    Public Shared Sub ReLoadDriver()
        FT_Reload(&H403, &HECA2)
    End Sub

    ''' <summary>
    ''' Success when this instance's location id is listed, otherwise Busy when any listed id is 0,
    ''' otherwise PortError. PortError is also the result when no devices are found.
    ''' </summary>
    Private Function IsPortAvailable() As Communication.eOpenResult
        Dim temp() As String
        Dim i As Integer
        Dim ret As Communication.eOpenResult = Communication.eOpenResult.PortError

        temp = GetPortAdressses()

        If temp Is Nothing Then Return Communication.eOpenResult.PortError

        For i = 0 To temp.Length - 1
            If CInt(temp(i)) = USBLocID Then Return Communication.eOpenResult.Success
        Next
        For i = 0 To temp.Length - 1
            If CInt(temp(i)) = 0 Then Return Communication.eOpenResult.Busy
        Next

        Return ret

    End Function

    ''' <summary>
    ''' Maps a list index to a location id. An index above 15 is left alone, which keeps
    ''' PortAddress(USBIndex) inside the 16-slot array.
    ''' </summary>
    Private Sub SetDeviceLocation()
        Dim PortAddress(15) As Integer
        If USBIndex > PortAddress.Length - 1 Then Exit Sub
        Dim lngNumDevs As Integer
        Dim ftRes As Integer
        ftRes = FT_ListDevices(PortAddress, lngNumDevs, FT_LIST_ALL Or FT_OPEN_BY_LOCATION)
        ' The listing's entry at USBIndex becomes the location id to open, and the same value is
        ' copied into USBIndex.
        USBLocID = PortAddress(USBIndex)
        USBIndex = USBLocID
    End Sub

    ''' <summary>
    ''' A nonzero DeviceNumber is taken directly as a location id, while 0 is resolved to a location
    ''' on the first Open. Timeout becomes the read timeout offset.
    ''' </summary>
    Public Sub New(ByVal DeviceNumber As Integer, ByVal Timeout As Integer)
        USBIndex = DeviceNumber
        USBLocID = DeviceNumber
        m_TimeoutOffset = Timeout
    End Sub

    ''' <summary>
    ''' 0 while this instance is free and 1 while an Open holds it. It is changed through
    ''' Interlocked, so the claim is taken in one step.
    ''' </summary>
    Private InterlockedValue As Integer

    ''' <summary>
    ''' Returns Success when FT_OpenEx by location succeeds, Busy when the instance is already
    ''' claimed, PortError when the open fails, and Unknown when the DLL lacks a called entry point.
    ''' </summary>
    Public Function Open(ByVal WaitTime As Integer) As Communication.eOpenResult Implements IPortDriver.Open
        SyncLock Me
            Try

                Dim ftRes As Integer

                ' The lookup repeats on each Open for as long as it yields 0.
                If USBLocID = 0 Then SetDeviceLocation()


                Open = Communication.eOpenResult.PortError

                ' Sets the flag to 1 only if it is 0, in one step; a flag already at 1 means Busy.
                If Threading.Interlocked.CompareExchange(InterlockedValue, 1, 0) = 0 Then

                    If m_PortOpen = False Then
                        ftRes = FT_OpenEx(USBLocID, FT_OPEN_BY_LOCATION, FT_Handle)
                        If ftRes = FT_OK Then

                            m_PortOpen = True

                        End If
                        If m_PortOpen = True Then Open = Communication.eOpenResult.Success
                    End If
                    ' A failed open gives the claim back, so a later Open can try again.
                    If m_PortOpen = False Then Threading.Interlocked.Decrement(InterlockedValue)

                Else
                    Open = Communication.eOpenResult.Busy

                End If
            Catch ex As System.EntryPointNotFoundException
                ' The port is reported closed with result Unknown.
                Open = Communication.eOpenResult.Unknown
                m_PortOpen = False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes the device only when open, then releases the Open claim. A flag that is not positive
    ''' is set back to 0 instead of decremented.
    ''' </summary>
    Public Sub Close() Implements IPortDriver.Close

        SyncLock Me
            If m_PortOpen = True Then
                FT_Close(FT_Handle)
                ' Pauses 10 ms, matching the TCP driver's Close.
                Threading.Thread.Sleep(10)

                m_PortOpen = False

                If InterlockedValue > 0 Then
                    Threading.Interlocked.Decrement(InterlockedValue)
                Else
                    InterlockedValue = 0
                End If

            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' Sends only when open and Data is not Nothing; the status codes of FT_Purge and FT_Write are
    ''' ignored.
    ''' </summary>
    Public Sub Write(ByRef Data() As Byte) Implements IPortDriver.Write
        Dim dw As Long
        If m_PortOpen = True Then

            If Data Is Nothing Then Exit Sub

            Dim Result As Integer

            ' Discards unread input first, so the next Read returns only the reply to this write.
            Result = FT_Purge(FT_Handle, FT_PURGE_RX)

            Result = FT_Write(FT_Handle, Data, Data.Length, dw)

        End If
    End Sub


    ''' <summary>
    ''' Takes a string such as baud,parity,databits,stopbits and applies it only while the port is
    ''' open, so it must be called after Open.
    ''' </summary>
    Public Sub SetConfig(ByVal ConfigString As String) Implements IPortDriver.SetConfig

        Dim ParityMode As Byte = 0
        Dim DataBits As Byte = 8
        Dim StopBits As Byte = 0

        If m_PortOpen = True Then

            Dim sp() As String
            sp = ConfigString.Split(",")
            Dim Result As Integer
            ' Val reads only the leading number, so "9600,e,7,2" sets 9600 baud, and the remaining
            ' fields are taken from sp.
            Result = FT_SetBaudRate(FT_Handle, Val(ConfigString))


            ' Only lowercase n/e/o, 7/8 and stop bits 1/2 are recognised. Anything else, or fewer
            ' than four fields, keeps 8 data bits, parity code 0 and stop-bit code 0.
            If sp.Length = 4 Then


                Select Case sp(1)
                    Case "n" : ParityMode = 0
                    Case "e" : ParityMode = 2
                    Case "o" : ParityMode = 1
                End Select

                Select Case sp(2)
                    Case "7" : DataBits = 7
                    Case "8" : DataBits = 8
                End Select

                Select Case sp(3)
                    Case "1" : StopBits = 0
                    Case "2" : StopBits = 2
                End Select

            End If


            ' Continuing the example, this passes 7 data bits, stop-bit code 2 and parity code 2
            ' for "e".
            FT_SetDataCharacteristics(FT_Handle, DataBits, StopBits, ParityMode)
        End If
    End Sub


    ''' <summary>
    ''' Reads up to Length bytes into Data, which is not resized here and must hold at least Length
    ''' elements. Returns the count read, which may be less than Length, or 0 when the port is
    ''' closed.
    ''' </summary>
    Public Function Read(ByVal Length As Integer, ByRef Data() As Byte, ByVal Timeout As Integer) As Integer Implements IPortDriver.Read

        Dim dw As Long
        If m_PortOpen = True Then

            ' The read timeout is Timeout plus the offset, for example 200 + 500 = 700 ms; the
            ' write timeout is fixed at 500 ms.
            Dim Result As Integer = FT_SetTimeouts(FT_Handle, Timeout + m_TimeoutOffset, 500)
            Result = FT_Read(FT_Handle, Data, Length, dw)
            Read = dw

        End If
    End Function

End Class
