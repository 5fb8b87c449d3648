''' <summary>
''' One profile of a collection export.
''' </summary>
Public Class clsProfile
    Public Property ID As String
    Public Property Title As String
    Public Property ProductionYear As String
    Public Property Actors As New List(Of clsActor)
    Public Property Credits As New List(Of clsCredit)
End Class

Public Class clsActor
    Public Property FullName As String
    ''' <summary>0 when the profile holds no birth year.</summary>
    Public Property BirthYear As Integer
End Class

Public Class clsCredit
    Inherits clsActor
    Public Property CreditSubtype As String
End Class
