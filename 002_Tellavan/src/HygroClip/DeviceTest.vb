' Describes one test command for the device: the test number, an optional parameter string and the
' result lines, reached through ITestCommand. Test and TestNumber both read and write
' m_TestNumber, so setting either one changes both, and TestDelay is derived from it.
Namespace HygroClip
    <System.ComponentModel.Description("Test")> Friend Class DeviceTest
        Implements ITestCommand
        Enum eTest
            SetTestMode = 0
            Reset = 1
            ReadADC = 3
            ASICTestregister = 4
            InitProperties = 5
            OutputMainClock = 6
            UpdateKontrast = 7
            SetDAC = 8
            ReadHumiCounts = 9
            ReadAllRawValues = 10
            ReadTempCounts = 11
            EnableWriteProtection = 12
            EraseEepromInternal = 13
            ReadKeys = 14
            SetPin = 16
            SetEndstufe = 17
            SleepMode = 18
            SetRingClock = 19
            MeasureQuality = 20
        End Enum
        Friend m_TestNumber As eTest
        <System.ComponentModel.Browsable(False)> ReadOnly Property TestDelay() As Integer Implements ITestCommand.TestDelay
            Get
                ' The delay starts at 400; SetPin and Reset lower it to 0 and MeasureQuality
                ' raises it to 4000.
                TestDelay = 400
                If m_TestNumber = eTest.SetPin Then TestDelay = 0
                If m_TestNumber = eTest.Reset Then TestDelay = 0
                If m_TestNumber = eTest.MeasureQuality Then TestDelay = 4000
            End Get
        End Property
        <System.ComponentModel.Browsable(False)> Property TestNumber() As Integer Implements ITestCommand.TestNumber
            Get
                Return m_TestNumber
            End Get
            Set(ByVal value As Integer)
                ' CType accepts any integer, including 2 or 15, which have no eTest member; such
                ' values keep the default delay of 400.
                m_TestNumber = CType(value, eTest)
            End Set
        End Property
        Public Overridable Property Test() As DeviceTest.eTest
            Get
                Return m_TestNumber
            End Get
            Set(ByVal value As DeviceTest.eTest)
                m_TestNumber = value
            End Set
        End Property
        Private m_Parameter As String
        Property Parameter() As String Implements ITestCommand.Parameter
            Get
                Return m_Parameter
            End Get
            Set(ByVal value As String)
                m_Parameter = value
            End Set
        End Property
        Private m_TestResult() As String
        ''' <summary>
        ''' The array is stored and returned by reference, not copied, and stays Nothing until
        ''' something sets it.
        ''' </summary>
        Property Result() As String() Implements ITestCommand.Result
            Get
                Return m_TestResult
            End Get
            Set(ByVal value() As String)
                m_TestResult = value
            End Set
        End Property
    End Class
End Namespace
