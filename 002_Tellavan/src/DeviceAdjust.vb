' Holds one adjustment request (probe, parameter, action, reference value) and hands it to
' IWriteProperty as the command "HCA" plus a single semicolon-terminated data string. WriteCommand
' and GetData each return one-element arrays.
Imports System.ComponentModel

<Description("Adjust")> Friend Class DeviceAdjust : Implements IWriteProperty

    Enum eAdjParameter
        HumiRHS = 0
        Humi = 1
        Temp = 2
        GewichtungFeuchteCounts = 3
        GewichtungFeuchte = 4
        GewichtungTemp = 5
        GewichtungChipTemp = 6
    End Enum

    Enum eAdjAction
        Aquire = 0
        Adjust = 1
        SetFactoryDefaults = 2
        ClearAquired = 3
    End Enum

    Public Property ProbeNumber As Integer

    Public Property Parameter As eAdjParameter

    Public Property Action As eAdjAction

    Public Property RefValue As Single

    Protected Friend Function GetData() As String()
        Dim Data(0) As String
        ' Each field ends with ';', e.g. probe 1, Temp, Adjust, 23.5 gives "1;2;1;23.50;".
        Data(0) = Format(ProbeNumber, "0") & ";"
        Data(0) &= (Format(CInt(Parameter), "0") & ";")
        Data(0) &= (Format(CInt(Action), "0") & ";")
        If Parameter = eAdjParameter.GewichtungFeuchteCounts Then
            ' Count weighting is sent as a rounded four-digit integer, e.g. 12.6 gives "0013".
            Data(0) &= (Format(RefValue, "0000") & ";")
        Else
            Data(0) &= (Format(RefValue, "00.00") & ";")
            ' Format follows the current culture, so a comma decimal separator is turned into a
            ' dot.
            Data(0) = Data(0).Replace(",", ".")
        End If
        Return Data
    End Function

    Private Function IWriteProperty_GetData() As String() Implements IWriteProperty.GetData
        Return GetData()
    End Function

    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            Dim Cmd(0) As String
            Cmd(0) = "HCA"
            Return Cmd
        End Get
    End Property

End Class
