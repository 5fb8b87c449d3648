Imports System.ComponentModel
Imports System.Xml.Linq

''' <summary>
''' Reads a collection export in the background: a Collection root with one DVD element a profile.
''' </summary>
Public Class ProData
    Inherits BackgroundWorker

    Public Class TitleID
        Public Property ID As String
        Public Property Title As String
    End Class

    Public Property ProfilerDictionary As New Dictionary(Of String, clsProfile)
    Public Property TitleList As TitleID() = {}

    Public Sub New()
        WorkerReportsProgress = True
    End Sub

    Public Sub Load(FileName As String, Filter As String)
        RunWorkerAsync(FileName)
    End Sub

    Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
        Dim Dvds As List(Of XElement) = XDocument.Load(CStr(e.Argument)).Root.Elements("DVD").ToList()

        For Each Dvd As XElement In Dvds
            Dim Profile As New clsProfile With {.ID = Dvd.Element("ID"), .Title = Dvd.Element("Title"), .ProductionYear = Dvd.Element("ProductionYear")}
            ' Dividers stand between the people and are skipped.
            For Each Person As XElement In Dvd.Elements("Actors").Elements("Actor")
                Profile.Actors.Add(New clsActor With {.FullName = FullName(Person), .BirthYear = Val(Person.@BirthYear)})
            Next
            For Each Person As XElement In Dvd.Elements("Credits").Elements("Credit")
                Profile.Credits.Add(New clsCredit With {.FullName = FullName(Person), .BirthYear = Val(Person.@BirthYear), .CreditSubtype = Person.@CreditSubtype})
            Next
            ProfilerDictionary(Profile.ID) = Profile
            ReportProgress(ProfilerDictionary.Count * 100 \ Dvds.Count)
        Next

        TitleList = ProfilerDictionary.Values.Select(Function(P) New TitleID With {.ID = P.ID, .Title = P.Title}).ToArray()
    End Sub

    ''' <summary>
    ''' The non-empty name parts joined by single spaces, the name the birth-year list is searched with.
    ''' </summary>
    Private Shared Function FullName(Person As XElement) As String
        Dim Parts As String() = {Person.@FirstName, Person.@MiddleName, Person.@LastName}
        Return String.Join(" ", Parts.Where(Function(Part) Not String.IsNullOrEmpty(Part)))
    End Function
End Class
