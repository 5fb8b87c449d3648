''' <summary>
''' One person of the published birth-year list.
''' </summary>
Public Class clsByEntry
    Public Property Name As String
    ''' <summary>"????" marks an unknown year.</summary>
    Public Property BirthYears As New List(Of String)
    ''' <summary>The posts about this person; the last is the latest.</summary>
    Public Property URL As New List(Of String)
End Class
