' Holds the device's 225-byte formula block in a byte array and maps typed properties onto fixed
' offsets in it. SetData fills the array from a hex string read with ReadCommand; that command's
' address and length fields, 2400 and E1, are ADDRESS and LENGTH in hex. For writing, WriteCommand
' and GetData return arrays of equal length whose entries match by index: one or five HWR blocks
' of address-prefixed hex data, then two TST entries with the parameters "40;" and "41;".
' SlaveMode, which HP23.Write sets by reflection before writing, chooses between one whole block
' and 52-byte blocks.
Imports System.Text
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace HP23

<Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
Public Class HP23FormulaInterpreter : Implements IReadProperty, IWriteProperty

    'Length of data
    Protected Const LENGTH As Integer = 225
    'Device address of the first data byte
    Protected Const ADDRESS As Integer = 9216


    ''' <summary>
    ''' Offsets into Data. Each field runs up to the next offset, so Formula1 is 100 bytes, Unit 4,
    ''' Prefix 2, Description 12, and Enable is the single last byte, 224.
    ''' </summary>
    Public Enum eAdr
        Formula1 = 0
        Unit1 = 100
        Prefix1 = 104
        Formula2 = 106
        Unit2 = 206
        Prefix2 = 210
        Description = 212
        Enable = 224
    End Enum


    ''' <summary>
    ''' Sized to LENGTH bytes by the constructor; every property reads and writes it in place.
    ''' </summary>
    Protected Data() As Byte
    Private m_SlaveMode As Boolean

    <CategoryAttribute("Write-Settings"), XmlIgnore()> _
    Friend Property SlaveMode() As Boolean
        Get
            Return m_SlaveMode
        End Get
        Set(ByVal Value As Boolean)
            m_SlaveMode = Value
        End Set
    End Property

    <CategoryAttribute("Formula1")> _
    Public Property Formula1() As String
        Get
            Dim ascii As New ASCIIEncoding
            ' Trim removes the space padding the setter adds, and it also removes any leading
            ' spaces.
            Formula1 = ascii.GetString(Data, eAdr.Formula1, 100).Trim()
        End Get
        Set(ByVal Value As String)
            ' Padding to the width and then copying exactly 100 characters space-fills a shorter
            ' value and cuts a longer one, so a 120-character formula keeps only its first 100. A
            ' Nothing value throws in PadRight, and characters outside ASCII are stored as '?'.
            Value = Value.PadRight(100)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 100, Data, eAdr.Formula1)
        End Set
    End Property

    <CategoryAttribute("Formula1")> _
    Public Property Unit1() As String
        Get
            Dim ascii As New ASCIIEncoding
            Unit1 = ascii.GetString(Data, eAdr.Unit1, 4).Trim()
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(4)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 4, Data, eAdr.Unit1)
        End Set
    End Property

    <CategoryAttribute("Formula1")> _
    Public Property Prefix1() As String
        Get
            Dim ascii As New ASCIIEncoding
            Prefix1 = ascii.GetString(Data, eAdr.Prefix1, 2).Trim()
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(2)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 2, Data, eAdr.Prefix1)
        End Set
    End Property

    <CategoryAttribute("Formula2")> _
    Public Property Formula2() As String
        Get
            Dim ascii As New ASCIIEncoding
            Formula2 = ascii.GetString(Data, eAdr.Formula2, 100).Trim()
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(100)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 100, Data, eAdr.Formula2)
        End Set
    End Property

    <CategoryAttribute("Formula2")> _
    Public Property Unit2() As String
        Get
            Dim ascii As New ASCIIEncoding
            Unit2 = ascii.GetString(Data, eAdr.Unit2, 4).Trim()
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(4)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 4, Data, eAdr.Unit2)
        End Set
    End Property

    <CategoryAttribute("Formula2")> _
    Public Property Prefix2() As String
        Get
            Dim ascii As New ASCIIEncoding
            Prefix2 = ascii.GetString(Data, eAdr.Prefix2, 2).Trim()
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(2)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 2, Data, eAdr.Prefix2)
        End Set
    End Property

    Public Property Description() As String
        Get
            Dim ascii As New ASCIIEncoding
            Description = ascii.GetString(Data, eAdr.Description, 12).Trim()
        End Get
        Set(ByVal Value As String)
            Value = Value.PadRight(12)
            Dim ascii As New ASCIIEncoding
            ascii.GetBytes(Value, 0, 12, Data, eAdr.Description)
        End Set
    End Property

    Public Property Enable() As Boolean
        Get
            ' Only the byte value 1 reads as True; any other value, such as 2 or 255, reads as
            ' False.
            Enable = CBool(IIf(Data(eAdr.Enable) = 1, True, False))
        End Get
        Set(ByVal Value As Boolean)
            Data(eAdr.Enable) = CByte(IIf(Value, 1, 0))
        End Set
    End Property

    Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim n As Integer

        For n = 0 To eAdr.Enable
            ' Each byte takes two hex digits at position n*2, so DataString needs at least 450
            ' characters or Substring throws. For example, "1F" becomes "&H01F", which is 31.
            Data(n) = CByte(Val("&H0" & DataString.Substring(n * 2, 2)))
        Next
    End Sub

    Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            ReadCommand = "HRD 240000E1"
        End Get
    End Property

    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            Dim s() As String
            Dim n As Integer

            ' Outside slave mode there are three entries: one HWR for the whole block and two TST.
            If SlaveMode = False Then
                ReDim s(2)
                s(0) = "HWR"

                'Reboot and wait two seconds
                s(1) = "TST"

                'Show "writing data..."
                s(2) = "TST"
            Else
                'High-speed blocks of 52 data-bytes each
                ReDim s(CInt(Math.Floor(eAdr.Enable / 52) + 2))
                ' With Enable = 224, Floor(224/52) = 4, so entries 0 to 4 are HWR and the array
                ' has 7 entries. After the loop n is 5, so the TST entries land at 5 and 6.
                For n = 0 To CInt(Math.Floor(eAdr.Enable / 52))
                    s(n) = "HWR"
                Next

                'Reboot and wait two seconds
                s(n) = "TST"

                'Show "writing data..."
                s(n + 1) = "TST"
            End If

            Return s
        End Get
    End Property

    Protected Friend Function GetData() As String() Implements Tellavan.IWriteProperty.GetData
        Dim s() As String
        Dim n As Integer
        Dim i As Integer

        If SlaveMode = False Then
            ReDim s(2)

            'Addresse der ersten Zelle
            s(0) = Format(ADDRESS, "X4")
            ' Builds a single entry: "2400" followed by 450 hex digits for bytes 0 to 224. Entries
            ' 1 and 2 are filled below.
            For n = eAdr.Formula1 To eAdr.Enable
                s(0) = s(0) & Format(Data(n), "X2")
            Next
        Else
            'High-speed blocks of 52 data-bytes each
            ReDim s(CInt(Math.Floor(eAdr.Enable / 52) + 2))

            For i = 0 To CInt(Math.Floor(eAdr.Enable / 52))
                ' Block i starts at ADDRESS + i*52, so block 4 starts at 9424, written as "24D0".
                s(i) = Format(ADDRESS + i * 52, "X4")

                For n = 0 To 51
                    ' The last block holds only bytes 208 to 224, which is 17 bytes, because the
                    ' index reaches LENGTH there.
                    If i * 52 + n >= LENGTH Then Exit For
                    s(i) = s(i) & Format(Data(i * 52 + n), "X2")
                Next
            Next
        End If

        'Ankuendigung 
        s(s.Length - 2) = "40;"
        ' In both modes, the last two entries line up with the two TST entries of WriteCommand.
        s(s.Length - 1) = "41;"

        Return s
    End Function

    Public Sub New()
        ' The array is zero-filled, so a new instance reads Enable as False until SetData or a
        ' setter changes it.
        ReDim Data(LENGTH - 1)
    End Sub

End Class

End Namespace
