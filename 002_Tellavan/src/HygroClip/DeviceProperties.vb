' Mirrors two EEPROM blocks of the device as byte arrays and exposes their fields as typed
' properties that read and write straight into those arrays. A caller sends ReadCommand, passes
' the semicolon-separated reply to SetData to fill Data, edits values through the properties, then
' takes GetData to send the block back. GetData splits the block into chunks of up to 26 bytes,
' each with its own start address. The matching WriteCommand array has the same length, so the two
' arrays line up by index. No property talks to the device; each one only changes bytes in Data,
' so nothing reaches the device until GetData is sent.
Imports System.Text

Namespace HygroClip
''' <summary>
''' device EEprom property class.  Contains all parameter to setup the device.<br/>
''' Implements parameter as properties. Sets the parameter to EEprom Data, when the property is set.
''' </summary>
<Serializable()> _
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
<System.ComponentModel.Description("Properites")> _
Public Class DeviceProperties
    Implements IReadProperty, IWriteProperty


#Region "Types"

    ''' <summary>Address Offset</summary>
    Public Enum eAdr
        ''' <summary>
        ''' Members without explicit values count up from 0, so Bits1 is 0, Relais1 is 2, CalcSelect
        ''' is 10, UnitTemp is 11, LedTimeout is 16 and ByteReserve is 22. From Out1Low on, explicit
        ''' values give each multi-byte field its start offset: two-byte words from 24, four-byte
        ''' singles from 44 and 12-byte texts at 98 and 110. Reserve at 154 is the last byte of the
        ''' 155-byte block.
        ''' </summary>
        Bits1
        Bits2
        Relais1
        Relais1Alarm
        Relais2
        Relais2Alarm
        Out1Endstufe
        Out1Select
        Out2Endstufe
        Out2Select
        CalcSelect
        UnitTemp
        Reserve_UnitCalc
        Reserve_DateFormat
        Reserve_Intervall
        Reserve_Baudrate
        LedTimeout
        LcdMode
        LcdAccuracy
        Lcd_Timeout
        LcdKontrast
        LCDBacklight
        ByteReserve
        ''' <summary>
        ''' No member names offset 23. The run of two-byte words starts at 24 and steps by 2 up to
        ''' ADC2Hi at 38.
        ''' </summary>
        Out1Low = 24
        Out1Hi = 26
        Out2Low = 28
        Out2Hi = 30
        ADC1Low = 32
        ADC1Hi = 34
        ADC2Low = 36
        ADC2Hi = 38
        WordReserve = 40
        Fix1 = 44
        Fix2 = 48
        Alarm1Lo = 52
        Alarm1Hi = 56
        Alarm1Hy = 60
        Alarm2Lo = 64
        Alarm2Hi = 68
        Alarm2Hy = 72
        Alarm3Lo = 76
        Alarm3Hi = 80
        Alarm3Hy = 84
        Relais1Hy = 88
        Relais2Hy = 90
        Relais1Th = 92
        Relais2Th = 94
        UnitHumi = 96
        Descrition = 98
        Relais1Desc = 110
        Relais2Desc = 122
        ProtocollMode = 134
        StartChar = 135
        Stopchar = 136
        UserData1 = 137
        UserData2 = 138
        UserData3 = 139
        LockStatus = 140
        LockPassword = 141
        UserDataSeparator = 149
        QueryString = 150
        Reserve = 154
    End Enum

    Public Enum eRelaisAlarm As Integer
        Off
        LowAlarm
        HiAlarm
    End Enum

    Public Enum eRelais As Integer
        Unused
        Humi
        Temperature
        Calculation
    End Enum

    Public Enum eDataSelect As Integer
        Unused
        Humi
        Temp
        Calc
    End Enum

    ''' <summary>
    ''' Stored as one byte at Out1Endstufe by the Endstufe property, with values 0 to 6.
    ''' </summary>
    Public Enum eEndstufe As Integer
        Unused
        Endstufe0_1V
        Endstufe0_2V
        Endstufe0_5V
        Endstufe0_10V
        Endstufe0_20mA
        Endstufe4_20mA
    End Enum

    Public Enum eCalculation As Integer
        CALC_NONE
        CALC_DEWPOINT_DP
        CALC_FROSTPOINT_FP
    End Enum

    Public Enum eProtocollMode As Integer
        Normal
        User
        Modbus
        I2c
        ''' <summary>
        ''' 255 is the largest byte value, so it fits the one-byte ProtocollMode slot. A block read
        ''' with 255 there comes back as Unprogrammed.
        ''' </summary>
        Unprogrammed = 255
    End Enum

    Public Enum eTempUnit As Integer
        Celcius
        Farenheit
    End Enum

    Public Enum eDisplayMode As Integer
        HumiTemp
        HumiCalc
    End Enum

    ''' <summary>
    ''' Declared As Byte so BacklightMode can store a value in Data without CByte.
    ''' </summary>
    Public Enum eBacklight As Byte
        AllwaysOff
        AllwaysOn
        OnAfterKeyPress
    End Enum

