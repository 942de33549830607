' Maps two sets of HF5 device data onto typed properties for display and editing. DeviceProperties
' keeps the device configuration in one 143-byte buffer. SetData fills that buffer from a
' semicolon-separated reply to ReadCommand, and most properties read or write their own slice at
' an offset taken from eAdr. WriteCommand and GetData then turn the buffer back into arrays of
' command and payload strings that line up by index. DeviceStatusInfo holds the positional text
' fields of a status reply and only decodes them. Both classes return their constructor defaults
' until a reply has been passed to SetData.
Namespace HF5

''' <summary>
''' Configuration image of the device. Data is the only storage for device values, so every typed
''' property is a view over it. Editing a property changes only the buffer until GetData formats it
''' for writing. ExpandableObjectConverter and the Category attributes let a PropertyGrid show the
''' object as grouped, expandable entries.
''' </summary>
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> Public Class DeviceProperties
    Implements IReadProperty, IWriteProperty

    ''' <summary>
    ''' Byte offsets into Data. A field's width is the gap to the next member: Description runs from
    ''' 13 to 24 (12 bytes), FixValue1 is a 4-byte Single at 26 to 29, and Update_ID occupies 139 to
    ''' 142. The device address of any offset is ADDRESS plus the offset, so Description sits at 55.
    ''' </summary>
    Private Enum eAdr
        Bits1 = 0
        Bits2 = 1
        UnitHumi = 2
        UnitHumiString = 3
        UnitTemp = 5
        UnitPressure = 6
        UnitEnthalpie = 7
        UnitConc1 = 8
        UnitConc2 = 9
        LightTimeout = 10
        LcdKontrast = 11
        LCDBacklight = 12
        Description = 13
        Interval = 25
        FixValue1 = 26
        FixValue2 = 30
        Reserve2 = 34
        Endstufe = 35
        Out1Select = 36
        Out1Reserve = 37
        Out1LowRange = 38
        Out1HighRange = 40
        Out2Select = 42
        Out2Reserve = 43
        Out2LowRange = 44
        Out2HighRange = 46
        Reserve3 = 48
        CalcSelect = 60
        AlarmEnable = 61
        Alarm1Lo = 62
        Alarm1Hi = 66
        Alarm1Hy = 70
        Alarm2Lo = 74
        Alarm2Hi = 78
        Alarm2Hy = 82
        Alarm3Lo = 86
        Alarm3Hi = 90
        Alarm3Hy = 94
        Pressure = 98
        ProbeDescription = 102
        FDADate = 114
        FDA_ID = 118
        Reserve4 = 122
        LockStatus = 126
        LockPassword = 127
        UpdateDate = 135
        Update_ID = 139
    End Enum

    ''' <summary>
    ''' Data(0) is a flag byte. This bit and the following six (values 1, 2, 4, 8, 16, 32 and 64)
    ''' are each exposed as one Boolean.
    ''' </summary>
    <System.ComponentModel.Category("Display"), _
    System.ComponentModel.DisplayName("TrendEnable")> _
    Property TrendEnable() As Boolean
        Get
            Dim ret As Boolean
            ' A nonzero AND with the mask means the bit is set. The setter ORs the mask in or ANDs
            ' it out, leaving the other flags untouched: with Data(0) = 5, clearing TrendEnable
            ' gives 4.
            If (Data(0) And 1) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(0) = Data(0) Or 1
            Else
                Data(0) = Data(0) And Not 1
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Property MenuEnable() As Boolean
        Get
            Dim ret As Boolean
            If (Data(0) And 2) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(0) = Data(0) Or 2
            Else
                Data(0) = Data(0) And Not 2
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Property ShowCalc() As Boolean
        Get
            Dim ret As Boolean
            If (Data(0) And 4) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(0) = Data(0) Or 4
            Else
                Data(0) = Data(0) And Not 4
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Property ShowAccurate() As Boolean
        Get
            Dim ret As Boolean
            If (Data(0) And 8) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(0) = Data(0) Or 8
            Else
                Data(0) = Data(0) And Not 8
            End If
        End Set
    End Property


    <System.ComponentModel.Category("FixValue")> _
    Property FixValue1Enable() As Boolean
        Get
            Dim ret As Boolean
            If (Data(0) And 16) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(0) = Data(0) Or 16
            Else
                Data(0) = Data(0) And Not 16
            End If
        End Set
    End Property

    <System.ComponentModel.Category("FixValue")> _
    Property FixValue2Enable() As Boolean
        Get
            Dim ret As Boolean
            If (Data(0) And 32) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(0) = Data(0) Or 32
            Else
                Data(0) = Data(0) And Not 32
            End If
        End Set
    End Property

    <System.ComponentModel.Category("FixValue"), _
    System.ComponentModel.Description("Ab FW Version 1.1")> _
    Property FixValueIfNoProbe() As Boolean
        Get
            Dim ret As Boolean
            If (Data(0) And 64) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(0) = Data(0) Or 64
            Else
                Data(0) = Data(0) And Not 64
            End If
        End Set
    End Property

    ''' <summary>
    ''' Data(1) is a second flag byte, with bit value 1 here and bit value 2 for LoadCompensation.
    ''' </summary>
    <System.ComponentModel.Category("Device")> _
    Property UseHygroclipAlarm() As Boolean
        Get
            Dim ret As Boolean
            If (Data(1) And 1) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(1) = Data(1) Or 1
            Else
                Data(1) = Data(1) And Not 1
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Property LoadCompensation() As Boolean
        Get
            Dim ret As Boolean
            If (Data(1) And 2) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(1) = Data(1) Or 2
            Else
                Data(1) = Data(1) And Not 2
            End If
        End Set
    End Property

    ''' <summary>
    ''' Codes stored in the single-byte unit slots. Several of the readable unit strings below map
    ''' only a subset of these codes.
    ''' </summary>
    Public Enum eUnit As Byte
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

    <System.ComponentModel.Category("Language")> _
    Property UnitHumi() As eUnit
        Get
            ' CType does not check the byte against the enum. A stored 42 comes back as eUnit 42,
            ' and derived strings such as TempUnitString then fall through to "?".
            Return CType(Me.Data(eAdr.UnitHumi), eUnit)
        End Get
        Set(ByVal value As eUnit)
            Me.Data(eAdr.UnitHumi) = value
        End Set
    End Property

    <System.ComponentModel.Category("Language")> _
    Property UnitHumiString() As String
        Get
            Dim ret As String
            Dim c As New System.Text.ASCIIEncoding
            ' Reads the 2 bytes at offsets 3 and 4. Trim strips the space padding, so a stored "%
            ' " is returned as "%".
            ret = c.GetString(Me.Data, eAdr.UnitHumiString, 2).Trim
            Return ret
        End Get
        Set(ByVal value As String)
            ' Padding guarantees at least 2 characters for GetBytes, and anything beyond the first
            ' 2 is dropped. A value of Nothing throws here. ASCIIEncoding turns characters outside
            ' ASCII into "?".
            value = value.PadRight(2)
            Dim c As New System.Text.ASCIIEncoding
            c.GetBytes(value, 0, 2, Me.Data, eAdr.UnitHumiString)
        End Set
    End Property

    <System.ComponentModel.Category("Language")> _
    Property UnitTemp() As eUnit
        Get
            Return CType(Me.Data(eAdr.UnitTemp), eUnit)
        End Get
        Set(ByVal value As eUnit)
            Me.Data(eAdr.UnitTemp) = value
        End Set
    End Property

    <System.ComponentModel.Category("Language")> _
    Property UnitPressure() As eUnit
        Get
            Return CType(Me.Data(eAdr.UnitPressure), eUnit)
        End Get
        Set(ByVal value As eUnit)
            Me.Data(eAdr.UnitPressure) = value
        End Set
    End Property

    <System.ComponentModel.Category("Language")> _
    Property UnitEnthalpy() As eUnit
        Get
            Return CType(Me.Data(eAdr.UnitEnthalpie), eUnit)
        End Get
        Set(ByVal value As eUnit)
            Me.Data(eAdr.UnitEnthalpie) = value
        End Set
    End Property

    <System.ComponentModel.Category("Language")> _
    Property UnitConcentration1() As eUnit
        Get
            Return CType(Me.Data(eAdr.UnitConc1), eUnit)
        End Get
        Set(ByVal value As eUnit)
            Me.Data(eAdr.UnitConc1) = value
        End Set
    End Property

    <System.ComponentModel.Category("Language")> _
    Property UnitConcentration2() As eUnit
        Get
            Return CType(Me.Data(eAdr.UnitConc2), eUnit)
        End Get
        Set(ByVal value As eUnit)
            Me.Data(eAdr.UnitConc2) = value
        End Set
    End Property

    ''' <summary>
    ''' Derived only from UnitTemp. Codes other than UNIT_C and UNIT_F, such as UNIT_NONE, give "?".
    ''' </summary>
    <System.ComponentModel.Category("Language")> _
    ReadOnly Property TempUnitString() As String
        Get
            Dim ret As String
            If UnitTemp = eUnit.UNIT_C Then
                ret = "°C"
            ElseIf UnitTemp = eUnit.UNIT_F Then
                ret = "°F"
            Else
                ret = "?"
            End If
            Return ret
        End Get
    End Property

    <System.ComponentModel.Category("Language")> _
    ReadOnly Property PressureUnitString() As String
        Get
            Dim ret As String
            If Me.UnitPressure = eUnit.UNIT_hPa Then
                ret = "hPa"
            ElseIf Me.UnitPressure = eUnit.UNIT_InHG Then
                ret = "Inch HG"
            ElseIf Me.UnitPressure = eUnit.UNIT_PSI Then
                ret = "PSI"
            Else
                ret = "?"
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Chooses the unit text for the value selected by Calculation. Each calculation group reads a
    ''' different unit slot: temperature, enthalpy, pressure, or one of the two concentration slots.
    ''' </summary>
    <System.ComponentModel.Category("Language")> _
    ReadOnly Property CalcUnitString() As String
        Get
            Dim ret As String
            ' For example, Calculation = CALC_VAPOR_CONC_Dv with UnitConcentration1 = UNIT_gm3
            ' yields "g/m3". The same calculation with UNIT_gkg in that slot yields "?", because
            ' only UnitConcentration2 accepts g/kg.
            If (Calculation = eCalculation.CALC_DEWPOINT_DP) Or _
                (Calculation = eCalculation.CALC_FROSTPOINT_FP) Or _
                (Calculation = eCalculation.CALC_WETBULB_Tw) Then
                ret = TempUnitString
            ElseIf Calculation = eCalculation.CALC_ENTHALPY_H Then
                If UnitEnthalpy = eUnit.UNIT_kJkg Then
                    ret = "kJ/kg"
                ElseIf UnitEnthalpy = eUnit.UNIT_BTUlb Then
                    ret = "BTU/lb"
                Else
                    ret = "?"
                End If
            ElseIf (Calculation = eCalculation.CALC_PARTIAL_PR_E) Or _
                (Calculation = eCalculation.CALC_SATURATION_PR_Ew) Then
                ret = PressureUnitString
            ElseIf (Calculation = eCalculation.CALC_VAPOR_CONC_Dv) Or _
                (Calculation = eCalculation.CALC_CONC_AT_SAT_Dvs) Then
                If UnitConcentration1 = eUnit.UNIT_gm3 Then
                    ret = "g/m3"
                ElseIf UnitConcentration1 = eUnit.UNIT_grft3 Then
                    ret = "gr/ft3"
                Else
                    ret = "?"
                End If
            ElseIf (Calculation = eCalculation.CALC_SPEC_HUMI_Q) Or _
                (Calculation = eCalculation.CALC_MIXING_RATIO_R) Then
                If UnitConcentration2 = eUnit.UNIT_gkg Then
                    ret = "g/kg"
                ElseIf UnitConcentration2 = eUnit.UNIT_grlb Then
                    ret = "gr/lb"
                Else
                    ret = "?"
                End If
            Else
                ' CALC_NONE, and any byte outside the enum, gives an empty string rather than "?".
                ret = ""
            End If
            Return ret
        End Get
    End Property

    <System.ComponentModel.Category("Display")> _
    Property BackLightTimeout() As Byte
        Get
            Return Me.Data(eAdr.LightTimeout)
        End Get
        Set(ByVal value As Byte)
            Me.Data(eAdr.LightTimeout) = value
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Property Kontrast() As Byte
        Get
            Return Me.Data(eAdr.LcdKontrast)
        End Get
        Set(ByVal value As Byte)
            Me.Data(eAdr.LcdKontrast) = value
        End Set
    End Property

    Public Enum eBacklight As Byte
        AllwaysOff = 0
        AllwaysOn = 1
        OnAfterKeyPress = 2
    End Enum

    ''' <summary>
    ''' The raw byte is returned as eBacklight without a range check, so values above 2 pass through
    ''' unchanged.
    ''' </summary>
    <System.ComponentModel.Category("Display")> _
    Property Backlight() As eBacklight
        Get
            Return Me.Data(eAdr.LCDBacklight)
        End Get
        Set(ByVal value As eBacklight)
            Me.Data(eAdr.LCDBacklight) = value
        End Set
    End Property

    ''' <summary>
    ''' Twelve ASCII bytes at offsets 13 to 24, handled the same way as UnitHumiString: padded with
    ''' spaces when written, trimmed when read, and cut to 12 characters.
    ''' </summary>
    <System.ComponentModel.Category("Device")> _
    Property Description() As String
        Get
            Dim ret As String
            Dim c As New System.Text.ASCIIEncoding
            ret = c.GetString(Me.Data, eAdr.Description, 12).Trim
            Return ret
        End Get
        Set(ByVal value As String)
            value = value.PadRight(12)
            Dim c As New System.Text.ASCIIEncoding
            c.GetBytes(value, 0, 12, Me.Data, eAdr.Description)
        End Set
    End Property

    <System.ComponentModel.Category("Display")> _
    Property MeasureIntervall() As Byte
        Get
            Return Me.Data(eAdr.Interval)
        End Get
        Set(ByVal value As Byte)
            Me.Data(eAdr.Interval) = System.Math.Min(value, 255)
        End Set
    End Property

    ''' <summary>
    ''' A Single kept as the 4 bytes BitConverter produces, in the machine's byte order, at offsets
    ''' 26 to 29. Writing a value and reading it back on the same machine returns the same value.
    ''' </summary>
    <System.ComponentModel.Category("FixValue")> _
    Property FixValue1() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.FixValue1)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.FixValue1, 4)
        End Set
    End Property

    <System.ComponentModel.Category("FixValue")> _
    Property FixValue2() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.FixValue2)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.FixValue2, 4)
        End Set
    End Property

    Public Enum eEndstufe
        Endstufe0_1V = 0
        Endstufe0_5V = 1
        Endstufe0_10V = 2
        Endstufe0_20mA = 3
        Endstufe4_20mA = 4
    End Enum

    <System.ComponentModel.Category("Output")> _
    Property Endstufe() As eEndstufe
        Get
            Return CType(Me.Data(eAdr.Endstufe), eEndstufe)
        End Get
        Set(ByVal Value As eEndstufe)
            Me.Data(eAdr.Endstufe) = Value
        End Set
    End Property

    Public Enum eDataSelect As Byte
        Unused = 0
        Humi = 1
        Temp = 2
        Calc = 3
    End Enum

    <System.ComponentModel.Category("Output")> _
    Property Out1Select() As eDataSelect
        Get
            Return Me.Data(eAdr.Out1Select)
        End Get
        Set(ByVal Value As eDataSelect)
            Me.Data(eAdr.Out1Select) = Value
        End Set
    End Property

    ''' <summary>
    ''' Output range limits are 16-bit values at fixed offsets: Out1 at 38 and 40, Out2 at 44 and
    ''' 46.
    ''' </summary>
    <System.ComponentModel.Category("Output")> _
    Property Out1Low() As Short
        Get
            Dim erg As Short = BitConverter.ToInt16(Me.Data, eAdr.Out1LowRange)
            Return erg
        End Get
        Set(ByVal Value As Short)
            ' The two bytes are stored in the order BitConverter gives them, so the getter's
            ' ToInt16 rebuilds the same Short.
            Dim erg() As Byte
            erg = BitConverter.GetBytes(Value)
            Me.Data(eAdr.Out1LowRange) = erg(0)
            Me.Data(eAdr.Out1LowRange + 1) = erg(1)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Property Out1Hi() As Short
        Get
            Dim erg As Short = BitConverter.ToInt16(Me.Data, eAdr.Out1HighRange)
            Return erg
        End Get
        Set(ByVal Value As Short)
            Dim erg() As Byte
            erg = BitConverter.GetBytes(Value)
            Me.Data(eAdr.Out1HighRange) = erg(0)
            Me.Data(eAdr.Out1HighRange + 1) = erg(1)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Property Out2Select() As eDataSelect
        Get
            Return Me.Data(eAdr.Out2Select)
        End Get
        Set(ByVal Value As eDataSelect)
            Me.Data(eAdr.Out2Select) = Value
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Property Out2Low() As Short
        Get
            Dim erg As Short = BitConverter.ToInt16(Me.Data, eAdr.Out2LowRange)
            Return erg
        End Get
        Set(ByVal Value As Short)
            Dim erg() As Byte
            erg = BitConverter.GetBytes(Value)
            Me.Data(eAdr.Out2LowRange) = erg(0)
            Me.Data(eAdr.Out2LowRange + 1) = erg(1)
        End Set
    End Property

    <System.ComponentModel.Category("Output")> _
    Property Out2Hi() As Short
        Get
            Dim erg As Short = BitConverter.ToInt16(Me.Data, eAdr.Out2HighRange)
            Return erg
        End Get
        Set(ByVal Value As Short)
            Dim erg() As Byte
            erg = BitConverter.GetBytes(Value)
            Me.Data(eAdr.Out2HighRange) = erg(0)
            Me.Data(eAdr.Out2HighRange + 1) = erg(1)
        End Set
    End Property

    ''' <summary>
    ''' Members without a value keep counting up from 1: CALC_FROSTPOINT_FP is 2 and
    ''' CALC_SATURATION_PR_Ew is 10.
    ''' </summary>
    Public Enum eCalculation As Byte
        CALC_NONE = 0
        CALC_DEWPOINT_DP = 1
        CALC_FROSTPOINT_FP
        CALC_WETBULB_Tw
        CALC_ENTHALPY_H
        CALC_VAPOR_CONC_Dv
        CALC_SPEC_HUMI_Q
        CALC_MIXING_RATIO_R
        CALC_CONC_AT_SAT_Dvs
        CALC_PARTIAL_PR_E
        CALC_SATURATION_PR_Ew
    End Enum

    <System.ComponentModel.Category("Device")> _
    Property Calculation() As eCalculation
        Get
            Return CType(Me.Data(eAdr.CalcSelect), eCalculation)
        End Get
        Set(ByVal Value As eCalculation)
            Me.Data(eAdr.CalcSelect) = Value
        End Set
    End Property

    ''' <summary>
    ''' Byte 61 holds one enable bit per alarm: bit value 1 for alarm 1, 2 for alarm 2 and 4 for
    ''' alarm 3. The Low, Hi and Hy thresholds follow as Singles from offset 62 to 97.
    ''' </summary>
    <System.ComponentModel.Category("Alarm")> _
    Property Alarm1Enable() As Boolean
        Get
            Dim ret As Boolean
            If (Data(eAdr.AlarmEnable) And 1) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(eAdr.AlarmEnable) = Data(eAdr.AlarmEnable) Or 1
            Else
                Data(eAdr.AlarmEnable) = Data(eAdr.AlarmEnable) And Not 1
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm2Enable() As Boolean
        Get
            Dim ret As Boolean
            If (Data(eAdr.AlarmEnable) And 2) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(eAdr.AlarmEnable) = Data(eAdr.AlarmEnable) Or 2
            Else
                Data(eAdr.AlarmEnable) = Data(eAdr.AlarmEnable) And Not 2
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm3Enable() As Boolean
        Get
            Dim ret As Boolean
            If (Data(eAdr.AlarmEnable) And 4) > 0 Then ret = True
            Return ret
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Data(eAdr.AlarmEnable) = Data(eAdr.AlarmEnable) Or 4
            Else
                Data(eAdr.AlarmEnable) = Data(eAdr.AlarmEnable) And Not 4
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm1Low() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm1Lo)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm1Lo, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm1Hi() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm1Hi)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm1Hi, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm1Hy() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm1Hy)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm1Hy, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm2Low() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm2Lo)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm2Lo, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm2Hi() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm2Hi)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm2Hi, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm2Hy() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm2Hy)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm2Hy, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm3Low() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm3Lo)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm3Lo, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm3Hi() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm3Hi)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm3Hi, 4)
        End Set
    End Property

    <System.ComponentModel.Category("Alarm")> _
    Property Alarm3Hy() As Single
        Get
            Dim c As Single = BitConverter.ToSingle(Me.Data, eAdr.Alarm3Hy)
            Return c
        End Get
        Set(ByVal value As Single)
            Dim t() As Byte
            t = BitConverter.GetBytes(value)
            Array.Copy(t, 0, Me.Data, eAdr.Alarm3Hy, 4)
        End Set
    End Property

    ''' <summary>
    ''' A Single at offsets 98 to 101, just after Alarm3Hy.
    ''' </summary>
    <System.ComponentModel.Category("Device")> _
    Property PressureConst() As Single
        Get
            Dim p As Single = BitConverter.ToSingle(Me.Data, eAdr.Pressure)
            Return p
        End Get
        Set(ByVal value As Single)
            Dim p() As Byte = BitConverter.GetBytes(value)
            Array.Copy(p, 0, Me.Data, eAdr.Pressure, 4)
        End Set
    End Property


    <System.ComponentModel.Category("Device")> _
    Property ProbeDescription() As String
        Get
            Dim ret As String
            Dim c As New System.Text.ASCIIEncoding
            ret = c.GetString(Me.Data, eAdr.ProbeDescription, 12).Trim
            Return ret
        End Get
        Set(ByVal value As String)
            value = value.PadRight(12)
            Dim c As New System.Text.ASCIIEncoding
            c.GetBytes(value, 0, 12, Me.Data, eAdr.ProbeDescription)
        End Set
    End Property

    ''' <summary>
    ''' Read-only and left out of XML. GetData overwrites these bytes with the time of each
    ''' properties write, so after a write this property reads back that moment.
    ''' </summary>
    <System.ComponentModel.Category("FDA"), _
    System.Xml.Serialization.XmlIgnore()> _
    ReadOnly Property FDADate() As Date
        Get
            Dim c As UInt32 = BitConverter.ToUInt32(Me.Data, eAdr.FDADate)
            ' Four bytes that are all ones are treated as 0, which makes the property return the
            ' base date.
            If c = UInt32.MaxValue Then
                c = 0
            End If
            Dim d As New DateTime(1999, 1, 1, 0, 0, 0)
            ' The stored value counts 5-second steps from 1999-01-01. For example, c = 17280 is
            ' 86400 seconds and gives 1999-01-02. Widening to Long keeps c * 5 from overflowing
            ' for any 32-bit c.
            d = d.AddSeconds(CType(c, Long) * 5)
            Return d
        End Get
    End Property

    <System.ComponentModel.Category("FDA"), _
    System.Xml.Serialization.XmlIgnore()> _
    ReadOnly Property FDA_ID() As Integer
        Get
            Dim c As Integer = BitConverter.ToInt32(Me.Data, eAdr.FDA_ID)
            Return c
        End Get
    End Property

    ''' <summary>
    ''' Same encoding as FDADate, at offsets 135 to 138. These bytes lie beyond WRITELENGTH, so a
    ''' properties write never sends them; only the WRITE_UPDATE_FDA branch of GetData does.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore(), _
    System.ComponentModel.Category("FDA")> _
    ReadOnly Property UpdateDate() As Date
        Get
            Dim c As UInt32 = BitConverter.ToUInt32(Me.Data, eAdr.UpdateDate)
            If c = UInt32.MaxValue Then
                c = 0
            End If
            Dim d As New DateTime(1999, 1, 1, 0, 0, 0)
            d = d.AddSeconds(CType(c, Long) * 5)
            Return d
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore(), _
    System.ComponentModel.Category("FDA")> _
    ReadOnly Property Update_ID() As Integer
        Get
            Dim i As Integer = BitConverter.ToInt32(Me.Data, eAdr.Update_ID)
            Return i
        End Get
    End Property

    ''' <summary>
    ''' Not part of Data, so it is never sent to or read from the device. It lives only in the
    ''' object and in its XML form.
    ''' </summary>
    Private m_FileVersion As String

    <System.ComponentModel.Category("Version")> _
    Property FileVersion() As String
        Get
            Return m_FileVersion
        End Get
        Set(ByVal value As String)
            m_FileVersion = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the lock state and Password out of XML, although both lie inside WRITELENGTH
    ''' and go out with every properties write.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore(), _
    System.ComponentModel.Category("Status")> Public Property Protection() As Boolean
        Get
            ' Only the byte value 1 counts as locked. Any other value, including 255, reads as
            ' False.
            If Me.Data(eAdr.LockStatus) = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Me.Data(eAdr.LockStatus) = 1
            Else
                Me.Data(eAdr.LockStatus) = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Eight ASCII bytes at offsets 127 to 134, padded with spaces when written and trimmed when
    ''' read.
    ''' </summary>
    <System.ComponentModel.Category("Status"), _
     System.Xml.Serialization.XmlIgnore()> Public Property Password() As String
        Get
            Dim ret As String
            Dim c As New System.Text.ASCIIEncoding
            ret = c.GetString(Me.Data, eAdr.LockPassword, 8).Trim
            Return ret
        End Get
        Set(ByVal value As String)
            value = value.PadRight(8)
            Dim c As New System.Text.ASCIIEncoding
            c.GetBytes(value, 0, 8, Me.Data, eAdr.LockPassword)
        End Set
    End Property

    ''' <summary>
    ''' Text sent to read the whole configuration block. The reply is expected to be passed to
    ''' SetData.
    ''' </summary>
    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            ' Builds "ERD 0;042;143;", from ADDRESS like the writes. Update_ID + 4 = 143 is the end of the 4-byte Update_ID
            ' field and equals READLENGTH, so the reply is expected to fill the whole buffer.
            Return "ERD 0;" & Format(ADDRESS + eAdr.Bits1, "000") & ";" & Format(eAdr.Update_ID + 4, "000") & ";"
        End Get
    End Property

    ''' <summary>
    ''' Chooses what WriteCommand and GetData produce. Both branch on m_WriteMode, so they must be
    ''' called while it holds the same value.
    ''' </summary>
    Private Enum eWriteMode
        WRITE_PROPERTIES = 0
        WRITE_UPDATE_FDA = 1
    End Enum

    Private m_WriteMode As eWriteMode = eWriteMode.WRITE_PROPERTIES

    ''' <summary>
    ''' One command per data block. In properties mode it returns six "EWR" entries and a final
    ''' "TST", matching GetData's six block payloads and its closing "18;" by index.
    ''' </summary>
    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            ' Math.Floor(135 / 26) is 5, so the array has bounds 0 to 6: seven entries.
            Dim ret(Math.Floor(WRITELENGTH / 26) + 1) As String
            Dim x As Integer

            If m_WriteMode = eWriteMode.WRITE_PROPERTIES Then
                For x = 0 To Math.Floor(WRITELENGTH / 26)
                    ret(x) = "EWR"
                Next
                ' After the loop, x is 6, which is the last slot.
                ret(x) = "TST"
            Else
                ' ReDim without Preserve replaces the seven-entry array with a single slot for the
                ' one update block.
                ReDim ret(0)
                ret(0) = "EWR"
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Device address of Data(0). Write blocks start at ADDRESS + 26 * x, so the blocks begin at
    ''' 42, 68, 94, 120, 146 and 172.
    ''' </summary>
    Protected Const ADDRESS As Integer = 42
    ''' <summary>
    ''' 126 + 17 = 143 bytes, covering offsets 0 to 142, which ends with the last byte of Update_ID.
    ''' </summary>
    Protected Const READLENGTH As Integer = eAdr.LockStatus + 17
    ''' <summary>
    ''' 126 + 9 = 135 bytes, covering offsets 0 to 134, which ends with the last Password byte.
    ''' GetData repeats the expression eAdr.LockStatus + 9 inline, so the two must change together.
    ''' </summary>
    Protected Const WRITELENGTH As Integer = eAdr.LockStatus + 9

    ''' <summary>
    ''' Bounds 0 to 142, which is READLENGTH bytes, all zero until SetData or a property setter
    ''' writes them.
    ''' </summary>
    Protected Data(READLENGTH - 1) As Byte

    ''' <summary>
    ''' Replaces the buffer from a reply made of numbers separated by ";". A reply with the wrong
    ''' number of pieces is ignored silently, leaving Data unchanged.
    ''' </summary>
    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim t() As String
        Dim x As Integer
        t = DataString.Split(";")
        ' Requires 144 pieces. The first 143 fill Data, and the last piece, such as the empty text
        ' after a final ";", is not parsed.
        If t.Length = READLENGTH + 1 Then
            For x = 0 To t.Length - 2
                ' Val parses the leading number, so "abc" gives 0. A value outside 0 to 255 makes
                ' the Byte conversion throw, which leaves Data partly updated.
                Data(x) = Val(t(x))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Formats Data as payload strings for WriteCommand. In properties mode it first stamps the
    ''' current time into FDADate and zeroes FDA_ID in Data itself, so those properties change as a
    ''' side effect of each call.
    ''' </summary>
    Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
        Dim ret(Math.Floor(WRITELENGTH / 26) + 1) As String
        Dim x As Integer
        Dim y As Integer

        If m_WriteMode = eWriteMode.WRITE_PROPERTIES Then
            Dim p() As Byte
            ' Seconds since 1999-01-01, divided by 5 and rounded to the nearest step when
            ' converted to UInt32. For example, 1,000,003 seconds is 200000.6, which is stored as
            ' 200001.
            Dim i As UInt32 = DateDiff(DateInterval.Second, New System.DateTime(1999, 1, 1, 0, 0, 0), Now) / 5
            p = BitConverter.GetBytes(i)
            Array.Copy(p, 0, Me.Data, eAdr.FDADate, 4)

            ' The literal 0 is an Integer, so GetBytes returns exactly the 4 bytes the FDA_ID
            ' field needs.
            p = BitConverter.GetBytes(0)
            Array.Copy(p, 0, Me.Data, eAdr.FDA_ID, 4)

            ' Six blocks of up to 26 bytes each. For example, x = 1 yields "0;0068;" followed by
            ' Data(26) to Data(51), each written as three digits and followed by ";".
            For x = 0 To Math.Floor(WRITELENGTH / 26)
                ret(x) = "0;" & Format(ADDRESS + x * 26, "0000") & ";"
                For y = 0 To 25
                    ' Stops at offset 135, so the last block (x = 5, address 172) carries only
                    ' Data(130) to Data(134).
                    If 26 * x + y >= eAdr.LockStatus + 9 Then
                        Exit For
                    End If
                    ret(x) = ret(x) & Format(Data(26 * x + y), "000") & ";"
                Next
            Next
            ' Fills the seventh slot, which pairs with the "TST" entry from WriteCommand.
            ret(x) = "18;"
        Else
            ReDim ret(0)
            ' Address 177 is ADDRESS + 135, the device location of UpdateDate.
            ret(0) = "0;0177;"
            ' Sends the 8 bytes from 135 to 142, which hold UpdateDate and Update_ID, taken
            ' unchanged from the buffer.
            For x = eAdr.LockStatus + 9 To READLENGTH - 1
                ret(0) = ret(0) & Format(Data(x), "000") & ";"
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Fills the text slots with space bytes instead of zeros, so a fresh object writes blank
    ''' padded text and the getters return "" after trimming.
    ''' </summary>
    Public Sub New()
        Me.Description = Space(12)
        Me.ProbeDescription = Space(12)
        Me.UnitHumiString = Space(2)
    End Sub

