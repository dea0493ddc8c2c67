''' <summary>
''' Holds the error message and any captured server reply for failures.
''' </summary>
Public Class Falha
    Public Erro As String
    Public XML As String

End Class