#End Region

#Region "Offsets"

    ''' <summary>
    ''' ADDRESS is the device address of Data(0), and LENGTH is the number of bytes in the block.
    ''' Data(i) therefore maps to address 52 + i, so the block covers addresses 52 to 206. Both
    ''' constants feed ReadCommand, WriteCommand and GetData.
    ''' </summary>
    Protected Const ADDRESS As Integer = 52
    Protected Const LENGTH As Integer = 155

#End Region

#Region "Fields"
    ''' <summary>Daten Array</summary>
    Protected Data(LENGTH - 1) As Byte    ' Variable array for eeprom data, holds eeprom content

#End Region

    ''' <summary>
    ''' Data starts as 155 zero bytes, so the numeric and flag properties read 0 or False until
    ''' SetData fills the array.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Properties"

#Region "Bit 0"

    ''' <summary>
    ''' The flags in Data(0) all work the same way. The getter tests one mask bit. The setter ORs
    ''' the mask in to set it and ANDs with its complement to clear it, so the other bits in the
    ''' byte keep their values. The masks used are &amp;H2, &amp;H4, &amp;H10, &amp;H20, &amp;H40
    ''' and &amp;H80. No property here reads or writes bits &amp;H1 or &amp;H8.
    ''' </summary>
    <System.ComponentModel.Category("Display")> _
    Public Property MenuEnable() As Boolean
        Get
            If (Data(0) And &H2) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H2
            Else
                Data(0) = Data(0) And Not &H2
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Public Property TrendEnable() As Boolean
        Get
            If (Data(0) And &H4) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H4
            Else
                Data(0) = Data(0) And Not &H4
            End If
        End Set
    End Property

    <System.ComponentModel.Category("FixValue")> _
    Public Property FixValue1Enable() As Boolean
        Get
            If (Data(0) And &H10) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H10
            Else
                Data(0) = Data(0) And Not &H10
            End If
        End Set
    End Property

    <System.ComponentModel.Category("FixValue")> _
    Public Property FixValue2Enable() As Boolean
        Get
            If (Data(0) And &H20) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H20
            Else
                Data(0) = Data(0) And Not &H20
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Device")> _
    Public Property EnableHumiLimit() As Boolean
        Get
            If (Data(0) And &H40) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H40
            Else
                Data(0) = Data(0) And Not &H40
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Device")> _
    Public Property MonologEnable() As Boolean
        Get
            If (Data(0) And &H80) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H80
            Else
                Data(0) = Data(0) And Not &H80
            End If
        End Set
    End Property

#End Region

#Region "Bit 1"
    ''' <summary>
    ''' Data(1), the Bits2 slot, holds the three alarm enables at masks &amp;H1, &amp;H2 and
    ''' &amp;H4, using the same set and clear pattern as byte 0.
    ''' </summary>
    <System.ComponentModel.Category("Alarm")> _
       Public Property Alarm1Enable() As Boolean
        Get
            If (Data(1) And &H1) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H1
            Else
                Data(1) = Data(1) And Not &H1
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm2Enable() As Boolean
        Get
            If (Data(1) And &H2) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H2
            Else
                Data(1) = Data(1) And Not &H2
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm3Enable() As Boolean
        Get
            If (Data(1) And &H4) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H4
            Else
                Data(1) = Data(1) And Not &H4
            End If
        End Set
    End Property

#End Region

#Region "Realais 1 + 2"

    ''' <summary>
    ''' Enum properties convert the raw byte to the enum with no range check, so a stored 7 comes
    ''' back as an undefined eRelais value. The setter's CByte throws OverflowException for values
    ''' outside 0 to 255.
    ''' </summary>
    <System.ComponentModel.Category("Relais")> _
    Public Property Relais1() As eRelais
        Get
            Return Data(eAdr.Relais1)
        End Get
        Set(ByVal Value As eRelais)
            Data(eAdr.Relais1) = CByte(Value)
        End Set
    End Property

    <System.ComponentModel.Category("Relais")> _
    Public Property Relais2() As eRelais
        Get
            Return Data(eAdr.Relais2)
        End Get
        Set(ByVal Value As eRelais)
            Data(eAdr.Relais2) = CByte(Value)
        End Set
    End Property

