''' <summary>
''' Carries a progress percentage: the constructors clamp it to 0–100, and the index/max form
''' computes index*100/max, so 3 of 12 gives 25 and max 0 gives 100; the setter does not clamp.
''' </summary>
Public Class ProgressEventArgs
  Inherits System.EventArgs
  '
  Private m_Progress As Single
  Public Property Progress() As Single
    Get
      Return m_Progress
    End Get
    Set(ByVal value As Single)
      m_Progress = value
    End Set
  End Property
  '
  Public Sub New(ByVal progress As Single)
    m_Progress = progress
    If m_Progress < 0 Then
      m_Progress = 0
    End If
    If m_Progress > 100 Then
      m_Progress = 100
    End If
  End Sub
  '
  Public Sub New(ByVal index As Integer, ByVal max As Integer)
    If max = 0 Then
      m_Progress = 100
    Else
      m_Progress = Math.Min(100, (index * 100) / max)
      If m_Progress < 0 Then
        m_Progress = 0
      End If
    End If
  End Sub
End Class
