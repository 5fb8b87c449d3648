Imports Xunit

' The tests share clsSettings and the console, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AppTests
    <Fact>
    Public Sub SettingsSavedAreLoadedBack()
        clsSettings.UseHttpJolie = True
        clsSettings.IpAddress = "192.168.1.20"
        clsSettings.PortNum = 8123
        clsSettings.Save()

        ' Other values here prove the asserts below come from the saved file, not from memory.
        clsSettings.UseHttpJolie = False
        clsSettings.IpAddress = "127.0.0.1"
        clsSettings.PortNum = 1
        clsSettings.Load()

        Assert.True(clsSettings.UseHttpJolie)
        Assert.Equal("192.168.1.20", clsSettings.IpAddress)
        Assert.Equal(8123, clsSettings.PortNum)
    End Sub

    <Fact>
    Public Sub ImdbSearchHoldsTitleYearAndName()
        ' A year of 0 drops out of the query; EscapeDataString writes each space as %20.
        Assert.Equal("https://www.imdb.com/find/?q=Alien%201979%20John%20Hurt", clsImdb.GetImdbURL("Alien", 1979, "John Hurt"))
        Assert.Equal("https://www.imdb.com/find/?q=Alien%20John%20Hurt", clsImdb.GetImdbURL("Alien", 0, "John Hurt"))
    End Sub

    <Fact>
    Public Sub JolieAnswersWithItsVersionAndSelects()
        Dim Output As New IO.StringWriter
        ' Program.Main prints each selected ID, so the captured console shows the selection.
        Console.SetOut(Output)
        Task.Run(Sub() Profiler.Program.Main({"47811"}))
        clsSettings.IpAddress = "127.0.0.1"
        clsSettings.PortNum = 47811

        ' The stand-in starts listening on its own thread.
        Dim Version As Version = GetType(Profiler.Automation).Assembly.GetName().Version
        ' Ping gives 0.0 until the listener answers, so it is polled for up to five seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() clsJolie.Ping() = Version, 5000))
        clsJolie.SelectProfile("012345 6.1")
        Assert.Contains("012345 6.1", Output.ToString())

        ' Nothing listens on 47812, so Request throws and Ping returns 0.0.
        clsSettings.PortNum = 47812
        Assert.Equal(New Version(0, 0), clsJolie.Ping())
    End Sub

    <Fact>
    Public Sub ProfilerSelectsThroughItsAutomationObject()
        Dim Output As New IO.StringWriter
        Console.SetOut(Output)
        ' CreateObject finds the class by its ProgId in the COM registration, then calls
        ' SelectProfile late-bound.
        clsProfiler.SelectProfile("987654.2")
        Assert.Contains("987654.2", Output.ToString())
    End Sub
End Class
