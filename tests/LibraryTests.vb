Imports System.ComponentModel
Imports BirthYear
Imports ProfilerData
Imports Xunit

Public Class LibraryTests
    ' Without a window's context, progress and completion reach the handlers on pool threads in any order.
    Private Shared Async Function LoadCollection(FileName As String, Progress As Concurrent.ConcurrentQueue(Of Integer)) As Task(Of ProData)
        Dim Data As New ProData()
        ' Turns the worker's completion event into an awaitable task; its result is True only when
        ' OnDoWork threw nothing.
        Dim Done As New TaskCompletionSource(Of Boolean)
        ' The concurrent queue takes percentages from whichever pool thread raises the event.
        AddHandler Data.ProgressChanged, Sub(sender, e) Progress.Enqueue(e.ProgressPercentage)
        AddHandler Data.RunWorkerCompleted, Sub(sender, e) Done.SetResult(e.Error Is Nothing)
        Data.Load(FileName, "")
        Await Done.Task
        Return Data
    End Function

    <Fact>
    Public Async Function CollectionExportIsRead() As Task
        Dim FileName As String = IO.Path.GetTempFileName()
        ' Dividers among Actors and Credits check that only Actor and Credit elements are read; an
        ' empty MiddleName checks that FullName skips blank parts.
        Call <Collection>
                 <DVD><ID>111.1</ID><Title>First</Title><ProductionYear>1999</ProductionYear>
                     <Actors>
                         <Actor FirstName="John" MiddleName="" LastName="Smith" BirthYear="0" Role="Cop"/>
                         <Divider Caption="Episode 2" Type="Episode"/>
                         <Actor FirstName="Mary" MiddleName="Ann" LastName="Jones" BirthYear="1971"/>
                     </Actors>
                     <Credits>
                         <Divider Caption="Crew" Type="Divider"/>
                         <Credit FirstName="Peter" MiddleName="" LastName="Brown" BirthYear="0" CreditType="Direction" CreditSubtype="Director"/>
                     </Credits>
                 </DVD>
                 <DVD><ID>222.2</ID><Title>Second</Title><ProductionYear></ProductionYear><Actors/><Credits/></DVD>
             </Collection>.Save(FileName)
        Dim Progress As New Concurrent.ConcurrentQueue(Of Integer)

        Dim Data As ProData = Await LoadCollection(FileName, Progress)

        ' Keys come out in the order the DVD elements were added.
        Assert.Equal({"111.1", "222.2"}, Data.ProfilerDictionary.Keys)
        Dim Profile As clsProfile = Data.ProfilerDictionary("111.1")
        Assert.Equal({"John Smith", "Mary Ann Jones"}, Profile.Actors.Select(Function(A) A.FullName))
        ' Val turns the BirthYear attribute text into a number, so "0" gives 0 and "1971" gives
        ' 1971.
        Assert.Equal({0, 1971}, Profile.Actors.Select(Function(A) A.BirthYear))
        Assert.Equal("Peter Brown", Profile.Credits.Single().FullName)
        Assert.Equal("Director", Profile.Credits.Single().CreditSubtype)
        ' The second DVD, with an empty year and no people, still becomes a profile, second in
        ' TitleList.
        Assert.Equal("Second", Data.TitleList(1).Title)
        ' After the last DVD, progress is 2 * 100 \ 2 = 100, but it may arrive after completion,
        ' so it is awaited.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Progress.Contains(100), 5000))
    End Function

    <Fact>
    Public Async Function FileThatIsNoExportGivesEmptyDictionary() As Task
        Dim FileName As String = IO.Path.GetTempFileName()
        ' Text that isn't XML makes XDocument.Load throw inside OnDoWork; the worker passes it on
        ' as e.Error, so the load ends with nothing added.
        IO.File.WriteAllText(FileName, "no export")

        Dim Data As ProData = Await LoadCollection(FileName, New Concurrent.ConcurrentQueue(Of Integer))

        Assert.Empty(Data.ProfilerDictionary)
    End Function

    Private Shared Async Function LoadList(Address As String) As Task(Of Tuple(Of ByData, Boolean))
        ' Address is Friend, so the test points the list at a temp file before Initialize;
        ' combining an absolute path with the base Uri keeps the absolute path.
        Dim List As New ByData With {.Address = Address}
        Dim Done As New TaskCompletionSource(Of Boolean)
        ' ListDownloaded raises the event once, on success or failure, so SetResult runs once.
        AddHandler List.BirthYearListLoaded, Sub(Success) Done.SetResult(Success)
        List.Initialize()
        Return Tuple.Create(List, Await Done.Task)
    End Function

    <Fact>
    Public Async Function BirthYearListIsRead() As Task
        Dim FileName As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(FileName, "[{""Name"":""John Smith"",""BirthYears"":[""1950"",""????""],""URL"":[""http://a/1"",""http://a/2""]}]")

        Dim Loaded = Await LoadList(FileName)

        Assert.True(Loaded.Item2)
        Dim Entry As clsByEntry = Loaded.Item1.GetBirthYears("John Smith")
        Assert.Equal({"1950", "????"}, Entry.BirthYears)
        Assert.Equal("http://a/2", Entry.URL.Last())
        ' A missing name gives Nothing, not an exception, because GetBirthYears uses TryGetValue.
        Assert.Null(Loaded.Item1.GetBirthYears("Mary Jones"))
    End Function

    <Fact>
    Public Async Function UnreadableBirthYearListFails() As Task
        Dim Loaded = Await LoadList(IO.Path.Combine(IO.Path.GetTempPath(), "missing", "list.json"))

        ' The missing folder makes the download fail, so Success is False and the dictionary left
        ' behind is empty.
        Assert.False(Loaded.Item2)
        Assert.Null(Loaded.Item1.GetBirthYears("John Smith"))
    End Function
End Class