#End Region

#Region "ADC 1 + 2"

    ''' <summary>
    ''' Reads and writes only the Out1Endstufe byte at offset 6. The Out2Endstufe slot at offset 8
    ''' has no property in this class.
    ''' </summary>
    <System.ComponentModel.Category("Output")> _
    Public Property Endstufe() As eEndstufe
        Get
            Return Data(eAdr.Out1Endstufe)
        End Get
        Set(ByVal Value As eEndstufe)
            Data(eAdr.Out1Endstufe) = CByte(Value)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Public Property Out1Select() As eDataSelect
        Get
            Return Data(eAdr.Out1Select)
        End Get
        Set(ByVal Value As eDataSelect)
            Data(eAdr.Out1Select) = CByte(Value)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Public Property Out2Select() As eDataSelect
        Get
            Return Data(eAdr.Out2Select)
        End Get
        Set(ByVal Value As eDataSelect)
            Data(eAdr.Out2Select) = CByte(Value)
        End Set
    End Property

#End Region

#Region "Calculation"

    <System.ComponentModel.Category("Device")> _
    Public Property Calculation() As eCalculation
        Get
            Return Data(eAdr.CalcSelect)
        End Get
        Set(ByVal Value As eCalculation)
            Data(eAdr.CalcSelect) = CByte(Value)
        End Set
    End Property

#End Region

