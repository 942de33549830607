Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace HP23

    ''' <summary>
    ''' Reads one of eight batches. The batch size comes from StatusInfo, so StatusInfo has to be
    ''' read first.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class DeviceBatchFile
        Implements IReadProperty

        ''' <summary>
        ''' Holds the eight batch sizes that ReadCommand turns into the read length. Assign the
        ''' result of a status read here before building the command; otherwise the default instance
        ''' made in New is used.
        ''' </summary>
        Private m_StatusInfo As DeviceStatusInfo

        ''' <summary>
        ''' Selects the batch slot. ReadCommand writes 0 back into this field when the value is
        ''' above 7.
        ''' </summary>
        Private m_BatchNumber As Integer
        ''' <summary>
        ''' SetData fills this list with one entry per 16-character record. New creates it once and
        ''' SetData only clears it, so a list taken from LoggData stays the live one across reads.
        ''' </summary>
        Private m_LoggData As List(Of LoggEntry)


        Public Property StatusInfo() As DeviceStatusInfo
            Get
                Return m_StatusInfo
            End Get

            Set(ByVal value As DeviceStatusInfo)
                m_StatusInfo = value
            End Set
        End Property

        Public Property BatchNumber() As Integer
            Get
                Return m_BatchNumber
            End Get

            Set(ByVal value As Integer)
                m_BatchNumber = value
            End Set
        End Property


        Public ReadOnly Property LoggData() As List(Of LoggEntry)
            Get
                Return m_LoggData
            End Get
        End Property


        Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
            Get
                Dim Start As String
                Dim Size As String
                Dim StartAdress As Integer


                ' Numbers above 7 fall back to 0, and BatchNumber itself is changed.
                If m_BatchNumber > 7 Then m_BatchNumber = 0

                ' Each batch has a 2000-address slot from 9536. Batch 2 starts at 13536, sent as
                ' "34E0".
                StartAdress = 9536 + m_BatchNumber * 2000
                ' X4 gives four uppercase hex digits, so the lowest slot, 9536, is sent as "2540"
                ' and batch 7 at 23536 as "5BF0".
                Start = "HRD " & Format(StartAdress, "X4")

                ' Read length is the entry count times 8 bytes, so 100 entries give 800, sent as
                ' "0320".
                If m_BatchNumber = 0 Then Size = Format(StatusInfo.BatchSize1 * 8, "X4")
                If m_BatchNumber = 1 Then Size = Format(StatusInfo.BatchSize2 * 8, "X4")
                If m_BatchNumber = 2 Then Size = Format(StatusInfo.BatchSize3 * 8, "X4")
                If m_BatchNumber = 3 Then Size = Format(StatusInfo.BatchSize4 * 8, "X4")
                If m_BatchNumber = 4 Then Size = Format(StatusInfo.BatchSize5 * 8, "X4")
                If m_BatchNumber = 5 Then Size = Format(StatusInfo.BatchSize6 * 8, "X4")
                If m_BatchNumber = 6 Then Size = Format(StatusInfo.BatchSize7 * 8, "X4")
                If m_BatchNumber = 7 Then Size = Format(StatusInfo.BatchSize8 * 8, "X4")

                ' Address and length are joined with no separator, so batch 0 holding 100 entries
                ' gives "HRD 25400320".
                Return Start & Size

            End Get
        End Property


        ''' <summary>
        ''' Index counts hex characters. Two little-endian bytes form a signed value, and -32766
        ''' means no reading. Up to 20000 the scale is hundredths, so 2345 gives 23.45. Past ±20000
        ''' it is tenths from ±200, so 21000 gives 300 and -21000 gives -300.
        ''' </summary>
        Private Function GetValue(ByRef DataString As String, ByVal Index As Integer) As Single

            Dim Data(1) As Byte
            Dim Value As Short

            ' Val of "&H0" plus two hex characters gives 0 to 255 for CByte. The first pair goes
            ' into Data(0), the low byte, so "2909" yields 0929h, which is 2345.
            Data(0) = CByte(Val("&H0" & DataString.Substring(Index, 2)))
            Data(1) = CByte(Val("&H0" & DataString.Substring(Index + 2, 2)))
            Value = BitConverter.ToInt16(Data, 0)


            ' The marker has to be checked before scaling. Otherwise it falls into the branch
            ' below and gives -200 + (-12766 / 10) = -1476.6.
            If Value = -32766 Then
                Return Single.NaN
            End If

            ' The ranges meet without a jump: -20000 gives -200 through the hundredths branch, and
            ' -20010 gives -201 here.
            If Value < -20000 Then
                Return CSng(-200 + (Value + 20000) / 10)
            End If

            If Value <= 20000 Then
                Return CSng((Value / 100))
            End If

            ' Only values above 20000 reach this line, so 20010 gives 201 and the largest Short,
            ' 32767, gives 1476.7.
            Return CSng(200 + (Value - 20000) / 10)

        End Function

        ''' <summary>
        ''' Four little-endian bytes give signed seconds since 2000-01-01.
        ''' </summary>
        Private Function GetTime(ByRef DataString As String, ByVal Index As Integer) As DateTime

            Dim Data(3) As Byte
            Dim Value As Integer

            Data(0) = CByte(Val("&H0" & DataString.Substring(Index, 2)))
            Data(1) = CByte(Val("&H0" & DataString.Substring(Index + 2, 2)))
            Data(2) = CByte(Val("&H0" & DataString.Substring(Index + 4, 2)))
            Data(3) = CByte(Val("&H0" & DataString.Substring(Index + 6, 2)))
            ' The byte order is the same as in GetValue. The first hex pair is the lowest byte, so
            ' "3C000000" gives 60 seconds, one minute past the base.
            Value = BitConverter.ToInt32(Data, 0)

            ' A negative count moves the time before the base. The DateTime has an unspecified
            ' Kind, since no time zone is attached.
            Return New DateTime(2000, 1, 1).AddSeconds(Value)

        End Function


        ''' <summary>
        ''' Each record takes 16 hex characters: 4 bytes of time, then 2 bytes of humidity, then 2
        ''' bytes of temperature. Index starts at 0 and steps by 16.
        ''' </summary>
        Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData

            Dim bData As Byte
            Dim Time As DateTime
            Dim Values(2) As Single
            Dim Index As Integer

            'Format: UTC(4Byte)Humi(2Byte)Temp(2Byte)...

            m_LoggData.Clear()

            ' Length / 16 divides as Double, so 32 characters run the loop for i = 0 and 1. The
            ' loop variable is unused, and Index, which starts at 0, carries the position instead.
            For i As Integer = 0 To DataString.Length / (8 + 4 + 4) - 1

                ' Within a record, the time starts at character 0, humidity at 8 and temperature
                ' at 12.
                Time = GetTime(DataString, Index)
                Values(0) = GetValue(DataString, Index + 8)
                Values(1) = GetValue(DataString, Index + 12)
                Index = Index + 16

                ' LoggEntry takes humidity before temperature, the same order as the fields in the
                ' record.
                m_LoggData.Add(New LoggEntry(Time, Values(0), Values(1)))

            Next

        End Sub

        ''' <summary>
        ''' Holds one decoded record. A NaN in Humi or Temp is the missing-reading marker passed on
        ''' from GetValue.
        ''' </summary>
        Public Class LoggEntry


            Private m_Time As Date
            Private m_Humi As Single
            Private m_Temp As Single

            Public Property Time() As Date
                Get
                    Return m_Time
                End Get
                Set(ByVal value As Date)
                    m_Time = value
                End Set
            End Property

            Public Property Humi() As Single
                Get
                    Return m_Humi
                End Get
                Set(ByVal value As Single)
                    m_Humi = value
                End Set
            End Property

            Public Property Temp() As Single
                Get
                    Return m_Temp
                End Get
                Set(ByVal value As Single)
                    m_Temp = value
                End Set
            End Property

            Public Sub New(ByVal Time As Date, ByVal Humi As Single, ByVal Temp As Single)
                m_Time = Time
                m_Humi = Humi
                m_Temp = Temp
            End Sub

        End Class


        ''' <summary>
        ''' StatusInfo gets a default instance here because ReadCommand reads it.
        ''' </summary>
        Public Sub New()
            ' The list is created only here. SetData refills it in place rather than replacing it.
            m_LoggData = New List(Of LoggEntry)
            m_StatusInfo = New DeviceStatusInfo
        End Sub


    End Class


    ''' <summary>
    ''' A 192-byte image read from address 512. Eight batch names of 20 bytes each fill offsets 32
    ''' to 191.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class DeviceBatchNames
        Implements IReadProperty, IWriteProperty

        ''' <summary>
        ''' Chooses between one long write and several 52-byte writes in both WriteCommand and
        ''' GetData. XmlIgnore keeps it out of XML serialization, and as a Friend property it can
        ''' only be set from inside the assembly.
        ''' </summary>
        Private m_SlaveMode As Boolean

        Protected Const LENGTH As Integer = 192
        ''' <summary>
        ''' Holds the whole 192-byte image. Offsets 0 to 31 have no property, yet SetData still
        ''' fills them and GetData sends offset 31 back together with the names.
        ''' </summary>
        Protected Data(LENGTH - 1) As Byte
        ''' <summary>
        ''' This is the device address of Data(0), so offset k lies at 512 + k and offset 31 is at
        ''' 543, or 21F.
        ''' </summary>
        Protected Const ADDRESS As Integer = 512

        <XmlIgnore()> <Category("Write-Settings")> _
        Friend Property SlaveMode() As Boolean
            Get
                Return m_SlaveMode
            End Get
            Set(ByVal value As Boolean)
                m_SlaveMode = value
            End Set
        End Property

        ''' <summary>
        ''' Each BatchNameN property works on a fixed 20-byte field at offset 32 + 20 * (N - 1), so
        ''' BatchName8 covers offsets 172 to 191, the last bytes of Data.
        ''' </summary>
        <Category("Batch")> _
        Public Property BatchName1() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                ' Trailing padding is trimmed on read. On write, names are padded or cut to 20
                ' characters, non-ASCII becomes "?", and Nothing throws.
                Result = ASC.GetString(Data, 32, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 32)
            End Set
        End Property


        <Category("Batch")> _
        Public Property BatchName2() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                Result = ASC.GetString(Data, 52, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 52)
            End Set
        End Property


        <Category("Batch")> _
        Public Property BatchName3() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                Result = ASC.GetString(Data, 72, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 72)
            End Set
        End Property


        <Category("Batch")> _
        Public Property BatchName4() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                Result = ASC.GetString(Data, 92, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 92)
            End Set
        End Property


        <Category("Batch")> _
        Public Property BatchName5() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                Result = ASC.GetString(Data, 112, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 112)
            End Set
        End Property


        <Category("Batch")> _
        Public Property BatchName6() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                Result = ASC.GetString(Data, 132, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 132)
            End Set
        End Property


        <Category("Batch")> _
        Public Property BatchName7() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                Result = ASC.GetString(Data, 152, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 152)
            End Set
        End Property


        <Category("Batch")> _
        Public Property BatchName8() As String
            Get
                Dim ASC As System.Text.ASCIIEncoding
                Dim Result As String
                ASC = New System.Text.ASCIIEncoding
                Result = ASC.GetString(Data, 172, 20).Trim
                Return Result
            End Get

            Set(ByVal value As String)
                Dim ASC As System.Text.ASCIIEncoding
                ASC = New System.Text.ASCIIEncoding
                value = value.PadRight(20)
                ASC.GetBytes(value, 0, 20, Data, 172)
            End Set
        End Property

        Protected Friend ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
            Get
                ' Gives "HRD 020000C0".
                Return "HRD " & Format(ADDRESS, "X4") & Format(LENGTH, "X4")
            End Get
        End Property

        Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
            Get
                ' In each mode this array has as many entries as GetData returns: 2 without slave
                ' mode and 5 with it. In both cases the last entry is TST, matching the "18;" that
                ' GetData puts last.
                Dim cmd(0) As String
                If SlaveMode = False Then
                    ReDim cmd(1)
                    cmd(0) = "HWR"
                    cmd(1) = "TST"
                Else
                    '' We'll writing 161 bytes divided by 52 = 3.09 + 1(Save) + 1(Name text)
                    Dim i As Integer
                    ' Floor(161 / 52) is 3, so ReDim cmd(4) gives five entries, indices 0 to 4.
                    ReDim cmd(CInt(Math.Floor(161 / 52) + 1))
                    For i = 0 To CInt(Math.Floor(161 / 52))
                        ' After this loop i is one past its last value, 4, so the next line fills
                        ' the final entry.
                        cmd(i) = "HWR"
                    Next
                    cmd(i) = "TST"
                End If
                Return cmd
            End Get
        End Property

        Protected Friend Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
            ' Hex pair i becomes Data(i). Characters beyond the first 384 are ignored.
            For i As Integer = 0 To LENGTH - 1
                ' DataString needs at least 384 hex characters.
                Data(i) = CByte(Val("&H0" & DataString.Substring(i * 2, 2)))
            Next
        End Sub

        Protected Friend Function GetData() As String() Implements IWriteProperty.GetData
            Dim cmd() As String
            Dim chunkAddress As Integer
            Dim chunkLength As Integer
            ReDim cmd(0)
            If SlaveMode = False Then
                ReDim cmd(1)
                ' 21F is 543, which is 512 plus 31. Bytes 31 to 191, 161 bytes in all, go in one
                ' command.
                cmd(0) = "021F"
                ' Each byte adds two hex digits, so this entry ends up 4 + 161 * 2 = 326
                ' characters long.
                For j As Integer = 31 To LENGTH - 1
                    cmd(0) = cmd(0) & Format(Data(j), "X2")
                Next
            Else
                ' The same 161 bytes are split into 52-byte chunks at 021F, 0253, 0287 and 02BB.
                ' The last chunk holds 5 bytes.
                chunkAddress = 511 + 32  ''Name begins at address 32
                ' chunkLength counts offsets 31 to 191, which is 161 bytes. The chunkAddress of
                ' 543 above is the device address of offset 31.
                chunkLength = LENGTH - 31

                ' Floor(161 / 52) + 1 is 4, so cmd gets five entries: four data chunks plus the
                ' final slot for the TST parameter.
                ReDim cmd(CInt(Math.Floor(chunkLength / 52)) + 1)

                For i As Integer = 0 To CInt(Math.Floor(chunkLength / 52))
                    cmd(i) = Format(chunkAddress + i * 52, "X4")
                    For j As Integer = 0 To 51
                        ' Stops the last chunk at the end of the image. For i = 3 the offsets run
                        ' from 187 to 191, and then 156 + 5 reaches 161.
                        If 52 * i + j >= chunkLength Then Exit For
                        ' The offset sent is 31 + 52 * i + j, so chunk 1 begins with Data(83),
                        ' whose device address 595 is the "0253" written at the start of that
                        ' entry.
                        cmd(i) = cmd(i) & Format(Data(52 * i + j + 31), "X2")
                    Next
                Next
            End If
            ' The last entry is always the TST parameter, which matches the last WriteCommand.
            cmd(cmd.Length - 1) = "18;"
            Return cmd
        End Function

        Public Sub New()
        End Sub

        ''' <summary>
        ''' An Index outside 0 to 7 returns Nothing.
        ''' </summary>
        Public Function GetBatchName(ByVal Index As Integer) As String
            ' Index 0 maps to BatchName1, so the property numbers are always one higher than the
            ' index.
            If Index = 0 Then Return BatchName1
            If Index = 1 Then Return BatchName2
            If Index = 2 Then Return BatchName3
            If Index = 3 Then Return BatchName4
            If Index = 4 Then Return BatchName5
            If Index = 5 Then Return BatchName6
            If Index = 6 Then Return BatchName7
            If Index = 7 Then Return BatchName8
        End Function

    End Class

End Namespace
