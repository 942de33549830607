' Describes one HF5 device test through ITestCommand: which test to run, a parameter string and
' the result strings. Test and TestNumber are two views of the same stored value, and TestDelay is
' derived from it.
Imports System.ComponentModel

Namespace HF5

    Class DeviceTest
        Implements ITestCommand

        ''' <summary>
        ''' Backing value for both Test and TestNumber, so setting either one changes what the other
        ''' and TestDelay return.
        ''' </summary>
        Private m_TestNumber As eTest
        Private m_Parameter As String
        Private m_TestResult() As String


        ''' <summary>
        ''' These numbers are what TestNumber reads and writes, so renumbering a member changes
        ''' which test an integer selects; values such as 8 and 10 have no member here.
        ''' </summary>
        Public Enum eTest As Integer
            Reset = 1
            EraseEeprom = 2
            ReadADC = 3
            SetDAC1 = 4
            SetDAC2 = 5
            InitDAC = 6
            ReadPort3 = 7
            FastCharge = 9
            ProbePower = 11
            TestMode = 12
            Backlight = 13
            EnableWriteProtection = 15
            StromMessen = 17
            SoftwareInit = 18
            Kontrast = 19
            SetEndstufe = 20
        End Enum

        <Browsable(False)> Public ReadOnly Property TestDelay() As Integer Implements ITestCommand.TestDelay
            Get
                ' Every test waits 400 except Reset (0), EraseEeprom (4000) and StromMessen
                ' (3000), whose checks overwrite the default.
                Dim TimeOut As Integer = 400
                If m_TestNumber = eTest.Reset Then TimeOut = 0          'net delay
                If m_TestNumber = eTest.EraseEeprom Then TimeOut = 4000 'longtime
                If m_TestNumber = eTest.StromMessen Then TimeOut = 3000 'longtime
                Return TimeOut
            End Get
        End Property

        Public Property Test() As eTest
            Get
                Return CType(m_TestNumber, eTest)
            End Get
            Set(ByVal value As eTest)
                m_TestNumber = value
            End Set
        End Property

        <Browsable(False)> Public Property TestNumber() As Integer Implements ITestCommand.TestNumber
            Get
                Return m_TestNumber
            End Get
            Set(ByVal value As Integer)
                ' The cast does not validate, so an integer with no matching member, such as 8, is
                ' stored and returned unchanged.
                m_TestNumber = CType(value, eTest)
            End Set
        End Property

        Public Property Parameter() As String Implements ITestCommand.Parameter
            Get
                Return m_Parameter
            End Get
            Set(ByVal value As String)
                m_Parameter = value
            End Set
        End Property

        Public Property Result() As String() Implements ITestCommand.Result
            Get
                Return m_TestResult
            End Get
            Set(ByVal value As String())
                m_TestResult = value
            End Set
        End Property

        Public Sub New()
        End Sub

    End Class

End Namespace
