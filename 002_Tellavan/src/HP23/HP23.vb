Imports System.Threading

Namespace HP23

''' <summary>
''' HygroPalm 23, Handmessgeraet mit einem Anschluss fuer eine Feuchte-/Temperaturmesssonde und einem Anschluss
''' fuer eine analoge Sonde. Genau wie der Vorgaenger kann das Geraet zwei verschiedene Groessen oder Taupunkt/Frostpunkt
''' und relative Feuchte anzeigen. Die Auswahl der beiden Groessen ist ueber die Umrechnungsformeln
''' sehr einfach moeglich. Dies erlaubt die Programmierung des HP23 fuer das Messen von z.B. : absoluter Feuchte [g/m3],
''' spezifischer Feuchte [g/kg], Mischungsverhaeltnis [g/kg], % Enthalpie [kJ/kg] oder % partiellem Dampfdruck [hPA].
''' </summary>
Public NotInheritable Class HP23 : Inherits DeviceBase

    ''' <summary>
    ''' Sets the write protection.
    ''' </summary>
    Sub SetWriteProtection(ByVal enable As Boolean)
        Dim myTest As New DeviceTest

        'Die Ausfuehrung der Testfunktion "SetWriteProtection" bewirkt keine Rueckgabe von Daten.
        myTest.Test = DeviceTest.eTest.SetWriteProtection

        'Schreibschutz aufheben
        If enable Then
            ' The parameter is always three digits followed by ';', and this test returns no data.
            myTest.Parameter = "171;"
        Else
            myTest.Parameter = "000;"
        End If

        'Ausfuehrung der Testfunktion "SetWriteProtection" starten
        Me.TestCommand(myTest)
    End Sub

    ''' <summary>
    ''' This function uses DeviceBase.Write to write data to the device but in addition to our own
    ''' functionality it sets the device time and the property date and time in the device.
    ''' </summary>
    ''' <param name="deviceData">Data to write</param>
    Overloads Sub Write(ByRef deviceData As IWriteProperty)
        ' The default read timeout is 1000 ms.
        Me.Write(deviceData, 1000)
    End Sub

    ''' <summary>
    ''' This function uses DeviceBase.Write to write data to the device but in addition to our own
    ''' functionality it sets the device time and the property date and time in the device.
    ''' </summary>
    ''' <param name="deviceData">Data to write</param>
    ''' <param name="readTimeout">Read timeout in ms</param>
    Overloads Sub Write(ByRef deviceData As IWriteProperty, ByVal readTimeout As Integer)
        Dim pinfo As System.Reflection.PropertyInfo
        Dim devT As DateTime
        Dim statusInfo As DeviceStatusInfo
        Dim propertyFda As DeviceFDAInfoEx
        Dim loggerFda As DeviceFDAInfoEx
        Dim timeFda As DeviceFDAInfoEx

        ' A property named exactly SlaveMode, public or Friend, is matched. It gets the connection's
        ' slave flag before MyBase.Write is called, because block and command layout depend on it.
        For Each pinfo In deviceData.GetType().GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If pinfo.Name = "SlaveMode" Then
                pinfo.SetValue(deviceData, Me.Slave, Nothing)
            End If
        Next

        ' The device clock is read before MyBase.Write replaces it, so Time1Date records the old
        ' device time and Time2Date the host time of the change. Reading it afterwards would
        ' return the newly written time.
        If TypeOf deviceData Is DeviceTimeInfo Then
            statusInfo = New DeviceStatusInfo
            Me.Read(statusInfo, readTimeout)
            devT = statusInfo.DeviceTime
        End If

        'Data
        MyBase.Write(deviceData, readTimeout)

        'Property time 
        If TypeOf deviceData Is HP23Properties Then
            ' The FDA block is read first so that fields not set here keep the values just read.
            ' Only these three data types get a change stamp; any other type gets none.
            propertyFda = New DeviceFDAInfoEx
            Me.Read(propertyFda, readTimeout)
            propertyFda.SlaveMode = Me.Slave

            'HP23Properties_info
            propertyFda.PropertyDate = Now
            propertyFda.PropertyID = 0

            'Propertie date and time
            MyBase.Write(propertyFda, readTimeout)

            'DeviceDataLogger_info
        ElseIf TypeOf deviceData Is DeviceLogSettings Then
            loggerFda = New DeviceFDAInfoEx
            Me.Read(loggerFda, readTimeout)
            loggerFda.SlaveMode = Me.Slave

            loggerFda.RecordingDate = Now
            loggerFda.RecordingID = 0

            'Datenlogger - Grundeinstellungen und Anwenderdaten in Datalogger
            MyBase.Write(loggerFda, readTimeout)

        ElseIf TypeOf deviceData Is DeviceTimeInfo Then
            timeFda = New DeviceFDAInfoEx
            Me.Read(timeFda, readTimeout)
            timeFda.SlaveMode = Me.Slave
            ' devT was captured before the write, so this is the clock value being replaced.
            timeFda.Time1Date = devT
            timeFda.Time1ID = 0
            timeFda.Time2Date = Now
            timeFda.Time2ID = 0
            MyBase.Write(timeFda, readTimeout)

        End If
    End Sub

    ''' <summary>
    ''' Clear a batch in the parameter list.
    ''' </summary>
    ''' <param name="index">Index of the batch between 1 and n</param>
    Sub ClearBatch(ByVal index As Integer)
        Dim myTest As New DeviceTest

        'Clear Data
        myTest.Test = DeviceTest.eTest.ClearBatch
        ' Sent as decimal text plus ';' with no range check, e.g. index 3 gives "3;".
        myTest.Parameter = index & ";"
        Me.TestCommand(myTest)
    End Sub

    ''' <summary>
    ''' Default constructor. Will use ' ' (space) as device ID.
    ''' </summary>
    Sub New()
        MyBase.New(" "c)
    End Sub
    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    ''' <param name="DeviceID">Represents the parameter ID of the serial number, e.g. "TID=" or "SN="</param>
    Sub New(ByVal DeviceID As Char)
        MyBase.New(DeviceID)
    End Sub
    ''' <summary>
    ''' Constructor for usb (PortAddress is not required) or serial device.
    ''' </summary>
    ''' <param name="Port">ePortType.SerialPort or ePortType.USB</param>
    ''' <param name="PortAddress">Serial port name, e.g. "COM1" or "" if Port is ePortType.USB</param>
    ''' <param name="DeviceID">Represents the parameter ID of the serial number, e.g. "TID=" or "SN="</param>
    ''' <param name="DeviceAddress">Serial number of the device or 0 for "first device found"</param>
    ''' <param name="Slave">If true, the device is connected via USB and a slave-cable to a serial port</param>
    Sub New(ByVal Port As ePortType, ByVal PortAddress As String, ByVal DeviceID As Char, ByVal DeviceAddress As Integer, ByVal Slave As Boolean)
        MyBase.New(Port, PortAddress, DeviceID, DeviceAddress, Slave)
    End Sub

End Class
End Namespace
