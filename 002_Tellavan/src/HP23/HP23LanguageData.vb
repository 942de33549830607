Imports System.Text
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace HP23

<TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
Public Class HP23LanguageData : Implements IWriteProperty

    Protected Const LENGTH As Integer = 2048
    Protected Const ADDRESS As Integer = 1024

    Private m_SlaveMode As Boolean

    <CategoryAttribute("Info")> _
    Private m_Version As String
    <CategoryAttribute("Info")> _
    Private m_Device As String
    <CategoryAttribute("Info")> _
    Private m_Language As String
    <CategoryAttribute("Info")> _
    Private m_LanguageNumber As Integer
    <CategoryAttribute("Data")> _
    Private m_Text21() As String
    <CategoryAttribute("Data")> _
    Private m_Text10() As String

    <CategoryAttribute("Write-Settings"), XmlIgnore()> _
    Friend Property SlaveMode() As Boolean
        Get
            Return m_SlaveMode
        End Get
        Set(ByVal Value As Boolean)
            m_SlaveMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Version of this file
    ''' </summary>
    ''' <value>e.g. "1.0"</value>
    Property Version() As String
        Get
            Return m_Version
        End Get
        Set(ByVal Value As String)
            m_Version = Value
        End Set
    End Property

    ''' <summary>
    ''' The device this file is for
    ''' </summary>
    ''' <value>e.g. "HP23"</value>
    Property Device() As String
        Get
            Return m_Device
        End Get
        Set(ByVal Value As String)
            m_Device = Value
        End Set
    End Property

    ''' <summary>
    ''' The language of this file
    ''' </summary>
    ''' <value>e.g. "German"</value>
    Property Language() As String
        Get
            Return m_Language
        End Get
        Set(ByVal Value As String)
            m_Language = Value
        End Set
    End Property

    ''' <summary>
    ''' One-byte number of the language
    ''' </summary>
    ''' <value>Number between 0 and 3 (0='English', 1='German', 2='French', 3='Spanish')</value>
    Property LanguageNumber() As Integer
        Get
            Return m_LanguageNumber
        End Get
        Set(ByVal Value As Integer)
            ' Values above 3 are stored as 3. The number selects the 2048-byte area in GetData.
            m_LanguageNumber = Math.Min(Value, 3)
        End Set
    End Property

    ''' <summary>
    ''' Texts of 21 characters
    ''' </summary>
    Property Text_21Chars() As String()
        Get
            Return m_Text21
        End Get
        Set(ByVal Value As String())
            m_Text21 = Value
        End Set
    End Property

    ''' <summary>
    ''' Texts of 10 characters
    ''' </summary>
    Property Text_10Char() As String()
        Get
            Return m_Text10
        End Get
        Set(ByVal Value As String())
            m_Text10 = Value
        End Set
    End Property

    ''' <summary>
    ''' Just default creator
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Available
    ''' Reads a file containing 10-character strings (eg. LanDeDef.txt), each separated by a carriage return.
    ''' </summary>
    Public Sub ReadText10FromFile(ByVal FileName As String)
        Dim text10 As New List(Of String)
        ' Encoding.Default is the system ANSI code page. Each line becomes one entry, and an empty
        ' file gives an empty array.
        Dim reader As New System.IO.StreamReader(FileName, System.Text.Encoding.Default)

        'Process each line 
        While reader.Peek >= 0
            text10.Add(reader.ReadLine)
        End While

        'Make an array that can be assigned to the languages object
        Me.m_Text10 = text10.ToArray
        reader.Close()
    End Sub

    ''' <summary>
    ''' Available
    ''' Reads a file containing 21-character strings (e.g. LanDeDia.txt), each separated by carriage returns.
    ''' </summary>
    Public Sub ReadText21FromFile(ByVal FileName As String)
        Dim text21 As New List(Of String)
        Dim reader As New System.IO.StreamReader(FileName, System.Text.Encoding.Default)
        'Process each line 
        While reader.Peek >= 0
            text21.Add(reader.ReadLine)
        End While

        'Make an array that can be assigned to the languages object
        Me.m_Text21 = text21.ToArray()
        reader.Close()
    End Sub

    ''' <summary>
    ''' Returns one string per WriteCommand entry at the same index: the data blocks, then "21;"
    ''' (DeviceTest.RebuildTextIndex) for the closing TST.
    ''' </summary>
    Protected Friend Function GetData() As String()
        Dim data(LENGTH - 1) As Byte
        Dim sb As StringBuilder
        Dim n As Integer
        Dim s() As String
        Dim ascii As New System.Text.ASCIIEncoding
        Dim i As Integer

        'Build the string to write first
        sb = New StringBuilder
        'One line of the 21-character text is worth 13 bytes (with 0x0D at the end)
        sb.Append(Me.m_Text21(0).Trim.PadRight(12) & vbCr)

        'Normally the first item of m_Text21 contains the number of entries but that's undefined for the HP23.
        For i = 1 To Me.m_Text21.Length - 1
            ' Stops at the first Nothing, so later entries are dropped. Entries are trimmed but
            ' not cut to 21 characters.
            If (Me.m_Text21(i) Is Nothing) Then Exit For
            sb.Append(Me.m_Text21(i).Trim & vbCr)
        Next

        ' m_Text10 is read from index 0 and must not be Nothing. An entry longer than ten
        ' characters is not cut.
        For i = 0 To Me.m_Text10.Length - 1
            If (Me.m_Text10(i) Is Nothing) Then Exit For
            sb.Append(Me.m_Text10(i).Trim & vbCr)
        Next

        'Now copy the terminal commands to the byte array
        ascii.GetBytes(sb.ToString(), 0, Math.Min(sb.Length, LENGTH), data, 0)

        ' Text beyond 2048 characters was dropped above and unused bytes stay zero. ASCIIEncoding
        ' turns non-ASCII characters into '?', so one character is one byte.
        If SlaveMode = False Then
            'Die HP23 hat nichts gegen einen Datenblock mit Groesse 2048
            ReDim s(8)

            'Addresse der ersten Zelle
            For i = 0 To s.Length - 2
                ' Eight 256-byte blocks fill one language's 2048 bytes, and each language has its
                ' own area. E.g. LanguageNumber 2 starts at 1024 + 2 * 2048 = 5120 (0x1400), with
                ' blocks from 0x1400 to 0x1B00.
                s(i) = Format(ADDRESS + m_LanguageNumber * LENGTH + i * 256, "X4")
                sb = New StringBuilder
                For n = 0 To 255
                    'Store only ascii-chars
                    sb.Append(Format(data(i * 256 + n), "X2"))
                Next
                s(i) = s(i) & sb.ToString
            Next
        Else
            'Maximum block-size in slave mode 52 bytes
            ReDim s(CInt(Math.Floor(LENGTH / 52) + 1))

            ' Floor(2048 / 52) = 39, so there are 40 blocks and the last holds 2048 - 39 * 52 = 20
            ' bytes. With "21;" this gives 41 strings, the same count as WriteCommand.
            For i = 0 To CInt(Math.Floor(LENGTH / 52))
                s(i) = Format(ADDRESS + m_LanguageNumber * LENGTH + i * 52, "X4")

                For n = 0 To 51
                    If i * 52 + n >= LENGTH Then Exit For
                    s(i) = s(i) & Format(data(i * 52 + n), "X2")
                Next
            Next
        End If

        'Ankuendigung 
        s(s.Length - 1) = "21;"

        Return s
    End Function

    Private Function IWriteProperty_GetData() As String() Implements Tellavan.IWriteProperty.GetData
        Return Me.GetData()
    End Function

    'Schreiben
    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            'Alle Sprachen "löschen"
            Dim s() As String
            Dim i As Integer

            If SlaveMode = False Then
                'TEXTRAM braucht je 2048 Byte, insgesamt 16384
                ReDim s(8)

                ' The eight HWR pair with the eight 256-byte blocks, then TST pairs with "21;".
                For i = 0 To 7
                    s(i) = "HWR"
                Next

                'Danach Automatischer Reorg
                '3ms warten danach (Start der Reorg in der HP23)
                s(8) = "TST"
            Else
                'High-speed blocks of 52 data-bytes each
                ReDim s(CInt(Math.Floor(LENGTH / 52) + 1))
                ' There are 40 HWR for the 52-byte blocks, then TST at index 40 pairs with "21;".
                For i = 0 To CInt(Math.Floor(LENGTH / 52))
                    s(i) = "HWR"
                Next

                'Danach Automatischer Reorg
                '3ms warten danach (Start der Reorg in der HP23)
                s(i) = "TST"
            End If

            Return s
        End Get
    End Property

End Class
End Namespace
