' Keeps a device settings image of LENGTH (0x180 = 384) bytes in Data and exposes its fields as
' typed properties that read and write bytes at fixed offsets, so for most settings the array is
' the only storage. Probe, analog-output and relay settings live in their own objects, which
' SetData loads from Data and GetData copies back into it. A read sends ReadCommand and passes the
' hex reply to SetData. For a write, WriteCommand and GetData return arrays of equal length whose
' entries line up, "HWR" with a data line and "TST" with the closing "18;", and SlaveMode chooses
' one whole-image line or 52-byte chunks.
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace HP23
<Serializable(), TypeConverter(GetType(ExpandableObjectConverter))> _
Public Class HP23Properties
    Implements IReadProperty, IWriteProperty

    ''' <summary>
    ''' Byte offsets of the fields inside Data. The accessors below use the same offsets as
    ''' literals, so moving a field means changing both. Probe blocks are 0x50 apart, outputs 6 and
    ''' relays 0x14.
    ''' </summary>
    Enum eAdr As Integer
        Bits1 = &H0
        Bits2 = &H1
        Reserve1 = &H2

        Probe1 = &H4
        Probe2 = &H54

        UnitHumiString = &HA4
        UnitHumi = &HA6 ' UNIT
        UnitTemp = &HA7 ' UNIT
        UnitPressure = &HA8 ' UNIT
        UnitEnthalpie = &HA9 'UNIT
        UnitConc1 = &HAA 'UNIT
        UnitConc2 = &HAB 'UNIT

        Language = &HAC

        DateFormat = &HAD
        DateSeparator = &HAE
        TimeFormat = &HAF

        Description = &HB0
        LargeFontView = &HBC
        LcdProbe = &HBD

        Intervall = &HBE
        BattTyp = &HBF
        BacklightMode = &HC0
        BacklightTimeout = &HC1
        LcdView = &HC2
        LcdAccuracy = &HC3
        Reserve2 = &HC4
        LcdKontrast = &HC5

        AwQuickMode = &HC6
        DwellTime = &HC7
        DeltaTQuick = &HC8

        DeltaTAWE = &HCC
        DeltaHAWE = &HD0
        DeltaTTrend = &HD4

        PressureConst = &HD8

        Out1 = &HDC
        Out2 = &HE2
        Out3 = &HE8
        Out4 = &HEE

        Endstufe = &HF4
        BeepMode = &HF5
        Reserve3 = &HF6

        Protection = &HF7
        Password = &HF8

        Relais1 = &H100
        Relais2 = &H114
        Relais3 = &H128
        Relais4 = &H13C
        Reserve4 = &H150
    End Enum

    ''' <summary>
    ''' Unit codes, each stored as one byte in Data. The unit-string properties and GetCalcString
    ''' turn them into labels and show "?" for codes they do not handle.
    ''' </summary>
    Enum eUnit As Integer
        UNIT_NONE = 0
        UNIT_HUMI = 1
        UNIT_HUMI_AW = 2
        UNIT_C = 3
        UNIT_F = 4
        UNIT_hPa = 5
        UNIT_InHG = 6
        UNIT_PSI = 7
        UNIT_kJkg = 8
        UNIT_BTUlb = 9
        UNIT_gm3 = 10
        UNIT_grft3 = 11
        UNIT_gkg = 12
        UNIT_grlb = 13
        UNIT_USER = 100
    End Enum

    Enum eDateFormat As Integer
        ddmmyyyy = 0
        mmddyyyy = 1
        yyyymmdd = 2
    End Enum

    Enum eTimeFormat As Integer
        H24 = 0
        H12 = 1
    End Enum

    Enum eIntervall As Integer
        Interval_1s = 0
        Interval_10s = 1
        Interval_1min = 2
        Interval_10min = 3
    End Enum

    Enum eBattType As Integer
        Battery = 0
        Accu = 1
    End Enum

    Enum eBacklightMode As Integer
        AllwaysOff = 0
        AllwaysOn = 1
        AtKeyPress = 2
    End Enum

    Enum eView As Integer
        View_Normal = 0
        View_Calc = 1
        View_Large = 2
    End Enum

    Enum eAWMode As Integer
        AWE = 0
        AWQ = 1
    End Enum

    Enum eEndstufe As Integer
        Endstufe0_1V = 0
        Endstufe0_5V = 1
        Endstufe0_10V = 2
        Endstufe0_20mA = 3
        Endstufe4_20mA = 4
    End Enum

    Enum eBeepMode As Integer
        Disabled = 0
        NoTimeout = 1
        Timeout10s = 2
        Timeout1min = 3
        Timeout10min = 4
    End Enum

    ''' <summary>
    ''' Start address and size of the image on the device. ReadCommand's "00400180" and GetData's
    ''' "0040" prefix spell the same values in hex as literals.
    ''' </summary>
    Protected Const ADDRESS As Integer = &H40
    Protected Const LENGTH As Integer = &H180

    ''' <summary>
    ''' Single store for every byte-level setting. XmlSerializer does not see this protected field,
    ''' so XML persistence goes through the public read-write properties.
    ''' </summary>
    Protected Data(LENGTH - 1) As Byte
    ''' <summary>
    ''' SetData, GetData and the calculation unit strings index two probes, four outputs and four
    ''' relays. Arrays assigned through Probes, DAC or Relais therefore need at least that many
    ''' non-Nothing elements.
    ''' </summary>
    Private ProbeData(1) As ProbeSettings
    Private AnalogOut(3) As OutSettings
    Private m_Relais(3) As RelaisSettings
    ''' <summary>
    ''' Chooses the chunked write form in WriteCommand and GetData.
    ''' </summary>
    Private m_SlaveMode As Boolean
    Private m_FormulaInterpreter As HP23FormulaInterpreter
    Private m_FileVersion As String

#Region "Properties"

    <Xml.Serialization.XmlIgnore(), Category("Write-Settings")> _
    Friend Property SlaveMode() As Boolean
        Get
            Return m_SlaveMode
        End Get
        Set(ByVal Value As Boolean)
            m_SlaveMode = Value
        End Set
    End Property

    ''' <summary>
    ''' The flags in bytes 0 and 1 share their byte with other flags. A setter ORs in or ANDs out
    ''' one bit and leaves the rest. With the bit clear, a getter falls through and returns False,
    ''' the default.
    ''' </summary>
    <Category("Device")> _
    Public Property KeyEnable() As Boolean
        Get
            If (Data(0) And &H1) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H1
            Else : Data(0) = Data(0) And &HFE
            End If
        End Set
    End Property

    <Category("Device")> _
    Public Property MenuEnable() As Boolean
        Get
            If (Data(0) And &H2) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H2
            Else : Data(0) = Data(0) And &HFD
            End If
        End Set
    End Property

    <Category("Display")> _
    Public Property TrendEnable() As Boolean
        Get
            If (Data(0) And &H4) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H4
            Else : Data(0) = Data(0) And &HFB
            End If
        End Set
    End Property


    <Category("Display")> _
    Public Property ShowDiffProbe() As Boolean
        Get
            If (Data(0) And &H8) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H8
            Else : Data(0) = Data(0) And &HF7
            End If
        End Set
    End Property

    <Category("AW-Quick")> _
    Public Property AWQEnable() As Boolean
        Get
            If (Data(0) And &H20) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H20
            Else
                Data(0) = Data(0) And &HDF
            End If
        End Set
    End Property


    <Category("Output")> _
    Public Property LoadCompensation() As Boolean
        Get
            If (Data(0) And &H40) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(0) = Data(0) Or &H40
            Else : Data(0) = Data(0) And &HBF
            End If
        End Set
    End Property

    <Category("AW-Quick")> _
    Public Property AwSaveResult() As Boolean
        Get
            If (Data(1) And &H10) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H10
            Else : Data(1) = Data(1) And &HEF
            End If
        End Set
    End Property


    <Category("AW-Quick")> _
    Public Property AwBeepEnable() As Boolean
        Get
            If (Data(1) And &H20) > 0 Then Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Data(1) = Data(1) Or &H20
            Else : Data(1) = Data(1) And &HDF
            End If
        End Set
    End Property


    <Category("Device")> _
    Public Property Probes() As ProbeSettings()
        Get
            Return ProbeData
        End Get
        Set(ByVal Value As ProbeSettings())
            ProbeData = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed-width ASCII text. The setter pads with spaces and writes exactly 2 bytes, dropping
    ''' extra characters, and the getter trims the padding. Value must not be Nothing.
    ''' </summary>
    <Category("Language")> _
    Public Property UnitHumiString() As String
        Get
            Dim ascii As New System.Text.ASCIIEncoding()
            Return ascii.GetString(Data, &HA4, 2).Trim
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(2)
            Dim ascii As New System.Text.ASCIIEncoding()
            ascii.GetBytes(Value, 0, 2, Data, &HA4)
        End Set
    End Property

    <Category("Language")> _
    Public Property UnitHumi() As eUnit
        Get
            ' The getter casts whatever byte is stored, so an unknown code comes back as an
            ' unnamed eUnit value.
            Return CType(Data(&HA6), eUnit)
        End Get
        Set(ByVal Value As eUnit)
            Data(&HA6) = Value
        End Set
    End Property

    <Category("Language")> _
    Public Property UnitTemp() As eUnit
        Get
            Return CType(Data(&HA7), eUnit)
        End Get
        Set(ByVal Value As eUnit)
            Data(&HA7) = Value
        End Set
    End Property

    ''' <summary>
    ''' Only UNIT_C and UNIT_F have labels; every other temperature code shows "?".
    ''' </summary>
    <Category("Language")> _
    Public ReadOnly Property TempUnitString() As String
        Get
            If UnitTemp = eUnit.UNIT_C Then
                Return "°C"
            ElseIf UnitTemp = eUnit.UNIT_F Then
                Return "°F"
            Else
                Return "?"
            End If
        End Get
    End Property

    <Category("Language")> _
    Public Property UnitPressure() As eUnit
        Get
            Return CType(Data(&HA8), eUnit)
        End Get
        Set(ByVal Value As eUnit)
            Data(&HA8) = Value
        End Set
    End Property

    <Category("Language")> _
    Public ReadOnly Property PressureUnitString() As String
        Get
            If UnitPressure = eUnit.UNIT_hPa Then
                Return "hPa"
            ElseIf UnitPressure = eUnit.UNIT_InHG Then
                Return "Inch HG"
            ElseIf UnitPressure = eUnit.UNIT_PSI Then
                Return "PSI"
            Else
                Return "?"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Picks the unit label for a probe's calculation from the unit bytes in Data. Dew point, frost
    ''' point and wet bulb use the temperature unit. Enthalpy, pressure, volume concentration and
    ''' weight concentration each use their own unit byte. Unknown unit codes give "?", and
    ''' calculations outside these groups give a single space.
    ''' </summary>
    Private Function GetCalcString(ByVal Calculation As ProbeSettings.eCalculation) As String
        If Calculation = ProbeSettings.eCalculation.CALC_DEWPOINT_DP Or _
            Calculation = ProbeSettings.eCalculation.CALC_FROSTPOINT_FP Or _
            Calculation = ProbeSettings.eCalculation.CALC_WETBULB_Tw Then

            GetCalcString = TempUnitString
        ElseIf Calculation = ProbeSettings.eCalculation.CALC_ENTHALPY_H Then

            If UnitEnthalpie = eUnit.UNIT_kJkg Then
                GetCalcString = "kJ/kg"
            ElseIf UnitEnthalpie = eUnit.UNIT_BTUlb Then
                GetCalcString = "BTU/lb"
            Else
                GetCalcString = "?"
            End If

        ElseIf Calculation = ProbeSettings.eCalculation.CALC_PARTIAL_PR_E Or _
            Calculation = ProbeSettings.eCalculation.CALC_SATURATION_PR_Ew Then

            GetCalcString = PressureUnitString
        ElseIf Calculation = ProbeSettings.eCalculation.CALC_VAPOR_CONC_Dv Or _
            Calculation = ProbeSettings.eCalculation.CALC_CONC_AT_SAT_Dvs Then

            If UnitConcVolume = eUnit.UNIT_gm3 Then
                GetCalcString = "g/m3"
            ElseIf UnitConcVolume = eUnit.UNIT_grft3 Then
                GetCalcString = "gr/ft3"
            Else
                GetCalcString = "?"
            End If

        ElseIf Calculation = ProbeSettings.eCalculation.CALC_SPEC_HUMI_Q Or _
            Calculation = ProbeSettings.eCalculation.CALC_MIXING_RATIO_R Then

            If UnitConcWeigth = eUnit.UNIT_gkg Then
                GetCalcString = "g/kg"
            ElseIf UnitConcWeigth = eUnit.UNIT_grlb Then
                GetCalcString = "gr/lb"
            Else
                GetCalcString = "?"
            End If

        Else
            GetCalcString = " "
        End If

    End Function

    <Category("Language")> _
    Public ReadOnly Property CalcUnitString1() As String
        Get
            Return GetCalcString(Probes(0).Calculation)
        End Get
    End Property

    <Category("Language")> _
    Public ReadOnly Property CalcUnitString2() As String
        Get
            Return GetCalcString(Probes(1).Calculation)
        End Get
    End Property

    <Category("Language")> _
    Public Property UnitEnthalpie() As eUnit
        Get
            Return CType(Data(&HA9), eUnit)
        End Get
        Set(ByVal Value As eUnit)
            Data(&HA9) = Value
        End Set
    End Property

    <Category("Language")> _
    Public Property UnitConcVolume() As eUnit
        Get
            Return CType(Data(&HAA), eUnit)
        End Get
        Set(ByVal Value As eUnit)
            Data(&HAA) = Value
        End Set
    End Property

    <Category("Language")> _
    Public Property UnitConcWeigth() As eUnit
        Get
            Return CType(Data(&HAB), eUnit)
        End Get
        Set(ByVal Value As eUnit)
            Data(&HAB) = Value
        End Set
    End Property

    <Category("Language")> _
    Public Property DateFormat() As eDateFormat
        Get
            Return CType(Data(&HAD), eDateFormat)
        End Get
        Set(ByVal Value As eDateFormat)
            Data(&HAD) = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as the character's code via Asc and read back through Chr; the constructor sets "."
    ''' as the starting value.
    ''' </summary>
    <Category("Language")> _
    Public Property DateSeparator() As Char
        Get
            Return Chr(Data(&HAE))
        End Get
        Set(ByVal Value As Char)
            Data(&HAE) = Asc(Value)
        End Set
    End Property

    <Category("Language")> _
    Public Property TimeFormat() As eTimeFormat
        Get
            Return CType(Data(&HAF), eTimeFormat)
        End Get
        Set(ByVal Value As eTimeFormat)
            Data(&HAF) = Value
        End Set
    End Property

    ''' <summary>
    ''' 12-byte ASCII field, space-padded on write and trimmed on read; longer text is cut to 12
    ''' characters.
    ''' </summary>
    <Category("Device")> _
    Public Property Description() As String
        Get
            Dim ascii As New System.Text.ASCIIEncoding()
            Return ascii.GetString(Data, &HB0, 12).Trim
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(12)
            Dim ascii As New System.Text.ASCIIEncoding()
            ascii.GetBytes(Value, 0, 12, Data, &HB0)
        End Set
    End Property

    <Category("Display")> _
    Public Property LargeFontView() As Byte
        Get
            Return Data(&HBC)
        End Get
        Set(ByVal Value As Byte)
            Data(&HBC) = Value
        End Set
    End Property


    <Category("Device")> _
    Public Property Intervall() As eIntervall
        Get
            Return CType(Data(&HBE), eIntervall)
        End Get
        Set(ByVal Value As eIntervall)
            Data(&HBE) = Value
        End Set
    End Property

    <Category("Device")> _
    Public Property BattType() As eBattType
        Get
            Return CType(Data(&HBF), eBattType)
        End Get
        Set(ByVal Value As eBattType)
            Data(&HBF) = Value
        End Set
    End Property

    <Category("Display")> _
    Public Property BacklightMode() As eBacklightMode
        Get
            Return CType(Data(&HC0), eBacklightMode)
        End Get
        Set(ByVal Value As eBacklightMode)
            Data(&HC0) = Value
        End Set
    End Property

    <Category("Display")> _
    Public Property BacklightTimeout() As Byte
        Get
            Return Data(&HC1)
        End Get
        Set(ByVal Value As Byte)
            Data(&HC1) = Value
        End Set
    End Property

    <Category("Display")> _
    Public Property LcdView() As eView
        Get
            Return CType(Data(&HC2), eView)
        End Get
        Set(ByVal Value As eView)
            Data(&HC2) = Value
        End Set
    End Property

    <Category("Display")> _
    Public Property LcdAccuracy() As Byte
        Get
            Return Data(&HC3)
        End Get
        Set(ByVal Value As Byte)
            Data(&HC3) = Value
        End Set
    End Property

    <Category("Display")> _
    Public Property LcdProbe() As Byte
        Get
            Return Data(&HBD)
        End Get
        Set(ByVal Value As Byte)
            Data(&HBD) = Value
        End Set
    End Property

    <Category("Display")> _
    Public Property LcdKontrast() As Byte
        Get
            Return Data(&HC5)
        End Get
        Set(ByVal Value As Byte)
            Data(&HC5) = Value
        End Set
    End Property

    <Category("AW-Quick")> _
    Public Property AWMode() As eAWMode
        Get
            Return CType(Data(&HC6), eAWMode)
        End Get
        Set(ByVal Value As eAWMode)
            Data(&HC6) = Value
        End Set
    End Property

    <Category("AW-Quick")> _
    Public Property DwellTime() As Byte
        Get
            Return Data(&HC7)
        End Get
        Set(ByVal Value As Byte)
            Data(&HC7) = Value
        End Set
    End Property


    ''' <summary>
    ''' Four-byte Single at 0xC8 in BitConverter byte order. The four properties after it follow the
    ''' same pattern at 0xCC, 0xD0, 0xD4 and 0xD8.
    ''' </summary>
    <Category("AW-Quick")> _
    Public Property DeltaTQuick() As Single
        Get
            Return BitConverter.ToSingle(Data, &HC8)
        End Get
        Set(ByVal Value As Single)
            Dim Temp As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(Temp, 0, Data, &HC8, 4)
        End Set
    End Property

    <Category("AW-Quick")> _
    Public Property DeltaTAWE() As Single
        Get
            Return BitConverter.ToSingle(Data, &HCC)
        End Get
        Set(ByVal Value As Single)
            Dim Temp As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(Temp, 0, Data, &HCC, 4)
        End Set
    End Property

    <Category("AW-Quick")> _
    Public Property DeltaHAWE() As Single
        Get
            Return BitConverter.ToSingle(Data, &HD0)
        End Get
        Set(ByVal Value As Single)
            Dim Temp As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(Temp, 0, Data, &HD0, 4)
        End Set
    End Property

    <Category("AW-Quick")> _
    Public Property DeltaTTrend() As Single
        Get
            Return BitConverter.ToSingle(Data, &HD4)
        End Get
        Set(ByVal Value As Single)
            Dim Temp As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(Temp, 0, Data, &HD4, 4)
        End Set
    End Property

    <Category("Device")> _
    Public Property PressureConst() As Single
        Get
            Return BitConverter.ToSingle(Data, &HD8)
        End Get
        Set(ByVal Value As Single)
            Dim Temp As Byte() = BitConverter.GetBytes(Value)
            Array.Copy(Temp, 0, Data, &HD8, 4)
        End Set
    End Property

    ''' <summary>
    ''' Returns the live array, so edits to its elements reach the device only when GetData copies
    ''' them into Data.
    ''' </summary>
    <Category("Output")> _
    Public Property DAC() As OutSettings()
        Get
            Return AnalogOut
        End Get
        Set(ByVal Value As OutSettings())
            AnalogOut = Value
        End Set
    End Property

    <Category("Relais")> _
    Public Property Relais() As RelaisSettings()
        Get
            Return m_Relais
        End Get
        Set(ByVal Value As RelaisSettings())
            m_Relais = Value
        End Set
    End Property

    <Category("Output")> _
    Public Property Endstufe() As eEndstufe
        Get
            Return CType(Data(&HF4), eEndstufe)
        End Get
        Set(ByVal Value As eEndstufe)
            Data(&HF4) = Value
        End Set
    End Property

    <Category("Device")> _
    Public Property BeepMode() As eBeepMode
        Get
            Return CType(Data(&HF5), eBeepMode)
        End Get
        Set(ByVal Value As eBeepMode)
            Data(&HF5) = Value
        End Set
    End Property

    ''' <summary>
    ''' Only a byte of exactly 1 reads as True, and the setter writes 1 or 0. XmlIgnore keeps the
    ''' protection state and the password out of saved XML settings.
    ''' </summary>
    <Xml.Serialization.XmlIgnore(), Category("Status")> _
    Public Property Protection() As Boolean
        Get
            If Data(&HF7) = 1 Then
                Return True
            Else : Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then Data(&HF7) = &H1 Else Data(&HF7) = &H0
        End Set
    End Property

    ''' <summary>
    ''' 8-byte ASCII field, handled like Description: padded with spaces on write and trimmed on
    ''' read.
    ''' </summary>
    <Xml.Serialization.XmlIgnore(), Category("Status")> _
    Public Property Password() As String
        Get
            Dim ascii As New System.Text.ASCIIEncoding()
            Return ascii.GetString(Data, &HF8, 8).Trim
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(8)
            Dim ascii As New System.Text.ASCIIEncoding()
            ascii.GetBytes(Value, 0, 8, Data, &HF8)
        End Set
    End Property

    <Browsable(False)> _
    Public Property FormulaInterpreter() As HP23FormulaInterpreter
        Get
            Return m_FormulaInterpreter
        End Get
        Set(ByVal Value As HP23FormulaInterpreter)
            m_FormulaInterpreter = Value
        End Set
    End Property

    <Category("Version")> _
    Public Property FileVersion() As String
        Get
            Return m_FileVersion
        End Get
        Set(ByVal Value As String)
            m_FileVersion = Value
        End Set
    End Property

#End Region


#Region "ReadProperty"

    ''' <summary>
    ''' Requests LENGTH bytes starting at ADDRESS; SetData parses the reply as two hex digits per
    ''' byte.
    ''' </summary>
    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            ReadCommand = "HRD 00400180"
        End Get
    End Property

    ''' <summary>
    ''' Decodes two hex digits per byte into Data from index 0, so "0A1F" gives Data(0) = 10 and
    ''' Data(1) = 31. Decoding stops when fewer than two characters remain or after LENGTH bytes. A
    ''' short reply leaves the rest of Data unchanged, and an odd final character is ignored. The
    ''' sub-objects reload from their offsets afterwards, so they must run after the byte loop.
    ''' </summary>
    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim i As Integer = 0

        'read global device Data
        Do While DataString.Length >= i * 2 + 2
            ' The "&H0" prefix makes Val read the pair as hexadecimal.
            Data(i) = Val("&H0" + DataString.Substring(i * 2, 2))
            i += 1
            ' Stops once index LENGTH - 1 has been filled, so a longer reply cannot run past the
            ' array.
            If (i > LENGTH - 1) Then Exit Do
        Loop

        ' These offsets match Probe1/Probe2, Out1-Out4 and Relais1-Relais4 in eAdr.
        ProbeData(0).SetData(Data, &H4)
        ProbeData(1).SetData(Data, &H54)

        AnalogOut(0).SetData(Data, &HDC)
        AnalogOut(1).SetData(Data, &HE2)
        AnalogOut(2).SetData(Data, &HE8)
        AnalogOut(3).SetData(Data, &HEE)

        m_Relais(0).SetData(Data, &H100)
        m_Relais(1).SetData(Data, &H114)
        m_Relais(2).SetData(Data, &H128)
        m_Relais(3).SetData(Data, &H13C)

    End Sub

    ''' <summary>
    ''' Returns one command per GetData line. In normal mode "HWR" covers the whole image and "TST"
    ''' the closing line. In slave mode Floor(384 / 52) = 7, so indexes 0-7 get "HWR" for eight
    ''' chunks. After the loop i is 8, the last slot, which gets "TST".
    ''' </summary>
    <Browsable(False)> _
    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            Dim strReturn(1) As String

            If SlaveMode = False Then

                strReturn(0) = "HWR"
                strReturn(1) = "TST"

            Else

                ReDim strReturn(Math.Floor(LENGTH / 52) + 1)

                Dim i As Integer
                For i = 0 To Math.Floor(LENGTH / 52)
                    strReturn(i) = "HWR"
                Next

                strReturn(i) = "TST"

            End If

            Return strReturn

        End Get
    End Property

    ''' <summary>
    ''' Copies the sub-objects' state into Data first, so changes made through Probes, DAC or Relais
    ''' are included, then hex-encodes the image. Normal mode sends "0040" plus 768 hex digits in
    ''' one line. Slave mode splits the image into chunks, each starting with its four-digit hex
    ''' address. In both modes the last element is left empty and then set to "18;".
    ''' </summary>
    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim DataReturn(1) As String

        ProbeData(0).GetData(Data, &H4)
        ProbeData(1).GetData(Data, &H54)

        AnalogOut(0).GetData(Data, &HDC)
        AnalogOut(1).GetData(Data, &HE2)
        AnalogOut(2).GetData(Data, &HE8)
        AnalogOut(3).GetData(Data, &HEE)

        m_Relais(0).GetData(Data, &H100)
        m_Relais(1).GetData(Data, &H114)
        m_Relais(2).GetData(Data, &H128)
        m_Relais(3).GetData(Data, &H13C)

        Dim i As Integer
        Dim k As Integer

        If SlaveMode = False Then

            DataReturn(0) = "0040"
            For i = 0 To LENGTH - 1
                DataReturn(0) += Format(Data(i), "X2")
            Next

        Else

            ' Chunk i starts at ADDRESS + 52 * i, so chunk 1 starts at 0x74. Chunk 7 starts at
            ' byte 364 and carries only the last 20 bytes, because the inner loop stops at LENGTH.
            ReDim DataReturn(Math.Floor(LENGTH / 52) + 1)
            For i = 0 To Math.Floor(LENGTH / 52)
                DataReturn(i) = Format(ADDRESS + i * 52, "X4")

                For k = 0 To 51
                    If (52 * i + k >= LENGTH) Then
                        Exit For
                    Else
                        DataReturn(i) += Format(Data(52 * i + k), "X2")
                    End If
                Next

            Next
        End If

        'Endzeichen
        DataReturn(DataReturn.Length - 1) = "18;"

        Return DataReturn

    End Function

#End Region

    ''' <summary>
    ''' Creates every sub-object that SetData and GetData call into and sets the date separator byte
    ''' to "."; all other bytes of Data start at zero.
    ''' </summary>
    Public Sub New()
        DateSeparator = "."c

        ProbeData(0) = New ProbeSettings
        ProbeData(1) = New ProbeSettings

        AnalogOut(0) = New OutSettings
        AnalogOut(1) = New OutSettings
        AnalogOut(2) = New OutSettings
        AnalogOut(3) = New OutSettings

        m_Relais(0) = New RelaisSettings
        m_Relais(1) = New RelaisSettings
        m_Relais(2) = New RelaisSettings
        m_Relais(3) = New RelaisSettings

    End Sub


End Class
End Namespace
