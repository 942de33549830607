' Packs a language record into one ASCII byte image and splits it into device write commands.
' GetData writes 12 bytes of the language name, then each 21-character text, then each
' 10-character text, and returns the image as 26-byte chunks addressed from 512. WriteCommand
' returns one "EWR" per chunk, so both arrays have to stay the same length.
Imports System.ComponentModel

Namespace HF5

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class LanguageData
        Implements IWriteProperty

        <Category("Info")> _
        Private m_Version As String
        <Category("Info")> _
        Private m_Device As String
        <Category("Info")> _
        Private m_Language As String
        <Category("Data")> _
        Private m_Text21() As String
        ''' <summary>
        ''' Holds 25 entries (indices 0 to 24); New gives the 21-character array 16. Both counts
        ''' drive the image length.
        ''' </summary>
        <Category("Data")> _
        Private m_Text10(24) As String


        Public Property Version() As String
            Get
                Return m_Version
            End Get
            Set(ByVal value As String)
                m_Version = value
            End Set
        End Property

        Public Property Device() As String
            Get
                Return m_Device
            End Get
            Set(ByVal value As String)
                m_Device = value
            End Set
        End Property

        Public Property Language() As String
            Get
                Return m_Language
            End Get
            Set(ByVal value As String)
                m_Language = value
            End Set
        End Property

        Public Property Text_21Chars() As String()
            Get
                Return m_Text21
            End Get
            Set(ByVal value As String())
                m_Text21 = value
            End Set
        End Property

        Public Property Text_10Char() As String()
            Get
                Return m_Text10
            End Get
            Set(ByVal value As String())
                m_Text10 = value
            End Set
        End Property

        Public Sub New()
            ReDim m_Text21(15)
        End Sub

        Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
            Dim Ebron(-1) As Byte
            Dim Text21Len As Integer
            Dim Text10Len As Integer
            Dim EbronLen As Integer
            Dim ASC As System.Text.ASCIIEncoding
            Dim AdrCmd(-1) As String
            Dim i As Integer
            Dim j As Integer
            Dim t As String


            Text21Len = m_Text21.Length * 21
            Text10Len = m_Text10.Length * 10
            ' The 11 here, plus ReDim taking an upper bound, leaves exactly the 12 bytes the
            ' language name fills; with 16 and 25 entries the image is 598 bytes.
            EbronLen = Text21Len + Text10Len + 11

            ReDim Preserve Ebron(EbronLen)
            ' For 598 bytes the upper bound is floor(597 / 26) = 22, giving 23 chunks with a full
            ' 26 bytes in the last.
            ReDim AdrCmd(CInt(Math.Floor((Ebron.Length - 1) / 26)))
            ASC = New System.Text.ASCIIEncoding

            t = m_Language.PadRight(21)
            ' Only the first 12 characters of the padded name are written. Characters outside
            ' ASCII become '?'.
            ASC.GetBytes(t, 0, 12, Ebron, 0)

            For i = 0 To m_Text21.Length - 1
                ' Null entries are replaced in the stored array itself, so afterwards they read
                ' back as a single space.
                If m_Text21(i) Is Nothing Then
                    m_Text21(i) = " "
                End If
                t = m_Text21(i).PadRight(21)
                ' GetBytes takes exactly 21 characters, so longer texts are cut off and shorter
                ' ones end in spaces.
                ASC.GetBytes(t, 0, 21, Ebron, 12 + i * 21)
            Next

            For i = 0 To m_Text10.Length - 1

                If m_Text10(i) Is Nothing Then
                    m_Text10(i) = " "
                End If
                t = m_Text10(i).PadRight(10)
                ASC.GetBytes(t, 0, 10, Ebron, m_Text21.Length * 21 + 12 + i * 10)
            Next

            For i = 0 To AdrCmd.Length - 1
                ' Each line reads 0;address;byte;...; with a four-digit address and three decimal
                ' digits per byte. Chunk 1 starts at 0538.
                AdrCmd(i) = "0;" & Format(i * 26 + 512, "0000") & ";"
                For j = 0 To 25
                    If 26 * i + j >= Ebron.Length Then Exit For
                    AdrCmd(i) = AdrCmd(i) & Format(Ebron(26 * i + j), "000") & ";"
                Next
            Next

            Return AdrCmd

        End Function

        Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
            Get
                Dim cmd() As String
                ' This is the same formula as the chunk count in GetData, so each data line gets
                ' its own EWR.
                ReDim cmd(CInt(Math.Floor((m_Text21.Length * 21 + m_Text10.Length * 10 + 11) / 26)))
                For i As Integer = 0 To cmd.Length - 1
                    cmd(i) = "EWR"
                Next
                Return cmd
            End Get
        End Property

    End Class

End Namespace
