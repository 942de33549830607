' Describes one device test command: which test to run, the parameter string sent with it, the
' result lines and how long to wait after it, all exposed through ITestCommand. Test and
' TestNumber read and write the same field, so setting either one changes both views.
Namespace HP23

Friend Class DeviceTest : Implements ITestCommand

    ''' <summary>
    ''' These values are the test numbers; 33 to 39 are not assigned. ParseFormula1 and
    ''' ParseFormula2 equal the "40;" and "41;" parameters that HP23FormulaInterpreter.GetData
    ''' appends.
    ''' </summary>
    Public Enum eTest
        Reset = 1
        EraseEeprom = 2
        ReadADCCounts = 3
        ReadADCmV = 4
        SetKey = 5
        ReadADC8Bit = 6
        ReadPort5 = 7
        TestMode = 8
        Probe1VDD = 9
        Probe1VCC = 10
        Probe2VDD = 11
        Probe2VCC = 12
        Backlight = 13
        AkkuCharge = 14
        SetWriteProtection = 15
        Beep = 16
        StromMessen = 17
        SoftwareInit = 18
        Kontrast = 19
        ClearBatch = 20
        RebuildTextIndex = 21
        RTCReadControl = 22
        RTCWriteControl = 23
        SetDAC1 = 24
        SetDAC2 = 25
        SetDAC3 = 26
        SetDAC4 = 27
        SetEndstufe = 28
        SetRelais1 = 29
        SetRelais2 = 30
        SetRelais3 = 31
        SetRelais4 = 32

        ParseFormula1 = 40
        ParseFormula2 = 41
    End Enum

    Private m_TestNumber As eTest
    Private m_Parameter As String
    Private m_TestResult() As String

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property TestDelay() As Integer Implements ITestCommand.TestDelay
        Get
            ' Each check overrides the 400 default. Since the field holds one value, at most one
            ' check matches: EraseEeprom yields 4000 and Reset yields 0.
            TestDelay = 400
            If m_TestNumber = eTest.Reset Then TestDelay = 0
            If m_TestNumber = eTest.EraseEeprom Then TestDelay = 4000
            If m_TestNumber = eTest.StromMessen Then TestDelay = 3000
            If m_TestNumber = eTest.RebuildTextIndex Then TestDelay = 1000
        End Get
    End Property

    Public Property Test() As eTest
        Get
            Return m_TestNumber
        End Get
        Set(ByVal Value As eTest)
            m_TestNumber = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Property TestNumber() As Integer Implements ITestCommand.TestNumber
        Get
            Return m_TestNumber
        End Get
        Set(ByVal Value As Integer)
            ' No range check is made, so any integer is stored, including numbers with no eTest
            ' member.
            m_TestNumber = Value
        End Set
    End Property

    Property Parameter() As String Implements ITestCommand.Parameter
        Get
            Return m_Parameter
        End Get
        Set(ByVal Value As String)
            m_Parameter = Value
        End Set
    End Property

    Property Result() As String() Implements ITestCommand.Result
        Get
            ' Stays Nothing until a caller assigns the result lines.
            Return m_TestResult
        End Get
        Set(ByVal Value As String())
            m_TestResult = Value
        End Set
    End Property

End Class

End Namespace
