' Holds up to 100 acquired points as three parallel 16-bit arrays (raw, adjusted, temperature) and
' turns them into device memory commands and back. For a write, WriteCommand and GetData return
' arrays of equal length: a header carrying Count, then lines storing 25 bytes of each array from
' addresses 678, 878 and 1078. A read handles one array per round: set ReadMode, send ReadCommand,
' then pass the reply to SetData, which fills only the array ReadMode selects.
Imports System.ComponentModel

<Description("AcquiredPoints")> _
Friend Class AcquiredPoints
    Implements IWriteProperty, IReadProperty

    Enum eReadMode
        RawValues
        AdjValues
        TempValues
    End Enum

    ''' <summary>
    ''' Index i in all three arrays is the same point; GetData reads indexes 0 to 99 of each, so
    ''' each array needs at least 100 elements.
    ''' </summary>
    Private m_RawValues() As Short
    Private m_AdjValues() As UShort
    Private m_TempValues() As Short

    Private m_Count As Integer
    Private m_ReadMode As eReadMode

    Public Property RawValues() As Short()
        Get
            Return m_RawValues
        End Get
        Set(ByVal Value As Short())
            m_RawValues = Value
        End Set
    End Property

    Public Property AdjValues() As UShort()
        Get
            Return m_AdjValues
        End Get
        Set(ByVal Value As UShort())
            m_AdjValues = Value
        End Set
    End Property

    Public Property TempValues() As Short()
        Get
            Return m_TempValues
        End Get
        Set(ByVal Value As Short())
            m_TempValues = Value
        End Set
    End Property

    Public Property Count() As Integer
        Get
            Return m_Count
        End Get
        Set(ByVal Value As Integer)
            m_Count = Value
        End Set
    End Property

    Public Property ReadMode() As eReadMode
        Get
            Return m_ReadMode
        End Get
        Set(ByVal Value As eReadMode)
            m_ReadMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Shifts the later entries of all three arrays down one place. The last slot keeps its old
    ''' value, and when Index is Count - 1 or more nothing moves but Count still drops by one.
    ''' </summary>
    Public Sub DeletePoint(ByVal Index As Integer)
        Dim i As Integer

        For i = Index To m_Count - 2
            m_TempValues(i) = m_TempValues(i + 1)
            m_AdjValues(i) = m_AdjValues(i + 1)
            m_RawValues(i) = m_RawValues(i + 1)
        Next

        m_Count -= 1
    End Sub

    Function GetData() As String() Implements IWriteProperty.GetData
        Dim DataReturn(24) As String
        Dim TempData() As Byte
        Dim Temp(599) As Byte

        Dim Counter As Integer
        Dim CountAddress As Integer

        DataReturn(0) = "0;1282;" + Format(m_Count, "0") + ";"

        ' Raw values go to bytes 0-199 of Temp, adjusted values to 200-399 and temperatures to
        ' 400-599, in BitConverter byte order.
        For Counter = 0 To 99
            TempData = BitConverter.GetBytes(m_RawValues(Counter))
            Temp(Counter * 2) = TempData(0)
            Temp(Counter * 2 + 1) = TempData(1)

            TempData = BitConverter.GetBytes(m_AdjValues(Counter))
            Temp(200 + Counter * 2) = TempData(0)
            Temp(201 + Counter * 2) = TempData(1)

            TempData = BitConverter.GetBytes(m_TempValues(Counter))
            Temp(400 + Counter * 2) = TempData(0)
            Temp(401 + Counter * 2) = TempData(1)
        Next

        CountAddress = 678 'Letzte adresse + 2 byte

        Dim i As Integer = 1
        Dim Prozent As Single

        ' Each pass sends 25 bytes, i.e. 12.5 points, of each array until Count is covered. Count
        ' = 30 takes passes reaching 12.5, 25 and 37.5, so i ends at 10. Count = 0 still gets one
        ' pass, and eight passes fill the 25 slots and cover 100 points.
        Do
            DataReturn(i) = "0;" + Format(CountAddress, "0000") + ";"
            DataReturn(i + 1) = "0;" + Format(CountAddress + 200, "0000") + ";"
            DataReturn(i + 2) = "0;" + Format(CountAddress + 400, "0000") + ";"

            Dim Offset As Integer = CountAddress - 678
            For Counter = 0 To 24
                DataReturn(i) += Format(Temp(Offset + Counter), "000") + ";"
                DataReturn(i + 1) += Format(Temp(Offset + Counter + 200), "000") + ";"
                DataReturn(i + 2) += Format(Temp(Offset + Counter + 400), "000") + ";"
            Next

            CountAddress += 25
            i += 3
            Prozent += 12.5

        Loop Until Prozent >= m_Count

        ReDim Preserve DataReturn(i - 1)
        GetData = DataReturn

    End Function


    ''' <summary>
    ''' Repeats GetData's pass count so there is one "EWR" per GetData line, header included.
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            Dim strReturn(24) As String
            Dim Counter As Integer
            Dim i As Integer = 1
            Dim prozent As Single

            Do
                i += 3
                prozent += 12.5
            Loop Until prozent >= m_Count

            ReDim Preserve strReturn(i - 1)

            For Counter = 0 To i - 1
                strReturn(Counter) = "EWR"
            Next

            WriteCommand = strReturn
        End Get
    End Property

    ''' <summary>
    ''' Reads Count * 2 bytes from the selected array's start address; Count = 30 in raw mode gives
    ''' "ERD 0;678;060;".
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property ReadCommand() As String Implements IReadProperty.ReadCommand
        Get
            If m_ReadMode = eReadMode.RawValues Then
                ReadCommand = "ERD 0;678;" & Format(m_Count * 2, "000") & ";"
            End If
            If m_ReadMode = eReadMode.AdjValues Then
                ReadCommand = "ERD 0;878;" & Format(m_Count * 2, "000") & ";"
            End If
            If m_ReadMode = eReadMode.TempValues Then
                ReadCommand = "ERD 0;1078;" & Format(m_Count * 2, "000") & ";"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Takes decimal bytes separated by semicolons, skipping the last field and using at most 200.
    ''' The selected array is reallocated to 100 zeros and only its first Count values are decoded
    ''' from byte pairs, so a short reply leaves zeros.
    ''' </summary>
    Sub SetData(ByRef DataString As String) Implements IReadProperty.SetData
        Dim Data(199) As Byte

        Dim DataStr() As String = DataString.Split(";"c)
        Dim Count As Integer

        For Count = 0 To Math.Min(DataStr.Length - 2, 199)
            Data(Count) = CByte(DataStr(Count))
        Next

        If m_ReadMode = eReadMode.RawValues Then

            ReDim m_RawValues(99)
            For Count = 0 To m_Count - 1
                m_RawValues(Count) = BitConverter.ToInt16(Data, Count * 2)
            Next

        ElseIf m_ReadMode = eReadMode.AdjValues Then

            ReDim m_AdjValues(99)
            For Count = 0 To m_Count - 1
                m_AdjValues(Count) = BitConverter.ToUInt16(Data, Count * 2)
            Next

        ElseIf m_ReadMode = eReadMode.TempValues Then

            ReDim m_TempValues(99)
            For Count = 0 To m_Count - 1
                m_TempValues(Count) = BitConverter.ToInt16(Data, Count * 2)
            Next

        End If
    End Sub
End Class
