''' <summary>
''' On load, fills the title and version text from the application's assembly information.
''' </summary>
Public Class winAbout
    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        tbTitle.Text = My.Application.Info.Title
        tbVersion.Text = "Version " & My.Application.Info.Version.ToString()
    End Sub
End Class