#Region "Language"

    ''' <summary>
    ''' The literal 11 is the same offset as eAdr.UnitTemp.
    ''' </summary>
    <System.ComponentModel.Category("Language")> _
    Public Property UnitTemp() As eTempUnit
        Get
            Return Data(11)
        End Get
        Set(ByVal Value As eTempUnit)
            Data(11) = CByte(Value)
        End Set
    End Property

    <System.ComponentModel.Category("Language")> _
    Public ReadOnly Property TempUnitString() As String
        Get
            ' Any stored byte other than 0 or 1 gives "?".
            If UnitTemp = eTempUnit.Celcius Then
                Return "°C"
            ElseIf UnitTemp = eTempUnit.Farenheit Then
                Return "°F"
            Else
                Return "?"
            End If
        End Get
    End Property

    <System.ComponentModel.Category("Language")> _
    Public ReadOnly Property CalcUnitString() As String
        Get
            ' Only dewpoint and frostpoint produce a unit, the current temperature unit. CALC_NONE
            ' and any unknown value give an empty string.
            If Calculation = eCalculation.CALC_DEWPOINT_DP Or Calculation = eCalculation.CALC_FROSTPOINT_FP Then
                Return TempUnitString
            Else
                Return ""
            End If
        End Get
    End Property

    <System.ComponentModel.Category("Display")> _
    Public Property BacklightTimeout() As Byte
        Get
            Return Data(eAdr.LedTimeout)
        End Get
        Set(ByVal Value As Byte)
            Data(eAdr.LedTimeout) = Value
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Public Property DisplayMode() As eDisplayMode
        Get
            Return CType(Data(eAdr.LcdMode), eDisplayMode)
        End Get
        Set(ByVal Value As eDisplayMode)
            Data(eAdr.LcdMode) = CByte(Value)
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Public Property DisplayAccuracy() As Byte
        Get
            Return Data(eAdr.LcdAccuracy)
        End Get
        Set(ByVal Value As Byte)
            Data(eAdr.LcdAccuracy) = Value
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Public Property DisplayKontrast() As Byte
        Get
            Return Data(eAdr.LcdKontrast)
        End Get
        Set(ByVal Value As Byte)
            Data(eAdr.LcdKontrast) = Value
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Public Property BacklightMode() As eBacklight
        Get
            Return Data(eAdr.LCDBacklight)
        End Get
        Set(ByVal Value As eBacklight)
            Data(eAdr.LCDBacklight) = Value
        End Set
    End Property

#End Region

#Region "Out Lo + High"

    ''' <summary>
    ''' Each signed 16-bit word takes two bytes, converted by BitConverter in the platform's byte
    ''' order. On a little-endian machine, 1000 (&amp;H03E8) is stored as Data(24) = &amp;HE8 and
    ''' Data(25) = &amp;H03. The setter writes both bytes, so a value of any size replaces the whole
    ''' word.
    ''' </summary>
    <System.ComponentModel.Category("Output")> _
    Public Property Out1Low() As Short
        Get
            Return BitConverter.ToInt16(Data, eAdr.Out1Low)
        End Get
        Set(ByVal Value As Short)
            Dim buffer As Byte()
            buffer = BitConverter.GetBytes(Value)
            Data(eAdr.Out1Low) = buffer(0)
            Data(eAdr.Out1Low + 1) = buffer(1)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Public Property Out1Hi() As Short
        Get
            Return BitConverter.ToInt16(Data, eAdr.Out1Hi)
        End Get
        Set(ByVal Value As Short)
            Dim buffer As Byte()
            buffer = BitConverter.GetBytes(Value)
            Data(eAdr.Out1Hi) = buffer(0)
            Data(eAdr.Out1Hi + 1) = buffer(1)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Public Property Out2Low() As Short
        Get
            Return BitConverter.ToInt16(Data, eAdr.Out2Low)
        End Get
        Set(ByVal Value As Short)
            Dim buffer As Byte()
            buffer = BitConverter.GetBytes(Value)
            Data(eAdr.Out2Low) = buffer(0)
            Data(eAdr.Out2Low + 1) = buffer(1)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Public Property Out2Hi() As Short
        Get
            Return BitConverter.ToInt16(Data, eAdr.Out2Hi)
        End Get
        Set(ByVal Value As Short)
            Dim buffer As Byte()
            buffer = BitConverter.GetBytes(Value)
            Data(eAdr.Out2Hi) = buffer(0)
            Data(eAdr.Out2Hi + 1) = buffer(1)
        End Set
    End Property

#End Region

#Region "Fix 1 + 2"

    ''' <summary>
    ''' A Single is four bytes converted by BitConverter. Array.Copy writes all four at offset 44,
    ''' and FixValue2 does the same at 48.
    ''' </summary>
    <System.ComponentModel.Category("FixValue")> _
    Public Property FixValue1() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Fix1)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Fix1, 4)
        End Set
    End Property

    <System.ComponentModel.Category("FixValue")> _
    Public Property FixValue2() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Fix2)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Fix2, 4)
        End Set
    End Property

#End Region

#Region "Alarm 1"

    ''' <summary>
    ''' The alarm thresholds are Singles, each four bytes. They run from 52 to 84 in steps of 4, in
    ''' Lo, Hi, Hy order for each alarm.
    ''' </summary>
    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm1Low() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm1Lo)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm1Lo, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm1Hi() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm1Hi)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm1Hi, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm1Hy() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm1Hy)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm1Hy, 4)
        End Set
    End Property

#End Region

#Region "Alarm 2"

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm2Low() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm2Lo)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm2Lo, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm2Hi() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm2Hi)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm2Hi, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm2Hy() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm2Hy)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm2Hy, 4)
        End Set
    End Property

#End Region

#Region "Alarm 3"

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm3Low() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm3Lo)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm3Lo, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm3Hi() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm3Hi)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm3Hi, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Public Property Alarm3Hy() As Single
        Get
            Dim v As Single = BitConverter.ToSingle(Data, eAdr.Alarm3Hy)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, eAdr.Alarm3Hy, 4)
        End Set
    End Property

#End Region

#Region "Relais 1 + 2"

    ''' <summary>
    ''' Stored as a signed 16-bit count of tenths: raw 25 reads as 2.5, and raw -15 reads as -1.5.
    ''' </summary>
    <System.ComponentModel.Category("Relais")> _
    Public Property Relais1Hysterese() As Single
        Get
            Dim v As Single = CSng(BitConverter.ToInt16(Data, eAdr.Relais1Hy) / 10)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            ' CShort rounds to the nearest whole number with ties going to even, so 1.25 becomes
            ' 12.5 and is stored as 12, which reads back as 1.2. Values beyond about ±3276.7
            ' overflow Short and throw OverflowException.
            Dim i As Short = CShort(Value * 10)
            d = BitConverter.GetBytes(i)
            Data(eAdr.Relais1Hy) = d(0)
            Data(eAdr.Relais1Hy + 1) = d(1)
        End Set
    End Property

    <System.ComponentModel.Category("Relais")> _
    Public Property Relais2Hysterese() As Single
        Get
            Dim v As Single = CSng(BitConverter.ToInt16(Data, eAdr.Relais2Hy) / 10)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            Dim i As Short = CShort(Value * 10)
            d = BitConverter.GetBytes(i)
            Data(eAdr.Relais2Hy) = d(0)
            Data(eAdr.Relais2Hy + 1) = d(1)
        End Set
    End Property

    ''' <summary>
    ''' Setpoints use the same tenths encoding as the hysteresis words, at offsets 92 and 94.
    ''' </summary>
    <System.ComponentModel.Category("Relais")> _
    Public Property Relais1Setpoint() As Single
        Get
            Dim v As Single = CSng(BitConverter.ToInt16(Data, eAdr.Relais1Th) / 10)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            Dim i As Short = CShort(Value * 10)
            d = BitConverter.GetBytes(i)
            Data(eAdr.Relais1Th) = d(0)
            Data(eAdr.Relais1Th + 1) = d(1)
        End Set
    End Property

    <System.ComponentModel.Category("Relais")> _
    Public Property Relais2Setpoint() As Single
        Get
            Dim v As Single = CSng(BitConverter.ToInt16(Data, eAdr.Relais2Th) / 10)
            Return v
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            Dim i As Short = CShort(Value * 10)
            d = BitConverter.GetBytes(i)
            Data(eAdr.Relais2Th) = d(0)
            Data(eAdr.Relais2Th + 1) = d(1)
        End Set
    End Property

#End Region

#Region "Description"

    ''' <summary>
    ''' Two ASCII bytes at offsets 96 and 97. The getter drops surrounding spaces, so a
    ''' one-character unit stored with a space pad reads back without it.
    ''' </summary>
    <System.ComponentModel.Category("Language")> _
    Public Property HumiUnit() As String
        Get
            Dim encode As New System.Text.ASCIIEncoding()
            Return encode.GetString(Data, eAdr.UnitHumi, 2).Trim
        End Get
        Set(ByVal Value As String)
            ' Padding to at least two characters keeps GetBytes from reading past the end of a
            ' short string. Only the first two characters of a longer string are stored.
            ' ASCIIEncoding writes non-ASCII characters as "?".
            Value = Value.PadRight(2)
            Dim encode As New System.Text.ASCIIEncoding()
            encode.GetBytes(Value, 0, 2, Data, eAdr.UnitHumi)
        End Set
    End Property

    <System.ComponentModel.Category("Device")> _
    Public Property Description() As String
        Get
            Dim encode As New System.Text.ASCIIEncoding()
            Return encode.GetString(Data, eAdr.Descrition, 12).Trim
        End Get
        Set(ByVal Value As String)
            ' The same pattern as HumiUnit, over 12 bytes at offsets 98 to 109. Text longer than
            ' 12 characters is cut off.
            Value = Value.PadRight(12)
            Dim encode As New System.Text.ASCIIEncoding()
            encode.GetBytes(Value, 0, 12, Data, eAdr.Descrition)
        End Set
    End Property

#End Region

#Region "User Dataprotocoll"

    ''' <summary>
    ''' A raw byte turned into eProtocollMode. 0 to 3 are the named modes and 255 is Unprogrammed.
    ''' </summary>
    <System.ComponentModel.Category("UserProtocol")> _
    Public Property ProtocolMode() As eProtocollMode
        Get
            Return Data(eAdr.ProtocollMode)
        End Get
        Set(ByVal Value As eProtocollMode)
            Data(eAdr.ProtocollMode) = CByte(Value)
        End Set
    End Property

    ''' <summary>
    ''' Start, stop and separator characters are stored as raw byte codes, not as text.
    ''' </summary>
    <System.ComponentModel.Category("UserProtocol")> _
    Public Property StartChar() As Byte
        Get
            Return Data(eAdr.StartChar)
        End Get
        Set(ByVal Value As Byte)
            Data(eAdr.StartChar) = Value
        End Set
    End Property

    <System.ComponentModel.Category("UserProtocol")> _
    Public Property StopChar() As Byte
        Get
            Return Data(eAdr.Stopchar)
        End Get
        Set(ByVal Value As Byte)
            Data(eAdr.Stopchar) = Value
        End Set
    End Property

#Region "UserdataSelect 1 - 3"

    <System.ComponentModel.Category("UserProtocol")> _
    Public Property UserData1() As eDataSelect
        Get
            Return Data(eAdr.UserData1)
        End Get
        Set(ByVal Value As eDataSelect)
            Data(eAdr.UserData1) = CByte(Value)
        End Set
    End Property

    <System.ComponentModel.Category("UserProtocol")> _
    Public Property UserData2() As eDataSelect
        Get
            Return CType(Data(eAdr.UserData2), eDataSelect)
        End Get
        Set(ByVal Value As eDataSelect)
            Data(eAdr.UserData2) = CByte(Value)
        End Set
    End Property

    <System.ComponentModel.Category("UserProtocol")> _
    Public Property UserData3() As eDataSelect
        Get
            Return CType(Data(eAdr.UserData3), eDataSelect)
        End Get
        Set(ByVal Value As eDataSelect)
            Data(eAdr.UserData3) = CByte(Value)
        End Set
    End Property

#End Region

    <System.ComponentModel.Category("UserProtocol")> _
    Public Property UserDataSeparator() As Byte
        Get
            Return Data(eAdr.UserDataSeparator)
        End Get
        Set(ByVal Value As Byte)
            Data(eAdr.UserDataSeparator) = Value
        End Set
    End Property

    ''' <summary>
    ''' Four bytes at offsets 150 to 153. The setter pads with NUL rather than spaces.
    ''' </summary>
    <System.ComponentModel.Category("UserProtocol")> _
    Public Property QueryString() As String
        Get
            Dim encode As New System.Text.ASCIIEncoding()
            ' NULs are trimmed first and then whitespace, so stored bytes "AB" followed by two
            ' NULs read back as "AB".
            Return encode.GetString(Data, eAdr.QueryString, 4).TrimEnd(Chr(0)).Trim
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(4, Chr(0))
            Dim encode As New System.Text.ASCIIEncoding()
            encode.GetBytes(Value, 0, 4, Data, eAdr.QueryString)
        End Set
    End Property