End Class

''' <summary>
''' Decodes the ";"-separated reply to the "RDSX" command. Each field has a fixed position in Data
''' (0 to 7) and is kept as text, with conversion done only when a property is read.
''' </summary>
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> Class DeviceStatusInfo
    Implements IReadProperty

    ''' <summary>
    ''' Eight slots by default. SetData replaces the whole array, so its length follows the reply.
    ''' </summary>
    Protected Data(7) As String

    ''' <summary>
    ''' Codes start at 1, unlike DeviceProperties.eEndstufe, where 0 means 0–1 V. The Endstufe
    ''' property below compares against these 1-based numbers.
    ''' </summary>
    Public Enum eEndstufe
        Endstufe_1V = 1
        Endstufe_5V = 2
        Endstufe_10V = 3
        Endstufe0_20mA = 4
        Endstufe4_20mA = 5
    End Enum

    <System.ComponentModel.Category("Device")> _
    ReadOnly Property BattVoltage() As Integer
        Get
            ' Val reads the leading number, so "12V" gives 12 and non-numeric text gives 0.
            Dim j As Integer = Val(Data(0))
            Return j
        End Get
    End Property

    <System.ComponentModel.Category("Device")> _
    ReadOnly Property Display() As Boolean
        Get
            ' Only the exact text "1" is True; "01" or " 1" read as False.
            If Data(1) = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Maps codes 1 to 5 to range text. For example, Data(2) = "4" gives "0..20mA". Any other
    ''' value, including the constructor's "?", leaves "?".
    ''' </summary>
    <System.ComponentModel.Category("Device")> _
    ReadOnly Property Endstufe() As String
        Get
            Dim ret As String = "?"
            If Val(Data(2)) = 1 Then ret = "0..1V"
            If Val(Data(2)) = 2 Then ret = "0..5V"
            If Val(Data(2)) = 3 Then ret = "0..10V"
            If Val(Data(2)) = 4 Then ret = "0..20mA"
            If Val(Data(2)) = 5 Then ret = "4..20mA"
            Return ret
        End Get
    End Property

    <System.ComponentModel.Category("Device")> _
    ReadOnly Property EndstufeEnable() As Integer
        Get
            Dim j As Integer = Val(Data(3))
            Return j
        End Get
    End Property

    <System.ComponentModel.Category("Device")> _
    ReadOnly Property Language() As String
        Get
            Return Data(4)
        End Get
    End Property

    <System.ComponentModel.Category("Device")> _
    ReadOnly Property PowerupTime() As Byte
        Get
            ' Val returns a Double that is converted to Byte. Fractions are rounded, and values
            ' outside 0 to 255 throw.
            Return Val(Data(5))
        End Get
    End Property

    <System.ComponentModel.Category("Device")> _
    ReadOnly Property WriteProtect() As Boolean
        Get
            If Data(6) = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    <System.ComponentModel.Category("Device")> _
    ReadOnly Property Password() As String
        Get
            Return Data(7)
        End Get
    End Property

    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            Return "RDSX"
        End Get
    End Property

    ''' <summary>
    ''' Replaces the field array with the split reply.
    ''' </summary>
    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Data = DataString.Split(";")
        ' A short reply is extended to 8 slots, and the new slots are Nothing, which Language and
        ' Password then return. Pieces beyond the eighth are kept but never read.
        If Data.Length < 8 Then ReDim Preserve Data(7)
    End Sub

    ''' <summary>
    ''' Defaults shown before any reply: numeric fields "0" and text fields "?". With these,
    ''' Endstufe reads "?" and both Booleans read False.
    ''' </summary>
    Public Sub New()
        Me.Data(0) = "0"
        Me.Data(1) = "0"
        Me.Data(2) = "?"
        Me.Data(3) = "0"
        Me.Data(4) = "?"
        Me.Data(5) = "0"
        Me.Data(6) = "0"
        Me.Data(7) = "?"
    End Sub


End Class
End Namespace
