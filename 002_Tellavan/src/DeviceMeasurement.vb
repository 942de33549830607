' Turns the semicolon-separated reply handled by SetData into probe records, relay records and
' five device fields, and exposes them as read-only properties grouped for a property grid and
' COM. SetData scans the tokens and picks a record kind by the leading number: 1 is a full
' 19-field probe that also refreshes the device fields, 2/3 and 4 are 6-field probes mapped into
' the same 19-slot layout, 5 is a 4-field relay and 6 is a 6-field device block. The probe and
' relay arrays grow on demand but never shrink, and each call refills them from index 0 in reply
' order.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<Description("Measurement")> _
<TypeConverter(GetType(ExpandableObjectConverter))> _
Public Class DeviceMeasurement
  Implements IReadProperty
  '
  Dim m_Probes() As ProbeData
  Dim m_Relais() As RelaisData
  '
  '
  Private DeviceData(4) As String
  '
  <Category("Data")> _
  Public ReadOnly Property Probe() As ProbeData()
    Get
      Return m_Probes
    End Get
  End Property
  '
  <Category("Data")> _
  Public ReadOnly Property Relais() As RelaisData()
    Get
      Return m_Relais
    End Get
  End Property
  '
  <Category("Alarm")> _
  Public ReadOnly Property MeasureAlarm() As Boolean
    Get
      ' DeviceData(4) is read as a bit field: bit 0 is the measurement alarm, value 2 the battery
      ' alarm and value 32 the quality alarm, so "35" (32+2+1) sets all three. Val gives 0 for
      ' non-numeric text, which reports no alarm.
      If (CLng(Val(DeviceData(4))) And 1) > 0 Then
        Return (True)
      Else
        Return (False)
      End If
    End Get
  End Property
  <Category("Alarm")> _
  Public ReadOnly Property BatteryAlarm() As Boolean
    Get
      If (CLng(Val(DeviceData(4))) And 2) > 0 Then
        Return (True)
      Else
        Return (False)
      End If
    End Get
  End Property
  <Category("Alarm")> _
  Public ReadOnly Property QualityAlarm() As Boolean
    Get
      If (CLng(Val(DeviceData(4))) And 32) > 0 Then
        Return (True)
      Else
        Return (False)
      End If
    End Get
  End Property
  '
  <Category("Device")> _
  Public ReadOnly Property Typ() As Integer
    Get
      ' Val takes only the leading number of the stored text, so "?" or an empty value yields 0.
      Return CInt(Val(DeviceData(0)))
    End Get
  End Property
  <Category("Device")> _
  Public ReadOnly Property Version() As String
    Get
      Return DeviceData(1)
    End Get
  End Property
  <Category("Device")> _
  Public ReadOnly Property Serialnumber() As String
    Get
      Return DeviceData(2)
    End Get
  End Property
  <Category("Device")> _
  Public ReadOnly Property Description() As String
    Get
      Return DeviceData(3)
    End Get
  End Property
  <Category("Device")> _
  Public ReadOnly Property DeviceAlarm() As Integer
    Get
      Return CInt(Val(DeviceData(4)))
    End Get
  End Property
  '
  '
