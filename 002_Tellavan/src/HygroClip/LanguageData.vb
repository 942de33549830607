' Packs a language name and two text tables into one byte image and splits it into records for the
' "EWR" write command. GetData places 12 bytes of language name first, then each 21-character
' text, then each 10-character text. It emits records of up to 26 bytes as "1;", a three-digit
' offset and ";"-terminated three-digit byte values. WriteCommand returns one "EWR" per record and
' sizes its array from the same byte total.
Namespace HygroClip
    <Serializable(), System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
    Public Class LanguageData
        Implements IWriteProperty

        <System.ComponentModel.Category("Info")> Private m_Version As String
        Public Property Version() As String
            Get
                Return m_Version
            End Get
            Set(ByVal value As String)
                m_Version = value
            End Set
        End Property

        <System.ComponentModel.Category("Info")> Private m_Device As String
        Public Property Device() As String
            Get
                Return m_Device
            End Get
            Set(ByVal value As String)
                m_Device = value
            End Set
        End Property

        <System.ComponentModel.Category("Info")> Private m_Language As String
        Public Property Language() As String
            Get
                Return m_Language
            End Get
            Set(ByVal value As String)
                m_Language = value
            End Set
        End Property


        <System.ComponentModel.Category("Data")> Private m_Text21() As String
        Public Property Text_21Chars() As String()
            Get
                Return m_Text21
            End Get
            Set(ByVal value() As String)
                m_Text21 = value
            End Set
        End Property

        <System.ComponentModel.Category("Data")> Private m_Text10() As String
        Public Property Text_10Char() As String()
            Get
                Return m_Text10
            End Get
            Set(ByVal value() As String)
                m_Text10 = value
            End Set
        End Property

        Sub New()
            ' ReDim takes the upper bound, so the defaults give 26 ten-character and 17
            ' twenty-one-character entries.
            ReDim m_Text10(25)
            ReDim m_Text21(16)
        End Sub

        ' used to generate the data subrecord(s) of the "EWR" opcode
        ' for example: "1;000;049;078;069..."
        Protected Friend Function GetData() As String()
            ' The upper bound is the total length minus one; by default 12 + 17*21 + 26*10 = 629
            ' bytes.
            Dim bytearray(m_Text21.Length * 21 + m_Text10.Length * 10 + 11) As Byte
            ' Floor(629 / 26) = 24 gives 25 records, and the last one carries 5 bytes starting at
            ' offset 624.
            Dim records(Math.Floor((bytearray.Length) / 26)) As String
            Dim tmp As String
            Dim x, y As Integer
            Dim ascii As New System.Text.ASCIIEncoding
            ' Padding guarantees 12 characters to copy; a longer name is cut to its first 12.
            tmp = m_Language.PadRight(12)
            ascii.GetBytes(tmp, 0, 12, bytearray, 0)
            For x = 0 To m_Text21.Length - 1
                ' Nothing entries are replaced in the stored array itself, so calling GetData
                ' changes what the text properties return.
                If m_Text21(x) Is Nothing Then m_Text21(x) = " "
                ' Texts longer than 21 are cut by the count passed to GetBytes, and ASCIIEncoding
                ' turns characters outside ASCII into "?".
                tmp = m_Text21(x).PadRight(21)
                ascii.GetBytes(tmp, 0, 21, bytearray, 12 + x * 21)
            Next
            For x = 0 To m_Text10.Length - 1
                If m_Text10(x) Is Nothing Then m_Text10(x) = " "
                tmp = m_Text10(x).PadRight(10)
                ' Ten-character texts start after the name and all 21-character texts, which by
                ' default is offset 369 + x*10.
                ascii.GetBytes(tmp, 0, 10, bytearray, m_Text21.Length * 21 + 12 + x * 10)
            Next

            For x = 0 To records.Length - 1
                ' Record 1, for example, starts "1;026;" and then lists bytes 26 to 51 as
                ' three-digit decimals.
                records(x) = "1;" & Format(x * 26, "000") & ";"
                For y = 0 To 25
                    ' This stops the final partial record at the end of the byte image.
                    If x * 26 + y >= bytearray.Length Then Exit For
                    records(x) &= Format(bytearray(x * 26 + y), "000") & ";"
                Next
            Next
            Return records
        End Function
        Private Function IWriteProperty_GetData() As String() Implements IWriteProperty.GetData
            Return GetData()
        End Function

        Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
            Get
                ' The default sizes give Floor(628 / 26) = 24, so there are 25 "EWR" entries, one
                ' for each record GetData produces.
                Dim array(Math.Floor((m_Text21.Length * 21 + m_Text10.Length * 10 + 11) / 26)) As String
                For x As Integer = 0 To array.Length - 1
                    array(x) = "EWR"
                Next
                Return array
            End Get
        End Property

     End Class
End Namespace
