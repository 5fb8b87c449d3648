''' <summary>
''' The DVD Profiler running on this computer, reached through its automation object.
''' </summary>
Friend Class clsProfiler
    Private Const ProgId As String = "DVDProfiler.Automation"

    Public Shared Sub SelectProfile(Id As String)
        Dim Profiler As Object = CreateObject(ProgId)
        Profiler.SelectProfile(Id)
    End Sub
End Class
