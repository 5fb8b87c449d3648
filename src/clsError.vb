''' <summary>
''' Shows an exception's message to the user in an OK-only error box.
''' </summary>
Friend Class clsError
    Public Shared Sub ShowError(ex As Exception)
        MessageBox.Show(ex.Message, "BirthYearMissing", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub
End Class
