''' <summary>
''' Extends WebClient so that each WebRequest it creates gets Timeout, in milliseconds, defaulting
''' to 60000. The value is read when each request is built, so a change applies to later requests.
''' </summary>
Public Class WebClient_With_Timeout
    Inherits System.Net.WebClient


    Private m_timeout As Integer
    Public Property Timeout() As Integer
        Get
            Return m_timeout
        End Get
        Set(ByVal value As Integer)
            m_timeout = value
        End Set
    End Property

    Public Sub New()
        m_timeout = 60000 * 1
    End Sub

    Public Sub New(ByVal timeout As Integer)
        m_timeout = timeout
    End Sub

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
        Dim request As System.Net.WebRequest = MyBase.GetWebRequest(address)
        request.Timeout = m_timeout
        Return request
    End Function

End Class