#End Region

#End Region

#Region "DeviceAccess IReadWriteProperty"

    ''' <summary>
    ''' Gives "ERD 0;052;155;": the start address and the byte count, each formatted with at least
    ''' three digits.
    ''' </summary>
    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            Return "ERD 0;" & Format(ADDRESS, "000") & ";" & Format(LENGTH, "000") & ";"
        End Get
    End Property

    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            ' Floor(155/26) is 5, so the upper bound is 6 and the array has 7 entries. This is the
            ' same size as the array from GetData.
            Dim s(CInt(Math.Floor(LENGTH / 26) + 1)) As String
            Dim i As Integer
            ' Six "EWR" entries fill indices 0 to 5, one for each data chunk. After the loop, i is
            ' 6.
            For i = 0 To Math.Floor(CDbl(LENGTH / 26))
                s(i) = "EWR"
            Next
            ' The last entry, index 6, lines up with GetData's last entry "5;0;0;".
            s(i) = "TST"


            Return s
        End Get
    End Property

    ''' <summary>Konvertiert Antwortstring in <see cref="Data"/>b Array</summary>
    ''' <param name="DataString">Antwortstring vom Gerät</param>
    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim i As Integer
        Dim Values() As String = DataString.Split(";"c)

        ' A reply of 155 values, each followed by ";", splits into 156 pieces, the last one empty
        ' because of the trailing separator. The loop stops before that empty piece. Any other
        ' count leaves Data unchanged and reports nothing to the caller.
        If (Values.Length = (LENGTH + 1)) Then
            For i = 0 To Values.Length - 2
                ' Val reads the leading number of each piece and returns 0 for an empty one. CByte
                ' rounds the result and throws OverflowException for values outside 0 to 255.
                Data(i) = CByte(Val(Values(i)))
            Next
        End If
    End Sub

    ''' <summary>Erzeugt aus <see cref="Data"/> einen SendeString</summary>
    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim i, j As Integer
        ' Holds 7 entries: six data chunks (indices 0 to 5) and a closing entry at index 6.
        Dim s(CInt(Math.Floor(LENGTH / 26) + 1)) As String
        For i = 0 To Math.Floor(CDbl(LENGTH / 26))
            ' Each chunk starts with "0;" and its device address as four digits. Chunk 0 starts
            ' "0;0052;" and chunk 5 starts "0;0182;", because 52 + 5 × 26 = 182.
            s(i) = "0;" & Format(ADDRESS + i * 26, "0000") & ";"
            For j = 0 To 25
                ' Chunks 0 to 4 each hold 26 bytes. Chunk 5 covers bytes 130 to 154, which is 25
                ' values, and exits when the index reaches 155.
                If (26 * i + j) < LENGTH Then
                    ' Each byte becomes three digits and a separator, so 7 is written as "007;".
                    s(i) = s(i) & Format(Data(26 * i + j), "000") & ";"
                Else
                    Exit For
                End If
            Next
        Next
        ' After the loop i is 6, the last slot in s, which gets the closing entry that pairs with
        ' "TST".
        s(i) = "5;0;0;"

        Return s
    End Function

#End Region

End Class


''' <summary>
''' Holds a second EEPROM block of 31 bytes starting at device address 1856. It uses the same read,
''' parse and chunked-write scheme as DeviceProperties, but with literal offsets instead of an enum.
''' </summary>
<Serializable()> _
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
<System.ComponentModel.Description("SensorQuality")> _
Friend Class DeviceSensorQuality
    Implements IReadProperty, IWriteProperty

#Region "Offsets"

    ''' <summary>
    ''' Format with "000" only sets a minimum number of digits, so ReadCommand prints 1856 in full.
    ''' </summary>
    Protected Const ADDRESS As Integer = 1856
    Protected Const LENGTH As Integer = 31

