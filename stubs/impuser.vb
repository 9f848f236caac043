' Stand-in for the Windows log-on to the file server, which Mono does not have:
' a plain sign-in stand-in that contacts no address and signs nobody in.
Public Class impuser

    Public Sub Impersonate(ByVal dominio As String, ByVal utente As String, ByVal password As String)
    End Sub

End Class
