' Holds the reply to the "RDSX" read command as nine semicolon-separated fields and shows each
' field as a typed, read-only property for a property grid. SetData replaces the field array, and
' each getter reads a fixed position, so the order of fields in the reply decides what each
' property shows.
Namespace HygroClip
    <Serializable()> <System.ComponentModel.Description("Status Info")> <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
    Friend Class DeviceStatusInfo
        Implements IReadProperty
        ''' <summary>
        ''' Until SetData runs, the numeric fields read "0" and the language and password fields
        ''' read "?".
        ''' </summary>
        Protected Data() As String = {"0", "0", "0", "0", "0", "0", "?", "0", "?"}
        ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
            Get
                Return "RDSX"
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property Battery() As Integer
            Get
                ' Val reads the leading number, so "85%" gives 85 and a field that is not numeric
                ' gives 0.
                Return Val(Data(0))
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property Quality() As Integer
            Get
                Return Val(Data(1))
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property Aquired() As Integer
            Get
                Return Val(Data(2))
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property Display() As Boolean
            Get
                ' Only a value of exactly 1 counts as True; "0", "2" or text give False.
                If Val(Data(3)) = 1 Then Return True Else Return False
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property Logging() As Boolean
            Get
                If Val(Data(4)) = 1 Then Return True Else Return False
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property PowerupTime() As Byte
            Get
                Return Val(Data(5))
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property Language() As String
            Get
                Return Data(6)
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property WriteProtect() As Boolean
            Get
                If Val(Data(7)) = 1 Then Return True Else Return False
            End Get
        End Property
        <System.ComponentModel.Category("Device")> ReadOnly Property Password() As String
            Get
                Return Data(8)
            End Get
        End Property
        Public Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
            Data = DataString.Split(";")
            If Data.Length < 9 Then
                ' A short reply is padded to nine entries so every getter's index exists; the
                ' added entries are Nothing, which Language or Password then return as they are.
                ReDim Preserve Data(8)
            End If
            ' A leading "X" on the first field is stripped before Battery parses it, so "X85"
            ' becomes "85".
            If Data(0).StartsWith("X") Then
                Data(0) = Data(0).Remove(0, 1)
            End If
        End Sub
    End Class
End Namespace
