' Holds one probe's 80-byte settings record and exposes its fields as typed properties over fixed
' offsets in that array. SetData copies 80 bytes in from a caller's buffer at a start index, and
' GetData copies them back out. Because of this, offsets with no property (SetupTime, SupplyMode,
' Reserve) pass through unchanged. Byte 3 is a bit field shared by the alarm, fixed-value and
' pressure flags, and each flag setter changes only its own bit. Singles and Shorts are converted
' with BitConverter, so their byte order is the host's.
Imports System.Text
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace HP23

<Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
Public Class ProbeSettings
    ''' <summary>
    ''' Sized to 80 bytes (indexes 0 to 79) by the constructor; every property reads and writes it
    ''' in place.
    ''' </summary>
    Protected Data() As Byte

    <CategoryAttribute("Device")> _
    Public Property [Type]() As eProbeType
        Get
            ' Any byte converts without a check, so a stored 5, which has no eProbeType member,
            ' comes back as the number 5.
            [Type] = CType(Data(eAdr.ProbeType), eProbeType)
        End Get
        Set(ByVal Value As eProbeType)
            Data(eAdr.ProbeType) = CByte(Value)
        End Set
    End Property

    <CategoryAttribute("Device")> _
    Public Property Calculation() As eCalculation
        Get
            ' A stored 0 reads as CALC_NONE; values above 10 come back as unnamed numbers.
            Calculation = CType(Data(eAdr.CalcSelect), eCalculation)
        End Get
        Set(ByVal Value As eCalculation)
            Data(eAdr.CalcSelect) = CByte(Value)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm1Enable() As Boolean
        Get
            Alarm1Enable = False
            ' Reads bit 0 of the AlarmEnable byte. The other flags use bits 1 to 6, and no
            ' property touches bit 7.
            If (Data(eAdr.AlarmEnable) And &H1) > 0 Then Alarm1Enable = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) Or &H1)
            Else
                ' And &HFE clears bit 0 only, so &H05 (alarms 1 and 3) becomes &H04.
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) And &HFE)
            End If
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm2Enable() As Boolean
        Get
            Alarm2Enable = False
            If (Data(eAdr.AlarmEnable) And &H2) > 0 Then Alarm2Enable = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) Or &H2)
            Else
                ' And &HFD clears bit 1 only and keeps the other six flags as they were.
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) And &HFD)
            End If
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm3Enable() As Boolean
        Get
            Alarm3Enable = False
            If (Data(eAdr.AlarmEnable) And &H4) > 0 Then Alarm3Enable = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) Or &H4)
            Else
                ' And &HFB clears bit 2 only, so &H05 becomes &H01.
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) And &HFB)
            End If
        End Set
    End Property


    <CategoryAttribute("Device")> _
    Public Property FixValue1Enable() As Boolean
        Get
            FixValue1Enable = False
            ' Bit 3 lives in the alarm byte even though the property sits in the Device category.
            If (Data(eAdr.AlarmEnable) And &H8) > 0 Then FixValue1Enable = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) Or &H8)
            Else
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) And &HF7)
            End If
        End Set
    End Property

    <CategoryAttribute("Device")> _
    Public Property FixValue2Enable() As Boolean
        Get
            FixValue2Enable = False
            If (Data(eAdr.AlarmEnable) And &H10) > 0 Then FixValue2Enable = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) Or &H10)
            Else
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) And &HEF)
            End If
        End Set
    End Property

    <CategoryAttribute("Device")> _
    Public Property FixValueIfNoProbe() As Boolean
        Get
            FixValueIfNoProbe = False
            ' Bit 5 of the same shared byte.
            If (Data(eAdr.AlarmEnable) And &H20) > 0 Then FixValueIfNoProbe = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) Or &H20)
            Else
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) And &HDF)
            End If
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm1Low() As Single
        Get
            ' Reads four bytes from offset 4. The low, high and hysteresis values of each alarm
            ' sit 4 bytes apart, and the pattern repeats for alarms 2 and 3 at 16 and 28.
            Alarm1Low = BitConverter.ToSingle(Data, eAdr.Alarm1Lo)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            ' Copies exactly four bytes, leaving the neighbouring fields untouched.
            Array.Copy(b, 0, Data, eAdr.Alarm1Lo, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm1Hi() As Single
        Get
            Alarm1Hi = BitConverter.ToSingle(Data, eAdr.Alarm1Hi)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm1Hi, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm1Hy() As Single
        Get
            Alarm1Hy = BitConverter.ToSingle(Data, eAdr.Alarm1Hy)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm1Hy, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm2Low() As Single
        Get
            Alarm2Low = BitConverter.ToSingle(Data, eAdr.Alarm2Lo)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm2Lo, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm2Hi() As Single
        Get
            Alarm2Hi = BitConverter.ToSingle(Data, eAdr.Alarm2Hi)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm2Hi, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm2Hy() As Single
        Get
            Alarm2Hy = BitConverter.ToSingle(Data, eAdr.Alarm2Hy)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm2Hy, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm3Low() As Single
        Get
            Alarm3Low = BitConverter.ToSingle(Data, eAdr.Alarm3Lo)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm3Lo, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm3Hi() As Single
        Get
            Alarm3Hi = BitConverter.ToSingle(Data, eAdr.Alarm3Hi)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm3Hi, 4)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property Alarm3Hy() As Single
        Get
            Alarm3Hy = BitConverter.ToSingle(Data, eAdr.Alarm3Hy)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.Alarm3Hy, 4)
        End Set
    End Property

    <CategoryAttribute("Analog")> _
    Public Property ULow() As Short
        Get
            ' Reads two bytes at offsets 40 and 41.
            ULow = BitConverter.ToInt16(Data, eAdr.ULow)
        End Get
        Set(ByVal Value As Short)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            ' Writes the two bytes GetBytes returns, low byte first on a little-endian host; for
            ' example, 1000 (&H03E8) puts &HE8 at 40 and &H03 at 41.
            Data(eAdr.ULow) = b(0)
            Data(eAdr.ULow + 1) = b(1)
        End Set
    End Property

    <CategoryAttribute("Analog")> _
    Public Property UHigh() As Short
        Get
            UHigh = BitConverter.ToInt16(Data, eAdr.UHi)
        End Get
        Set(ByVal Value As Short)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Data(eAdr.UHi) = b(0)
            Data(eAdr.UHi + 1) = b(1)
        End Set
    End Property

    <CategoryAttribute("Analog")> _
    Public Property RangeLow() As Single
        Get
            ' RangeLow and RangeHigh occupy bytes 44 to 51, ending where ADCUnit begins at 52.
            RangeLow = BitConverter.ToSingle(Data, eAdr.RangeLow)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.RangeLow, 4)
        End Set
    End Property

    <CategoryAttribute("Analog")> _
    Public Property RangeHigh() As Single
        Get
            RangeHigh = BitConverter.ToSingle(Data, eAdr.RangeHigh)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.RangeHigh, 4)
        End Set
    End Property

    <CategoryAttribute("Analog")> _
    Public Property AnalogUnit() As String
        Get
            Dim ascii As New ASCIIEncoding
            ' Reads 4 ASCII characters at offsets 52 to 55; Trim drops the space padding.
            AnalogUnit = ascii.GetString(Data, eAdr.ADCUnit, 4).Trim()
        End Get
        Set(ByVal Value As String)
            ' A shorter value is space-padded and a longer one is cut to 4 characters; Nothing
            ' throws in PadRight.
            Value = Value.PadRight(4)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 4, Data, eAdr.ADCUnit)
        End Set
    End Property

    '''<summary>
    ''' 2-letter prefix of the unit.
    ''' </summary>
    ''' <value>e.g. "k" or "m"</value>
    <CategoryAttribute("Analog")> _
    Public Property Prefix() As String
        Get
            Dim ascii As New ASCIIEncoding
            Prefix = ascii.GetString(Data, eAdr.Prefix, 2).Trim()
        End Get
        Set(ByVal Value As String)
            ' Uses 2 characters at offsets 56 and 57, directly before Description.
            Value = Value.PadRight(2)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 2, Data, eAdr.Prefix)
        End Set
    End Property

    <CategoryAttribute("Alarm")> _
    Public Property IsPressure() As Boolean
        Get
            IsPressure = False
            ' Bit 6 is the highest flag bit in use; the &HBF mask in the setter clears only that
            ' bit.
            If (Data(eAdr.AlarmEnable) And &H40) > 0 Then IsPressure = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) Or &H40)
            Else
                Data(eAdr.AlarmEnable) = CByte(Data(eAdr.AlarmEnable) And &HBF)
            End If
        End Set
    End Property

    <CategoryAttribute("Device")> _
    Public Property Description() As String
        Get
            Dim ascii As New ASCIIEncoding
            ' Reads 12 characters at offsets 58 to 69. Bytes 70 and 71 belong to SupplyMode and
            ' Reserve, which have no property here.
            Description = ascii.GetString(Data, eAdr.Description, 12).Trim()
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(12)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 12, Data, eAdr.Description)
        End Set
    End Property

    <CategoryAttribute("Device")> _
    Public Property FixValue1() As Single
        Get
            ' FixValue1 at 72 and FixValue2 at 76 fill the record up to its last byte, 79.
            FixValue1 = BitConverter.ToSingle(Data, eAdr.FixValue1)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.FixValue1, 4)
        End Set
    End Property

    <CategoryAttribute("Device")> _
    Public Property FixValue2() As Single
        Get
            FixValue2 = BitConverter.ToSingle(Data, eAdr.FixValue2)
        End Get
        Set(ByVal Value As Single)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Copy(b, 0, Data, eAdr.FixValue2, 4)
        End Set
    End Property

    Protected Friend Sub SetData(ByRef DeviceData() As Byte, ByVal StartIndex As Integer)
        For n As Integer = 0 To 79
            ' DeviceData needs at least StartIndex + 80 bytes; otherwise the loop throws partway
            ' through, after some bytes have already been copied.
            Data(n) = DeviceData(StartIndex + n)
        Next
    End Sub

    Protected Friend Sub GetData(ByRef DeviceData() As  Byte, ByVal StartIndex As Integer)
        For n As Integer = 0 To 79
            ' Mirrors SetData by writing all 80 bytes, including those no property covers, into
            ' the caller's buffer.
            DeviceData(StartIndex + n) =Data (n)
        Next
    End Sub

    Public Sub New()
        ' Creates 80 zero bytes, so a new instance reads PROBE_DIGITAL, CALC_NONE, every flag
        ' False and every number 0.
        ReDim Data(79)
    End Sub

    ''' <summary>
    ''' Byte offsets within the 80-byte record. Each field spans up to the next offset: 1 byte for
    ''' ProbeType, CalcSelect, SetupTime, AlarmEnable, SupplyMode and Reserve, 4 for each Single,
    ''' and 2 for each Short.
    ''' </summary>
    Private Enum eAdr
        ProbeType = 0
        CalcSelect = 1
        SetupTime = 2
        AlarmEnable = 3
        Alarm1Lo = 4
        Alarm1Hi = 8
        Alarm1Hy = 12
        Alarm2Lo = 16
        Alarm2Hi = 20
        Alarm2Hy = 24
        Alarm3Lo = 28
        Alarm3Hi = 32
        Alarm3Hy = 36
        ULow = 40
        UHi = 42
        RangeLow = 44
        RangeHigh = 48
        ADCUnit = 52
        Prefix = 56
        Description = 58
        SupplyMode = 70
        Reserve = 71
        FixValue1 = 72
        FixValue2 = 76
    End Enum

    ''' <summary>
    ''' For the probe ...
    ''' </summary>
    Public Enum eCalculation
        ''' <summary>
        ''' No computation; analog probe current
        ''' </summary>
        CALC_NONE   '<- keine Berechnung; Analogsonde Konzentration in Strom angezeigt
        ''' <summary>
        ''' [°C] dewpoint 
        ''' </summary>
        CALC_DEWPOINT_DP = 1
        ''' <summary>
        ''' [°C] frostpoint
        ''' </summary>
        CALC_FROSTPOINT_FP = 2
        ''' <summary>
        ''' Like the documented members, each value here is the single byte written at CalcSelect,
        ''' so all values must stay within 0 to 255.
        ''' </summary>
        CALC_WETBULB_Tw = 3
        ''' <summary>
        ''' [kJ/kg] enthalpy 
        ''' </summary>
        CALC_ENTHALPY_H = 4
        ''' <summary>
        ''' [g/m3] absolute humidity 
        ''' </summary>
        CALC_VAPOR_CONC_Dv = 5
        ''' <summary>
        ''' [g/kg] specific humidity 
        ''' </summary>
        CALC_SPEC_HUMI_Q = 6
        ''' <summary>
        ''' [g/kg] mixing ratio 
        ''' </summary>
        CALC_MIXING_RATIO_R = 7
        CALC_CONC_AT_SAT_Dvs = 8
        CALC_PARTIAL_PR_E = 9
        CALC_SATURATION_PR_Ew = 10
    End Enum

    Public Enum eProbePower
        PowerVDD = 0
        Power5V = 1
    End Enum

    Public Enum eProbeType
        ''' <summary>
        ''' These are the byte values that Type reads from and writes to offset 0.
        ''' </summary>
        PROBE_DIGITAL = 0
        PROBE_ANALOG = 1
    End Enum

End Class

End Namespace
