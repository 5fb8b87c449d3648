Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Shared settings for the whole program; Save writes all five to one JSON file and Load reads them
''' back.
''' </summary>
Friend Class clsSettings
    Public Shared Property UseHttpJolie As Boolean
    Public Shared Property UseLocalIP As Boolean
    Public Shared Property GoToPerson As Boolean
    ''' <summary>
    ''' Defaults in effect until Load finds a saved file.
    ''' </summary>
    Public Shared Property IpAddress As String = "127.0.0.1"
    Public Shared Property PortNum As Integer = 8080

    Private Shared ReadOnly Property FileName As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Example Maker", "BirthYearMissing", "Settings.json")

    ''' <summary>
    ''' Reads the saved settings; the defaults stay where nothing is saved yet.
    ''' </summary>
    Public Shared Sub Load()
        If Not IO.File.Exists(FileName) Then Return

        ' Invalid JSON makes Parse throw before any assignment, so every setting keeps its value.
        Dim Saved As JObject = JObject.Parse(IO.File.ReadAllText(FileName))
        UseHttpJolie = Saved.Value(Of Boolean)("UseHttpJolie")
        UseLocalIP = Saved.Value(Of Boolean)("UseLocalIP")
        GoToPerson = Saved.Value(Of Boolean)("GoToPerson")
        IpAddress = Saved.Value(Of String)("IpAddress")
        PortNum = Saved.Value(Of Integer)("PortNum")
    End Sub

    Public Shared Sub Save()
        ' CreateDirectory does nothing when the folder already exists.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FileName))
        ' The anonymous type takes its property names from the fields, the same keys Load reads.
        IO.File.WriteAllText(FileName, JsonConvert.SerializeObject(New With {UseHttpJolie, UseLocalIP, GoToPerson, IpAddress, PortNum}))
    End Sub
End Class
