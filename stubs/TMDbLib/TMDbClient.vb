' Stand-in for the TMDbLib package, which the registry here does not serve: the client of The Movie
' Database's web service, with only what MainWindow calls. It makes no network call.
Imports System.Threading.Tasks

Namespace Client
    Public Class TMDbClient
        Public Sub New(ApiKey As String)
        End Sub

        Public Function GetConfigAsync() As Task(Of Object)
            Return Task.FromResult(New Object)
        End Function
    End Class
End Namespace
