' Turns calibration and configuration steps into sequences of DeviceBase reads and writes.
' AdjustTemp and AdjustHumi first write a DeviceAdjust command. They then read the DeviceFDAInfoEx
' record, stamp it with the current time, ID 0, a count and the adjustment points, and write it
' back. RestoreFactoryAdjust follows the same read-modify-write order but only clears the humidity
' count.
Namespace HygroClip
    Public Class Hygroclip
        Inherits DeviceBase

        Sub New()
            ' A blank device ID is used when none is given.
            MyBase.New(" "c)
        End Sub

        Sub New(ByVal DeviceID As Char)
            MyBase.New(DeviceID)
        End Sub

        Sub New(Port As ePortType, PortAddress As String, DeviceID As Char, DeviceAddress As Integer, Slave As Boolean)
            MyBase.New(Port, PortAddress, DeviceID, DeviceAddress, Slave)
        End Sub

        ''' <summary>Adjust Temperature to given value (bei mind. 3K Temperaturunterschied)</summary>
        Sub AdjustTemp(ByVal refValue As Single)
            Dim Prop As New DeviceAdjust
            Prop.Parameter = DeviceAdjust.eAdjParameter.Temp
            Prop.Action = DeviceAdjust.eAdjAction.Adjust
            Prop.RefValue = refValue
            MyBase.Write(Prop, 1000)
            ' Reading the record before changing it keeps its other fields as the device reported
            ' them when it is written back.
            Dim info As New DeviceFDAInfoEx
            Read(info)
            info.TempAdjustDate = Now
            info.TempAdjustID = 0
            info.TempAdjustCount = 1
            ' The array has two slots; only the first gets the reference value and the second
            ' stays 0.
            Dim points(1) As Single
            points(0) = refValue
            info.TempAdjustPoints = points
            MyBase.Write(info)
        End Sub

        ''' <summary>Acquire a humidity point at the given reference value</summary>
        Sub AcquireHumi(ByVal refValue As Single)
            Dim Prop As New DeviceAdjust
            Prop.Parameter = DeviceAdjust.eAdjParameter.Humi
            Prop.Action = DeviceAdjust.eAdjAction.Aquire
            Prop.RefValue = refValue
            MyBase.Write(Prop, 1000)
        End Sub

        ''' <summary>Adjust Humidity by using the result of 10 previously acquired points</summary>
        Sub AdjustHumi()
            AdjustHumi(8000)
        End Sub

        ''' <summary>Adjust Humidity by using the result of 10 previously acquired points</summary>
        Sub AdjustHumi(timeout As Integer)
            Dim Info As New DeviceStatusInfo
            Read(Info)
            ' Nothing is written when the device reports no acquired points.
            If (Info.Aquired > 0) Then
                Dim AcqPoints As New AcquiredPoints
                ' Ten adjustment values are requested whatever the acquired count is.
                AcqPoints.Count = 10
                AcqPoints.ReadMode = Tellavan.AcquiredPoints.eReadMode.AdjValues
                Read(AcqPoints)

                Dim Prop As New DeviceAdjust
                Prop.Parameter = DeviceAdjust.eAdjParameter.Humi
                Prop.Action = DeviceAdjust.eAdjAction.Adjust
                MyBase.Write(Prop, timeout)
                Dim fdaInfo As New DeviceFDAInfoEx
                Read(fdaInfo)
                fdaInfo.HumiAdjustDate = Now
                fdaInfo.HumiAdjustID = 0
                fdaInfo.HumiAdjustCount = Info.Aquired
                Dim points(9) As Single
                ' The copy is capped at ten, so 12 acquired points copy indices 0 to 9, while 3
                ' copy 0 to 2 and leave the rest 0. HumiAdjustCount still stores the full count,
                ' and every value is divided by 100.
                For i = 0 To Math.Min(Info.Aquired - 1, 9)
                    points(i) = AcqPoints.AdjValues(i) / 100
                Next i
                fdaInfo.HumiAdjustPoints = points
                MyBase.Write(fdaInfo)
            End If
        End Sub

        Sub RestoreFactoryAdjust()
            Dim Prop As New DeviceAdjust
            Prop.Parameter = DeviceAdjust.eAdjParameter.Humi
            Prop.Action = DeviceAdjust.eAdjAction.SetFactoryDefaults
            MyBase.Write(Prop, 4000)
            Dim Info As New DeviceFDAInfoEx
            Read(Info)
            Info.HumiAdjustCount = 0
            MyBase.Write(Info)
        End Sub

        Sub SetWriteProtection(ByVal enable As Boolean)
            Dim t As New DeviceTest
            t.Test = DeviceTest.eTest.EnableWriteProtection
            ' "170;" turns write protection on and "000;" turns it off.
            If enable Then t.Parameter = "170;" Else t.Parameter = "000;"
            TestCommand(t)
        End Sub

        Public Overloads Sub Write(ByRef deviceData As IWriteProperty)
            Write(deviceData, 1000)
        End Sub

        Public Overloads Sub Write(ByRef deviceData As IWriteProperty, readTimeout As Integer)
            MyBase.Write(deviceData, readTimeout)
            ' Writing DeviceProperties also stamps PropertyDate with ID 0, and the read and write
            ' use the same timeout. The adjust methods call MyBase.Write directly, so they bypass
            ' this stamping.
            If TypeOf deviceData Is DeviceProperties Then
                'Write PropertyDate
                Dim Info As New DeviceFDAInfoEx
                Read(Info, readTimeout)
                Info.PropertyDate = Now
                Info.PropertyID = 0
                MyBase.Write(Info, readTimeout)
            End If
        End Sub

    End Class
End Namespace
