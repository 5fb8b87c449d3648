' Stand-in for DVD Profiler and its HTTPJolie plug-in, a host program that is not rebuilt here.
' Automation carries the ProgId that clsProfiler hands to CreateObject; Main serves clsJolie's two
' requests (/version, /select?id=...) on loopback at the port given on the command line. Each
' profile ID it is asked to select is printed.
Imports System.Net
Imports System.Runtime.InteropServices

<ProgId("DVDProfiler.Automation")>
Public Class Automation
    Public Sub SelectProfile(Id As String)
        Console.WriteLine(Id)
    End Sub
End Class

Public Module Program
    Public Sub Main(args As String())
        Dim Listener As New HttpListener
        Listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        Listener.Start()
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Answer As String = GetType(Program).Assembly.GetName().Version.ToString()
            If Context.Request.Url.AbsolutePath = "/select" Then
                Call New Automation().SelectProfile(Context.Request.QueryString("id"))
                Answer = "OK"
            End If
            Using Writer As New IO.StreamWriter(Context.Response.OutputStream)
                Writer.Write(Answer)
            End Using
        Loop
    End Sub
End Module
