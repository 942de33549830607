' A short example of calling Tellavan from a program of one's own. It reaches a HygroClip over
' TCP, rewrites its description and reads a measurement:
'   TellavanExample.exe 127.0.0.1:5201 "Store 4"
Module Program

    Sub Main(args As String())
        Dim clip As New HygroClip.Hygroclip(ePortType.TCP, args(0), " "c, 99, False)

        Dim properties As New HygroClip.DeviceProperties
        clip.Read(properties)
        Console.WriteLine("Description: " & properties.Description)

        properties.Description = args(1)
        clip.Write(properties)
        Dim written As New HygroClip.DeviceProperties
        clip.Read(written)
        Console.WriteLine("Description after the write: " & written.Description)

        Dim measurement As New DeviceMeasurement
        clip.Read(measurement)
        Dim probe = measurement.Probe(0)
        Console.WriteLine("Humidity {0} {1}, temperature {2} {3}", probe.Humi, probe.HumiUnit, probe.Temp, probe.TempUnit)
    End Sub

End Module