#End Region

#Region "Fields"

    Protected Data(LENGTH - 1) As Byte    ' Variable array for eeprom data, holds eeprom content

#End Region

#Region "Properties"

    ''' <summary>
    ''' A signed 16-bit count of hundredths at bytes 0 and 1. The value 45.67 is stored as 4567.
    ''' CShort throws OverflowException beyond about ±327.67.
    ''' </summary>
    Public Property HumiSimulation() As Single
        Get
            Dim i As Short = BitConverter.ToInt16(Data, 0)
            Return CSng(i / 100)
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            Dim i As Short = CShort(Value * 100)
            d = BitConverter.GetBytes(i)
            Array.Copy(d, 0, Data, 0, 2)
        End Set
    End Property

    ''' <summary>
    ''' The same hundredths encoding, at bytes 2 and 3.
    ''' </summary>
    Public Property TempSimulation() As Single
        Get
            Dim i As Short = BitConverter.ToInt16(Data, 2)
            Return CSng(i / 100)
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            Dim i As Short = CShort(Value * 100)
            d = BitConverter.GetBytes(i)
            Array.Copy(d, 0, Data, 2, 2)
        End Set
    End Property

    ''' <summary>
    ''' The Singles occupy bytes 4, 8, 12, 16 and 20, four bytes each. Frequency, MinHumidity and
    ''' Interval follow as single bytes at 24, 25 and 26.
    ''' </summary>
    Public Property KompensationLimit() As Single
        Get
            Return BitConverter.ToSingle(Data, 4)
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            d = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, 4, 4)
        End Set
    End Property

    Public Property AlarmLimit() As Single
        Get
            Return BitConverter.ToSingle(Data, 8)
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            d = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, 8, 4)
        End Set
    End Property

    Public Property CoefficientA() As Single
        Get
            Return BitConverter.ToSingle(Data, 12)
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            d = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, 12, 4)
        End Set
    End Property

    Public Property CoefficientB() As Single
        Get
            Return BitConverter.ToSingle(Data, 16)
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            d = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, 16, 4)
        End Set
    End Property

    Public Property CoefficientC() As Single
        Get
            Return BitConverter.ToSingle(Data, 20)
        End Get
        Set(ByVal Value As Single)
            Dim d As Byte()
            d = BitConverter.GetBytes(Value)
            Array.Copy(d, 0, Data, 20, 4)
        End Set
    End Property

    Public Property Frequency() As Byte
        Get
            Return Data(24)
        End Get
        Set(ByVal Value As Byte)
            Data(24) = Value
        End Set
    End Property

    Public Property MinHumidity() As Byte
        Get
            Return Data(25)
        End Get
        Set(ByVal Value As Byte)
            Data(25) = Value
        End Set
    End Property

    Public Property Interval() As Byte
        Get
            Return Data(26)
        End Get
        Set(ByVal Value As Byte)
            Data(26) = Value
        End Set
    End Property

    ''' <summary>
    ''' Byte 27 holds two flags: &amp;H1 for Enable and &amp;H2 for EnableCompensation. Clearing a
    ''' flag converts the masked result back to Byte.
    ''' </summary>
    Public Property Enable() As Boolean
        Get
            If (Data(27) And &H1) = &H1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(27) = Data(27) Or &H1
            Else
                Data(27) = CType(Data(27) And Not &H1, Byte)
            End If
        End Set
    End Property

    Public Property EnableCompensation() As Boolean
        Get
            If (Data(27) And &H2) = &H2 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(27) = Data(27) Or &H2
            Else
                Data(27) = CType(Data(27) And Not &H2, Byte)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Byte 28 is treated as one whole value rather than as bits. Only exactly 1 reads as True, so
    ''' a stored 2 reads as False. The setter overwrites the whole byte with 1 or 0.
    ''' </summary>
    Public Property EnableSimulation() As Boolean
        Get
            If Data(28) = &H1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(28) = &H1
            Else
                Data(28) = &H0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as tenths in one unsigned byte, so the range is 0.0 to 25.5 and 1.5 is stored as 15.
    ''' CType to Byte rounds and throws OverflowException for negative values or values above 25.5.
    ''' </summary>
    Public Property DefaultQualityLow() As Single
        Get
            Return CSng(Data(29) / 10)
        End Get
        Set(ByVal Value As Single)
            Data(29) = CType(Value * 10, Byte)
        End Set
    End Property

    Public Property DefaultQualityHigh() As Single
        Get
            Return CSng(Data(30) / 10)
        End Get
        Set(ByVal Value As Single)
            Data(30) = CType(Value * 10, Byte)
        End Set
    End Property


#End Region

#Region "DeviceAccess IReadWriteProperty"

    ''' <summary>
    ''' Gives "ERD 0;1856;031;".
    ''' </summary>
    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            Return "ERD 0;" & Format(ADDRESS, "000") & ";" & Format(LENGTH, "000") & ";"
        End Get
    End Property


    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            ' Floor(31/26) is 1, so the array has two "EWR" entries and no closing "TST" entry.
            ' This matches the two chunks from GetData.
            Dim s(CInt(Math.Floor(LENGTH / 26))) As String
            Dim i As Integer
            For i = 0 To Math.Floor(CDbl(LENGTH / 26))
                s(i) = "EWR"
            Next


            Return s
        End Get
    End Property


    ''' <summary>Konvertiert Antwortstring in <see cref="Data"/>b Array</summary>
    ''' <param name="DataString">Antwortstring vom Gerät</param>
    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim i As Integer
        Dim Values() As String = DataString.Split(";"c)

        ' A complete reply of 31 values with trailing separators splits into 32 pieces.
        If (Values.Length = (LENGTH + 1)) Then
            For i = 0 To Values.Length - 2
                Data(i) = CByte(Val(Values(i)))
            Next
        End If
    End Sub

    ''' <summary>Erzeugt aus <see cref="Data"/> einen SendeString</summary>
    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim i, j As Integer
        ' There are two chunks: "0;1856;" followed by bytes 0 to 25, and "0;1882;" followed by the
        ' five values from bytes 26 to 30. No closing entry is added after them.
        Dim s(CInt(Math.Floor(LENGTH / 26))) As String
        For i = 0 To Math.Floor(CDbl(LENGTH / 26))
            s(i) = "0;" & Format(ADDRESS + i * 26, "0000") & ";"
            For j = 0 To 25
                If (26 * i + j) < LENGTH Then
                    s(i) = s(i) & Format(Data(26 * i + j), "000") & ";"
                Else
                    Exit For
                End If
            Next
        Next

        Return s
    End Function

#End Region

    ''' <summary>
    ''' Data starts as 31 zero bytes until SetData fills it from a device reply.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

End Class
End Namespace
