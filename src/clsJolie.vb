Imports System.Net

''' <summary>
''' HTTPJolie, the plug-in that serves DVD Profiler over HTTP at the address and port of the settings.
''' </summary>
Friend Class clsJolie
    ''' <summary>
    ''' The plug-in's version, 0.0 when it doesn't answer.
    ''' </summary>
    Public Shared Function Ping() As Version
        Try
            Return New Version(Request("version"))
        Catch ex As Exception
            Return New Version(0, 0)
        End Try
    End Function

    Public Shared Sub SelectProfile(Id As String)
        Request("select?id=" & Uri.EscapeDataString(Id))
    End Sub

    Private Shared Function Request(Query As String) As String
        Using Client As New WebClient
            Return Client.DownloadString($"http://{clsSettings.IpAddress}:{clsSettings.PortNum}/{Query}")
        End Using
    End Function
End Class
