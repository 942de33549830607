' Holds a six-byte block of output settings and shows it as editable properties. Byte 0 selects
' the data source, and bytes 2-3 and 4-5 hold two signed 16-bit limits. SetData fills the block
' from a larger device buffer and GetData copies it back, so property edits reach that buffer only
' when GetData is called.
Imports System.ComponentModel

Namespace HP23

<Serializable(),TypeConverter(GetType(ExpandableObjectConverter))> _
Public Class OutSettings

    Protected Data(5) As Byte

    <Category("Output")> _
    Public Property Out1Select() As eDataSelect
        Get
            Return Data(0)
        End Get
        Set(ByVal Value As eDataSelect)
            Data(0) = Value
        End Set
    End Property

    <Category("Output")> _
    Public Property Out1Low() As Short
        Get
            Return BitConverter.ToInt16(Data, 2)
        End Get
        Set(ByVal Value As Short)
            ' GetBytes splits the value in the machine's byte order, and the getter's ToInt16 at
            ' the same offset puts it back together the same way.
            Dim v() As Byte = BitConverter.GetBytes(Value)
            Data(2) = v(0)
            Data(3) = v(1)
        End Set
    End Property

    <Category("Output")> _
    Public Property Out1Hi() As Short
        Get
            Return BitConverter.ToInt16(Data, 4)
        End Get
        Set(ByVal Value As Short)
            Dim v() As Byte = BitConverter.GetBytes(Value)
            Data(4) = v(0)
            Data(5) = v(1)
        End Set
    End Property

    ''' <summary>
    ''' Copies all six bytes, so byte 1 passes through unchanged even though no property reads or
    ''' writes it.
    ''' </summary>
    Protected Friend Sub SetData(ByRef DeviceData() As Byte, ByVal StartIndex As Integer)
        For i As Integer = 0 To 5
            Data(i) = DeviceData(StartIndex + i)
        Next i
    End Sub

    Protected Friend Sub GetData(ByRef DeviceData() As Byte, ByVal StartIndex As Integer)
        For i As Integer = 0 To 5
            DeviceData(StartIndex + i) = Data(i)
        Next i
    End Sub

    ''' <summary>
    ''' The enum is Byte-based, so Out1Select returns whatever byte sits at index 0, including
    ''' values that match no name here.
    ''' </summary>
    Public Enum eDataSelect As Byte
        Unused = 0
        Humi1
        Temp1
        Calc1
        Humi2
        Temp2
        Calc2
        Humi3
        Temp3
        Calc3
    End Enum

End Class
End Namespace
