''' <summary>
''' Contracts for test commands that carry a number, a parameter, result lines and a delay, and for
''' objects that exchange string data through read and write commands.
''' </summary>
Public Interface ITestCommand

	Property TestNumber() As Integer
	Property Parameter() As String
	Property Result() As String()

	ReadOnly Property TestDelay() As System.Int32


End Interface

Public Interface IWriteProperty
	Function GetData() As String()
	ReadOnly Property WriteCommand() As String()

End Interface
Public Interface IReadProperty
	Sub SetData(ByRef DataString As String)
	ReadOnly Property ReadCommand() As String
End Interface
