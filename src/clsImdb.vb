Friend Class clsImdb
    ''' <summary>
    ''' The address of an IMDb search for the person in that title; a year of 0 is left out.
    ''' </summary>
    Public Shared Function GetImdbURL(Title As String, ProdYear As Integer, ActorName As String) As String
        Dim Query As String = If(ProdYear = 0, $"{Title} {ActorName}", $"{Title} {ProdYear} {ActorName}")
        Return "https://www.imdb.com/find/?q=" & Uri.EscapeDataString(Query)
    End Function
End Class
