Imports System.Configuration
Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' The published birth-year list, read from the address in the BirthYearList setting: a JSON array
''' of entries with Name, BirthYears and URL.
''' </summary>
Public Class ByData
    Public Event BirthYearListLoaded(Success As Boolean)

    Friend Address As String = ConfigurationManager.AppSettings("BirthYearList")
    Private m_Entries As New Dictionary(Of String, clsByEntry)

    ''' <summary>
    ''' Starts reading the list; BirthYearListLoaded follows on the caller's thread.
    ''' </summary>
    Public Sub Initialize()
        Dim Client As New WebClient With {.Encoding = Text.Encoding.UTF8}
        AddHandler Client.DownloadStringCompleted, AddressOf ListDownloaded
        ' A relative path is taken beside the program.
        Client.DownloadStringAsync(New Uri(New Uri(AppDomain.CurrentDomain.BaseDirectory), Address))
    End Sub

    Private Sub ListDownloaded(sender As Object, e As DownloadStringCompletedEventArgs)
        Dim Entries As New Dictionary(Of String, clsByEntry)
        Dim Success As Boolean = e.Error Is Nothing

        Try
            If Success Then
                For Each Entry As clsByEntry In JsonConvert.DeserializeObject(Of List(Of clsByEntry))(e.Result)
                    Entries(Entry.Name) = Entry
                Next
            End If
        Catch ex As Exception
            Entries.Clear()
            Success = False
        End Try

        m_Entries = Entries
        CType(sender, WebClient).Dispose()
        RaiseEvent BirthYearListLoaded(Success)
    End Sub

    ''' <summary>
    ''' The entry for that name, Nothing where the list doesn't hold it.
    ''' </summary>
    Public Function GetBirthYears(Name As String) As clsByEntry
        Dim Entry As clsByEntry = Nothing
        m_Entries.TryGetValue(Name, Entry)
        Return Entry
    End Function
End Class
