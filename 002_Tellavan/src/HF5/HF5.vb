Namespace HF5

    ''' <summary>
    ''' Specializes DeviceBase; each of the three constructors hands its arguments to the base
    ''' constructor first and then calls InitProperties.
    ''' </summary>
    Public NotInheritable Class HF5
        Inherits DeviceBase

        Public Sub New()
            ' When no device ID is given, a single space is passed as the ID.
            MyBase.New(" "c)
            InitProperties()
        End Sub

        Public Sub New(ByVal DeviceID As Char)
            MyBase.New(DeviceID)
            InitProperties()
        End Sub

        Public Sub New(ByVal Port As ePortType, ByVal PortAddress As String, ByVal DeviceID As Char, ByVal DeviceAddress As Integer, ByVal Slave As Boolean)
            MyBase.New(Port, PortAddress, DeviceID, DeviceAddress, Slave)
            InitProperties()
        End Sub

        ''' <summary>
        ''' The body is empty, so the constructors set up nothing beyond what DeviceBase does.
        ''' </summary>
        Private Sub InitProperties()
        End Sub

        ''' <summary>
        ''' Sends test EnableWriteProtection through TestCommand. Enabling passes the fixed
        ''' parameter "171;" and disabling passes "000;". Both strings keep the trailing semicolon.
        ''' </summary>
        Public Sub SetWriteProtection(ByVal enable As Boolean)
            Dim Test As New DeviceTest
            Test.Test = DeviceTest.eTest.EnableWriteProtection
            If enable Then
                Test.Parameter = "171;"
            Else
                Test.Parameter = "000;"
            End If
            ' DeviceTest.TestDelay gives this test the default wait of 400, because only Reset,
            ' EraseEeprom and StromMessen have their own values.
            TestCommand(Test)
        End Sub

        ''' <summary>
        ''' Both Write overloads take deviceData ByRef and pass it straight on to DeviceBase.Write,
        ''' adding nothing of their own.
        ''' </summary>
        Public Overloads Sub Write(ByRef deviceData As IWriteProperty)
            MyBase.Write(deviceData)
        End Sub

        Public Overloads Sub Write(ByRef deviceData As IWriteProperty, readTimeout As Integer)
            MyBase.Write(deviceData, readTimeout)
        End Sub

    End Class

End Namespace
