''' <summary>
''' Carries one progress text from the object raising an event to its handlers; it is read-only
''' after construction.
''' </summary>
Public Class InfoMessageEventArgs
    Inherits EventArgs

    Public Sub New(message As String)
        m_Message = message
    End Sub

    Public ReadOnly Property Message As String
        Get
            Return m_Message
        End Get
    End Property
    Private m_Message As String
End Class
