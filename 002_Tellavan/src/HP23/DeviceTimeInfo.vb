Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace HP23

''' <summary>
''' Contains the devices time information
''' </summary>
<Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
Public Class DeviceTimeInfo : Implements IWriteProperty

    Private m_Time As DateTime

    Protected Friend ReadOnly Property WriteCommand() As String() Implements IWriteProperty.WriteCommand
        Get
            Dim s() As String = {"TID"}
            Return s
        End Get
    End Property


    ''' <summary>
    ''' Returns and/or sets the device time.
    ''' </summary>
    Public Property Time() As DateTime
        Get
            Return m_Time
        End Get
        Set(ByVal Value As DateTime)
            m_Time = Value
        End Set
    End Property

    Protected Friend Function GetData() As String()
        ' Returns one string, which pairs with the single TID in WriteCommand. The value is
        ' seconds since 2000-01-01 00:00:00 as ten digits plus ';', e.g. 2000-01-02 00:00:00 gives
        ' 86400 and "0000086400;". A time before 2000 is negative and makes CUInt throw
        ' OverflowException.
        Dim s(0) As String
        Dim t As UInteger

        'Zeit in Sekunden seit 1.1.2000 0:00:00 umrechnen
        t = CUInt(DateDiff(DateInterval.Second, New DateTime(2000, 1, 1, 0, 0, 0), m_Time))
        s(0) = Format(t, "0000000000") & ";"
        Return s
    End Function

    Private Function IWriteProperty_GetData() As String() Implements Tellavan.IWriteProperty.GetData
        Return Me.GetData()
    End Function

    ''' <summary>
    ''' The default time is taken when the object is built, not when it is written, so any delay
    ''' before Write shows up as clock lag.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Standard-Uhrzeit (Zeitpunkt der Erstellung der Klasseninstanz) verwenden
        m_Time = Now
    End Sub
    Public Sub New(ByVal userTime As DateTime)
        MyBase.New()

        'Benutzerdefinierte  Zeit verwenden
        m_Time = userTime
    End Sub

End Class

End Namespace
