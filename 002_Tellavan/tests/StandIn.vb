''' <summary>
''' Hosts instrument stand-ins for one test and lists them for the USB driver replacement.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private Shared NextLocation As Integer = 1000
    Public ReadOnly Device As Instrument
    Public ReadOnly Port As Integer
    Public ReadOnly Location As Integer

    Public Sub New(kind As String, serial As String)
        Device = New Instrument(kind, serial)
        Port = Device.Listen(0)
        NextLocation += 1
        Location = NextLocation
        Environment.SetEnvironmentVariable("FTD2XX_DEVICES", Location & "=" & Port)
    End Sub

    Public ReadOnly Property TcpAddress As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Device.Stop()
    End Sub
End Class
