' Shared helpers that write any object to an indented XML file with XmlSerializer, read one back
' into the caller's variable, and return USB port addresses; the private constructor prevents
' instances.
Imports System.Xml
Imports System.Xml.Serialization

Public Class Tools
  Public Shared Sub SaveToXML(ByVal Filename As String, ByRef deviceData As Object)
    Dim x As New XmlSerializer(deviceData.GetType)
    ' Passing Nothing as the encoding makes the writer use UTF-8.
    Dim xtw As New XmlTextWriter(Filename, Nothing)
    '
    xtw.Formatting = Formatting.Indented
    xtw.Indentation = 4
    xtw.IndentChar = " "
    '
    '
    Try
      x.Serialize(xtw, deviceData)
    Finally
      xtw.Close()
    End Try
  End Sub

  Public Shared Sub LoadFromXML(ByVal Filename As String, ByRef deviceData As Object)
    Dim x As XmlSerializer
    Dim xtr As XmlTextReader = Nothing
    '
    Try
      ' The serializer uses the runtime type of the passed object, so that object must not be
      ' Nothing; the result replaces it through ByRef.
      x = New XmlSerializer(deviceData.GetType)
      xtr = New XmlTextReader(Filename)
      xtr.XmlResolver = Nothing
      deviceData = x.Deserialize(xtr)
      '
      xtr.Close()
    Finally
      ' Closes the reader only when an exception skipped the Close above.
      If (Not (xtr Is Nothing)) AndAlso (xtr.ReadState <> System.Xml.ReadState.Closed) Then
        xtr.Close()
      End If
    End Try
  End Sub

  '
  Public Shared Function GetAvailableUSBPorts() As String()
    Return (USB.GetPortAdressses)
    '
  End Function
  '
  Private Sub New()
  End Sub
End Class
