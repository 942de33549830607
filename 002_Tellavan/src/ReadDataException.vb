''' <summary>
''' ApplicationException subtype, constructible with or without a message.
''' </summary>
Public Class ReadDataException
  Inherits ApplicationException
  '
  Public Sub New()
  End Sub
  '
  Public Sub New(ByVal message As String)
    MyBase.New(message)
  End Sub
End Class