#Region "IReadProperty"
  ''' <summary>
  ''' Fixed command text exposed through IReadProperty, whose other member is SetData.
  ''' </summary>
  Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
    Get
      Return "RDD"
    End Get
  End Property
  '
  '
  Public Sub ResetData()
    ' Builds a 19-slot record in the ProbeData slot layout; values containing "-.-" make Humi,
    ' Temp and Calc report NaN.
    Dim s(18) As String
    s(0) = "0"
    s(1) = "-.--"
    s(2) = ""
    s(3) = "0"
    s(4) = " "
    '
    s(5) = "-.--"
    s(6) = ""
    s(7) = "0"
    s(8) = " "
    '
    s(9) = ""
    s(10) = "-.--"
    s(11) = ""
    s(12) = "0"
    s(13) = " "
    '
    s(14) = ""
    s(15) = ""
    s(16) = ""
    s(17) = ""
    s(18) = "0"
    ' Only the first probe is reset; other probes, the relays and the device fields keep their
    ' values.
    m_Probes(0).DataString = s
  End Sub
  '
  '
  Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
    ' i walks the tokens, while probe and relais count the records of each kind seen in this call,
    ' so the n-th record overwrites entry n-1. Example: "6;10;1.2;123;Room;0;5;1;0;Door" gives a
    ' device block from tokens 0-5 (i becomes 6), then a relay with value 1, alarm 0 and
    ' description Door (i becomes 10).
    Dim i As Integer = 0
    Dim index As Integer
    Dim probe As Integer = 0
    Dim relais As Integer = 0
    '
    Dim s() As String
    Dim x() As String
    '
    '
    s = DataString.Split(";"c)
    '
    While (i < s.Length)
      ' A type-1 record needs 19 tokens starting at i, which guarantees that s(i + 18) exists; a
      ' truncated record falls through to the skip branch.
      If s.Length >= i + 19 AndAlso Val(s(i)) = 1 Then ' ProbeData S1
        probe += 1
        ' Grows the array by one and creates a ProbeData only when this probe index is new;
        ' existing entries are reused and just receive new data.
        If m_Probes Is Nothing OrElse m_Probes.Length < probe Then
          ReDim Preserve m_Probes(probe - 1)
          m_Probes(probe - 1) = New ProbeData
        End If
        ReDim x(18)
        ' The 19 tokens are copied unchanged, so the reply order must match the ProbeData slot
        ' layout exactly.
        Array.Copy(s, i, x, 0, 19)
        m_Probes(probe - 1).DataString = x
        ' CopyDevice Data to our local
        DeviceData(0) = CStr(m_Probes(probe - 1).ProbeModel)
        DeviceData(1) = m_Probes(probe - 1).ProbeVersion
        DeviceData(2) = m_Probes(probe - 1).ProbeSerialnumber
        DeviceData(3) = m_Probes(probe - 1).ProbeDescription
        ' The alarm bits come straight from the probe's slot 18 token; when several type-1 probes
        ' appear, the last one decides the device fields.
        DeviceData(4) = s(i + 18)
        i += 19
        '
      ElseIf s.Length >= i + 6 AndAlso (Val(s(i)) = 2 Or Val(s(i)) = 3) Then ' ProbeData S2/S3
        probe += 1
        If m_Probes Is Nothing OrElse m_Probes.Length < probe Then
          ReDim Preserve m_Probes(probe - 1)
          m_Probes(probe - 1) = New ProbeData
        End If
        ' Short records start from placeholders: "?" makes numeric getters return 0 and trends
        ' blank, and "-.-" in slots 5 and 10 makes Temp and Calc NaN.
        ReDim x(18)
        For index = 0 To 18
          x(index) = "?"
        Next
        x(5) = "-.-"
        x(10) = "-.-" ' Extended measurement
        x(0) = s(i)         'type
        x(1) = s(i + 1)     'value
        x(2) = s(i + 2)     'unit
        x(3) = s(i + 3)     'alarm
        x(4) = s(i + 4)     'trend
        '
        x(17) = s(i + 5)    'extended measurement type
        ' The alarm token is stored twice, as the humidity alarm in slot 3 and as AlarmByte in
        ' slot 18; the extended measurement type lands in slot 17, which is read back as
        ' ProbeDescription.
        x(18) = s(i + 3)    'alarmbyte
        '
        m_Probes(probe - 1).DataString = x
        i += 6
        '
      ElseIf s.Length >= i + 6 AndAlso Val(s(i)) = 4 Then ' ProbeData S4
        probe += 1
        If m_Probes Is Nothing OrElse m_Probes.Length < probe Then
          ReDim Preserve m_Probes(probe - 1)
          m_Probes(probe - 1) = New ProbeData
        End If
        ReDim x(18)
        For index = 0 To 18
          x(index) = "?"
        Next
        ' Type 4 puts its reading into the temperature slots 5 to 8 instead, with slot 1 set so
        ' that Humi is NaN.
        x(1) = "-.-"  ' relative humidity
        x(10) = "-.-" ' extended measurement
        x(0) = s(i)         'type "4"
        x(5) = s(i + 1)     'value
        x(6) = s(i + 2)     'unit
        x(7) = s(i + 3)     'alarm
        x(8) = s(i + 4)     'trend
        '
        x(17) = s(i + 5)    'extended measurement type
        x(18) = s(i + 3)    'alarmbyte
        '
        m_Probes(probe - 1).DataString = x
        i += 6
        '
      ElseIf s.Length >= i + 4 AndAlso Val(s(i)) = 5 Then ' Relais
        relais += 1
        If m_Relais Is Nothing OrElse m_Relais.Length < relais Then
          ReDim Preserve m_Relais(relais - 1)
          m_Relais(relais - 1) = New RelaisData
        End If
        ReDim x(2)
        For index = 0 To 2
          x(index) = "0"
        Next
        x(0) = s(i + 1) ' value
        x(1) = s(i + 2) ' alarm
        x(2) = s(i + 3) ' description
        '
        m_Relais(relais - 1).DataString = x
        i += 4
        '
      ElseIf s.Length >= i + 6 AndAlso Val(s(i)) = 6 Then ' Device Data
        ' The device block replaces all five device slots exactly as given, without trimming or
        ' checks; a type-1 probe record later in the same reply overrides them again.
        DeviceData(0) = s(i + 1)
        DeviceData(1) = s(i + 2)
        DeviceData(2) = s(i + 3)
        DeviceData(3) = s(i + 4)
        DeviceData(4) = s(i + 5)
        i += 6
        '
      Else
        ' An unknown type, or too few tokens left: skip one token and retry at the next position,
        ' so a bad record never stops the scan.
        i += 1
      End If
    End While
  End Sub

#End Region
  '
  '==================
  '
  <ComVisible(True)> _
  <ClassInterface(ClassInterfaceType.AutoDual)> _
  <TypeConverter(GetType(ExpandableObjectConverter))> _
  Public Class ProbeData
    Public Enum eProbeType
      NO_PROBE = 0
      DIGITAL = 1
      ANALOG = 2
      PRESSURE = 3
      PT100 = 4
    End Enum
    '
    Dim m_DataString(18) As String
    '
    <Category("Device")> _
    Public ReadOnly Property Type() As eProbeType
      Get
        ' Val turns the leading digits into the enum value; the "?" placeholder gives NO_PROBE
        ' (0).
        Return (CInt(Val(m_DataString(0))))
      End Get
    End Property
    '
    <Category("Humi")> _
    Public ReadOnly Property Humi() As Single
      Get
        ' Any text containing "-.-", including "-.--", means no reading and yields NaN.
        If m_DataString(1).IndexOf("-.-") >= 0 Then
          Return (Single.NaN)
        Else
          Return (CSng(Val(m_DataString(1))))
        End If
      End Get
    End Property
    '
    <Category("Humi")> _
    Public ReadOnly Property HumiUnit() As String
      Get
        Return m_DataString(2).Trim
      End Get
    End Property
    <Category("Humi")> _
    Public ReadOnly Property HumiString() As String
      Get
        ' A missing reading prints as "-.--" plus the unit; units containing % get two decimals
        ' and all other units get three.
        If Single.IsNaN(Humi) Then
          Return ("-.--" & HumiUnit)
        Else
          If HumiUnit.IndexOf("%") >= 0 Then
            Return (Format(Humi, "0.00") & HumiUnit)
          Else
            Return (Format(Humi, "0.000") & HumiUnit)
          End If
        End If
      End Get
    End Property
    '
    <Category("Humi")> _
    Public ReadOnly Property HumiAlarm() As Boolean
      Get
        ' And -1 keeps every bit, so any nonzero value, negatives included, counts as an alarm,
        ' while TempAlarm and CalcAlarm need a value above 0.
        If (CLng(Val(m_DataString(3))) And -1) <> 0 Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property
    '
    <Category("Humi")> _
    Public ReadOnly Property HumiTrend() As Char
      Get
        ' Only a trend mark found in "-+=" is returned as a Char; anything else, such as the "?"
        ' placeholder, gives a blank.
        If "-+=".Contains(m_DataString(4)) Then
          Return (m_DataString(4))
        Else
          Return (" "c)
        End If
      End Get
    End Property
    '
    <Category("Temp")> _
    Public ReadOnly Property Temp() As Single
      Get
        If m_DataString(5).IndexOf("-.-") >= 0 Then
          Return (Single.NaN)
        Else
          Return (CSng(Val(m_DataString(5))))
        End If
      End Get
    End Property
    '
    <Category("Temp")> _
    Public ReadOnly Property TempUnit() As String
      Get
        Return m_DataString(6).Trim
      End Get
    End Property
    <Category("Temp")> _
    Public ReadOnly Property TempString() As String
      Get
        If Single.IsNaN(Temp) Then
          Return ("-.--" & TempUnit)
        Else
          Return (Format(Temp, "0.00") & TempUnit)
        End If
      End Get
    End Property
    '
    <Category("Temp")> _
    Public ReadOnly Property TempAlarm() As Boolean
      Get
        If Val(m_DataString(7)) > 0 Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property
    '
    <Category("Temp")> _
    Public ReadOnly Property TempTrend() As Char
      Get
        If "-+=".Contains(m_DataString(8)) Then
          Return (m_DataString(8))
        Else
          Return (" "c)
        End If
      End Get
    End Property
    '
    <Category("Calc")> _
    Public ReadOnly Property CalcType() As String
      Get
        Return m_DataString(9).Trim
      End Get
    End Property
    <Category("Calc")> _
    Public ReadOnly Property Calc() As Single ' Ext Measurement
      Get
        If m_DataString(10).IndexOf("-.-") >= 0 Then
          Return (Single.NaN)
        Else
          Return (CSng(Val(m_DataString(10))))
        End If
      End Get
    End Property
    '
    <Category("Calc")> _
    Public ReadOnly Property CalcUnit() As String
      Get
        Return m_DataString(11).Trim
      End Get
    End Property
    <Category("Temp")> _
    Public ReadOnly Property CalcString() As String
      Get
        If Single.IsNaN(Calc) Then
          Return ("-.--" & CalcUnit)
        Else
          Return (Format(Calc, "0.00") & CalcUnit)
        End If
      End Get
    End Property
    <Category("Calc")> _
    Public ReadOnly Property CalcAlarm() As Boolean
      Get
        If Val(m_DataString(12)) > 0 Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property
    <Category("Calc")> _
    Public ReadOnly Property CalcTrend() As Char
      Get
        If "-+=".Contains(m_DataString(13)) Then
          Return (m_DataString(13))
        Else
          Return (" "c)
        End If
      End Get
    End Property
    '
    <Category("Probe")> _
    Public ReadOnly Property ProbeModel() As Integer
      Get
        Return (CInt(Val(m_DataString(14))))
      End Get
    End Property
    '
    <Category("Probe")> _
    Public ReadOnly Property ProbeVersion() As String
      Get
        Return m_DataString(15).Trim
      End Get
    End Property
    '
    <Category("Probe")> _
    Public ReadOnly Property ProbeSerialnumber() As String
      Get
        Return m_DataString(16).Trim
      End Get
    End Property
    '
    <Category("Probe")> _
    Public ReadOnly Property ProbeDescription() As String
      Get
        Return m_DataString(17).Trim
      End Get
    End Property
    '
    <Category("Probe")> _
    Public ReadOnly Property AlarmByte() As Integer
      Get
        Return (CInt(Val(m_DataString(18))))
      End Get
    End Property
    '
    <Browsable(False)> _
    Public WriteOnly Property DataString() As String()
      Set(ByVal value As String())
        ' Stores the caller's array reference; it needs at least 19 elements because the getters
        ' index up to slot 18.
        m_DataString = value
      End Set
    End Property
    '
    Public Sub New()
      ' A fresh probe reports NaN for all three measurements and 0 or a blank for the other fields
      ' until data is set.
      Dim i As Integer
      For i = 0 To 18
        m_DataString(i) = "?"
      Next
      m_DataString(1) = "-.-"
      m_DataString(5) = "-.-"
      m_DataString(10) = "-.-"
    End Sub
  End Class
  '
  '
  <TypeConverter(GetType(ExpandableObjectConverter))> _
  Public Class RelaisData
    Private m_DataString(2) As String
    '
    <Browsable(False)> _
    Public WriteOnly Property DataString() As String()
      Set(ByVal value As String())
        ' Needs at least 3 elements; SetData always passes exactly three.
        m_DataString = value
      End Set
    End Property
    '
    Public ReadOnly Property Value() As Integer
      Get
        ' The text is converted to Integer implicitly rather than through Val, unlike Alarm.
        Return (m_DataString(0))
      End Get
    End Property
    '
    Public ReadOnly Property Alarm() As Boolean
      Get
        If Val(m_DataString(1)) > 0 Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property
    '
    Public ReadOnly Property Description() As String
      Get
        Return (m_DataString(2))
      End Get
    End Property
  End Class
#Region " New "
  ''' <summary>
  ''' Zero or negative counts leave that array Nothing; the device fields start as "0" and "?", so
  ''' Typ reads 0 and every alarm reads False.
  ''' </summary>
  Public Sub New(ByVal Probes As Integer, ByVal Relais As Integer)
    Dim i As Integer
    '
    If Probes > 0 Then
      ReDim m_Probes(Probes - 1)
      For i = 1 To Probes
        m_Probes(i - 1) = New ProbeData
      Next
    End If
    '
    If Relais > 0 Then
      ReDim m_Relais(Relais - 1)
      For i = 1 To Relais
        m_Relais(i - 1) = New RelaisData
      Next
    End If
    '
    DeviceData(0) = "0"
    DeviceData(1) = "?"
    DeviceData(2) = "?"
    DeviceData(3) = "?"
    DeviceData(4) = "0"
  End Sub
#End Region
  '
  Public Sub New()
    ' Defaults to one probe and no relays.
    Me.New(1, 0)
  End Sub
End Class
