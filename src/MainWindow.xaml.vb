' Loads a Profiler XML export, finds cast and crew members with no birth year whose names appear
' in a birth-year list, and shows them in a grid that can be pruned, saved as JSON and reloaded.
' Opening a file starts a load on ProData, which reports through ProgressChanged and
' RunWorkerCompleted. The completion handler calls Run, which builds an empty table and asks
' ByData to initialize. ByData's BirthYearListLoaded event then starts CheckBY, which fills the
' table on a worker thread through DoCheckBY and rebinds the grid. The radio buttons set a filter
' that reruns the scan once both the table and the profiles exist.
Imports BirthYear
Imports ProfilerData
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports TMDbLib.Client
Imports System.Data

Class MainWindow
    ''' <summary>
    ''' Filter used by DoCheckBY. Needed keeps names whose listed birth years have no "????" entry,
    ''' Maybe keeps only names that have one, and Both keeps either kind.
    ''' </summary>
    Private Enum eStatus
        Both
        Needed
        Maybe
    End Enum

    Private Const APIKey As String = "YOUR_TMDB_API_KEY"
    ''' <summary>
    ''' Full path of the JSON file that Save writes and Load reads. It is set in MainWindow_Loaded.
    ''' </summary>
    Private m_AppDataFile As String
    Private m_appDataFolder As String
    Private m_BY As New BirthYear.ByData
    Private m_Client As TMDbClient
    Private m_DataTable As DataTable
    ''' <summary>
    ''' Profiles from the last XML load. Reloading a saved list sets this to Nothing, which stops
    ''' the radio buttons from rescanning a table that has no profiles behind it.
    ''' </summary>
    Private m_Dict As Dictionary(Of String, clsProfile)
    ''' <summary>
    ''' Set only when a row is deleted and cleared only by a save; the close handler checks it.
    ''' </summary>
    Private m_IsDirty As Boolean = False
    Private m_List As ProData.TitleID()
    Private m_objData As ProData
    Private m_SelectionStatus As eStatus = eStatus.Needed

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Client = New TMDbClient(APIKey)
        ' The configuration request is not awaited, so the constructor returns before it
        ' completes.
        m_Client.GetConfigAsync()
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        Try
            Dim clsDialog As New Microsoft.Win32.OpenFileDialog()
            clsDialog.Filter = "Profiler exports (*.xml)|*.xml"
            clsDialog.FilterIndex = 0
            clsDialog.Title = "Select exported collection"

            ' Show open file dialog box
            If clsDialog.ShowDialog().GetValueOrDefault Then
                ' Everything stays disabled during the load. The completion handler re-enables
                ' only the menu, and CheckBY re-enables the filters and grid when its scan ends.
                spChecks.IsEnabled = False
                mnuMain.IsEnabled = False
                Me.grdBY.IsEnabled = False

                m_objData = New ProData()
                AddHandler m_objData.ProgressChanged, AddressOf objData_ProgressChanged
                AddHandler m_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted
                mnuShowProcessing.Header = "Loading the xml file"
                pbarLoad.Value = 0
                ' Load returns before the work is done; the rest of the path runs in the two
                ' handlers below.
                Me.m_objData.Load(clsDialog.FileName, "")
            End If
            clsDialog = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub objData_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' The same percentage drives both the menu header and the progress bar.
        Me.mnuShowProcessing.Header = String.Format("Processing {0}%", e.ProgressPercentage)
        Me.pbarLoad.Value = e.ProgressPercentage
    End Sub

    Private Sub objData_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            ' The dictionary and title list are read even after a cancelled load, and Run still
            ' scans whatever the dictionary holds.
            m_Dict = Me.m_objData.ProfilerDictionary
            m_List = Me.m_objData.TitleList

            If e.Cancelled Then
                Me.mnuShowProcessing.Header = "Aborted!"
            Else
                Me.mnuShowProcessing.Header = String.Format("{0} profiles loaded.", m_Dict.Count)
                Me.pbarLoad.Value = 100
            End If
            mnuMain.IsEnabled = True

            Run()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub AddToTable(Profile As clsProfile, ByEntry As clsByEntry, Reason As String, Job As String)
        Try
            ' The entry's last URL becomes the row's Post value. Any exception here is reported
            ' through clsError, and no row is added for that name.
            Dim Post As String = ByEntry.URL(ByEntry.URL.Count - 1)

            Dim row As DataRow = m_DataTable.NewRow()
            row("ID") = Profile.ID
            row("Title") = Profile.Title
            row("ProdYear") = Profile.ProductionYear
            row("Name") = ByEntry.Name
            row("Reason") = Reason
            row("Post") = Post
            row("Function") = Job
            ' DoCheckBY calls this from a worker thread, while m_DataTable is not bound to the
            ' grid.
            m_DataTable.Rows.Add(row)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdBY_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles grdBY.AutoGeneratingColumn
        ' Post
        If e.Column.Header = "Post" Then
            ' Post stays in the table and in the saved JSON but is not shown as a grid column.
            e.Column.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub grdBY_KeyUp(sender As Object, e As KeyEventArgs) Handles grdBY.KeyUp
        If e.Key = Key.Delete Then
            If grdBY.SelectedIndex >= 0 Then
                DeleteCurrentRow()
            End If
        End If
    End Sub

    Private Sub DeleteCurrentRow()
        Try
            Dim Current As Integer = grdBY.SelectedIndex
            Dim drv As DataRowView = grdBY.SelectedItem
            ' Delete marks the row as Deleted, and the default view hides it. Restoring the old
            ' index then selects the row that moved into its place, so repeated Delete presses
            ' walk down the list.
            drv.Row.Delete()
            m_IsDirty = True
            grdBY.SelectedIndex = Current
            grdBY.Focus()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdBY_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles grdBY.MouseDoubleClick
        Try
            If Me.grdBY.SelectedIndex >= 0 Then
                If Me.grdBY.SelectedItem IsNot Nothing Then
                    Dim drv As DataRowView = grdBY.SelectedItem
                    ' The ID is sent to the profile-selection call, and the name is put on the
                    ' clipboard. clsSettings.UseHttpJolie chooses which selection helper receives
                    ' the ID.
                    Dim Id As String = drv.Row("ID")
                    Clipboard.SetText(drv.Row("Name"))
                    If clsSettings.UseHttpJolie Then
                        clsJolie.SelectProfile(Id)
                    Else
                        clsProfiler.SelectProfile(Id)
                    End If
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as any entry is the literal "????". An empty list gives False.
    ''' </summary>
    Private Function HasUnknownBY(BirthYears As List(Of String)) As Boolean
        Dim Result As Boolean = False

        Try
            For iX As Integer = 0 To BirthYears.Count - 1
                If BirthYears(iX) = "????" Then
                    Result = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    Private Sub InitializeDataTable()
        Try
            ' Seven columns of the default String type. AddToTable, the grid handlers and the
            ' saved JSON all rely on these names.
            m_DataTable = New Data.DataTable()

            Dim colProfileID As New Data.DataColumn("ID")
            Dim colTitle As New Data.DataColumn("Title")
            Dim colProdYear As New Data.DataColumn("ProdYear")
            Dim colName As New Data.DataColumn("Name")
            Dim colReason As New Data.DataColumn("Reason")
            Dim colUrl As New Data.DataColumn("Post")
            Dim colJob As New Data.DataColumn("Function")

            m_DataTable.Columns.Add(colProfileID)
            m_DataTable.Columns.Add(colTitle)
            m_DataTable.Columns.Add(colProdYear)
            m_DataTable.Columns.Add(colName)
            m_DataTable.Columns.Add(colReason)
            m_DataTable.Columns.Add(colUrl)
            m_DataTable.Columns.Add(colJob)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If Me.m_IsDirty Then
                ' Yes closes without saving the rows, and No cancels the close.
                Dim result As MessageBoxResult = MessageBox.Show(String.Format("Rows  have been removed.{0}Do you wish to exit without saving?", vbNewLine), "BirthYearMissing", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If result = MessageBoxResult.No Then e.Cancel = True
            End If

            ' Settings are saved whenever the close goes ahead, whether or not the rows were
            ' saved.
            If Not e.Cancel Then clsSettings.Save()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            clsSettings.Load()

            ' Per-user folder under the roaming application data folder, created on first run. The
            ' JSON path is built from it.
            m_appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Example Maker\BirthYearMissing\"
            If Not IO.Directory.Exists(m_appDataFolder) Then IO.Directory.CreateDirectory(m_appDataFolder)
            m_AppDataFile = m_appDataFolder & "BirthYearMissing.json"
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim frmAbout As New winAbout
        frmAbout.ShowDialog()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Close()
    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Dim Path As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "BirthYearNeeded.chm")
        ' The help file is looked for next to the executable; if it is absent, nothing happens.
        If IO.File.Exists(Path) Then Process.Start(Path)
    End Sub

    Private Sub mnuImdb_Click(sender As Object, e As RoutedEventArgs) Handles mnuImdb.Click
        Try
            If Me.grdBY.SelectedIndex >= 0 Then
                If Me.grdBY.SelectedItem IsNot Nothing Then
                    Dim drv As DataRowView = grdBY.SelectedItem
                    Dim Title As String = drv.Row("Title")
                    Dim ActorName As String = drv.Row("Name")
                    ' Val turns a blank or non-numeric year into 0 rather than throwing.
                    Dim ProdYear As Integer = Val(drv.Row("ProdYear"))

                    Clipboard.SetText(drv.Row("Name"))
                    Dim URL = clsImdb.GetImdbURL(Title, ProdYear, ActorName)
                    Process.Start(URL)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuLoad_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoad.Click
        Try
            ' This path subscribes its own continuation, which shows the saved list instead of
            ' running a scan.
            AddHandler m_BY.BirthYearListLoaded, AddressOf Me.mnuLoad_Continued
            Me.m_BY.Initialize()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuLoad_Continued(Success As Boolean)
        ' Unsubscribing first means a later Initialize call does not run this continuation again.
        RemoveHandler m_BY.BirthYearListLoaded, AddressOf Me.mnuLoad_Continued
        ' A reloaded table has no profiles behind it, so the filters are disabled.
        spChecks.IsEnabled = False

        If IO.File.Exists(Me.m_AppDataFile) Then
            Me.m_Dict = Nothing

            Dim text As String = IO.File.ReadAllText(m_AppDataFile)
            ' Json.NET's DataTable converter builds the columns from the saved property names.
            m_DataTable = JsonConvert.DeserializeObject(Of DataTable)(text)
            grdBY.ItemsSource = m_DataTable.DefaultView
        End If
    End Sub

    Private Sub mnuPost_Click(sender As Object, e As RoutedEventArgs) Handles mnuPost.Click
        Try
            If Me.grdBY.SelectedIndex >= 0 Then
                If Me.grdBY.SelectedItem IsNot Nothing Then
                    Dim drv As DataRowView = grdBY.SelectedItem
                    Dim ActorName As String = drv.Row("Name")
                    Dim ByEntry As clsByEntry = m_BY.GetBirthYears(ActorName)
                    ' The name is looked up in the birth-year list again instead of reading the
                    ' row's Post column. The entry's last URL is opened.
                    Process.Start(ByEntry.URL(ByEntry.URL.Count - 1))
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuSave_Click(sender As Object, e As RoutedEventArgs) Handles mnuSave.Click
        Try
            ' With no list yet, the saved one stays instead of being overwritten with null.
            If m_DataTable Is Nothing Then Return
            Dim str As String = JsonConvert.SerializeObject(m_DataTable)
            IO.File.WriteAllText(Me.m_AppDataFile, str)
            ' Only a successful write clears the flag, because an exception skips this line.
            m_IsDirty = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Dim frmSettings As New winSettings
        frmSettings.ShowDialog()
    End Sub

    Private Sub mnuTopmost_Click(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Click
        ' The window stays on top exactly while the menu item is checked.
        Me.Topmost = mnuTopmost.IsChecked
    End Sub

    Private Sub m_BY_BirthYearListLoaded(Success As Boolean)
        ' The handler removes itself, so each subscription made in Run produces one scan.
        RemoveHandler m_BY.BirthYearListLoaded, AddressOf m_BY_BirthYearListLoaded

        Me.CheckBY()
    End Sub

    Private Sub rb_Checked(sender As Object, e As RoutedEventArgs) Handles rbBoth.Checked, rbMayNeed.Checked, rbNeeded.Checked
        Try
            ' The sender's identity picks the filter. Any sender other than rbBoth or rbMayNeed
            ' means Needed.
            If sender Is rbBoth Then
                m_SelectionStatus = eStatus.Both
            ElseIf sender Is rbMayNeed Then
                m_SelectionStatus = eStatus.Maybe
            Else
                m_SelectionStatus = eStatus.Needed
            End If

            ' Before any load, only the filter is stored, and the next scan applies it.
            If m_DataTable IsNot Nothing Then
                If m_Dict IsNot Nothing Then
                    CheckBY()
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub rb_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles rbBoth.IsEnabledChanged, rbMayNeed.IsEnabledChanged, rbNeeded.IsEnabledChanged
        Try
            Dim rb As RadioButton = sender
            ' NewValue is the new IsEnabled value, so disabled buttons are drawn gray.
            If e.NewValue Then
                rb.Foreground = Brushes.Black
            Else
                rb.Foreground = Brushes.Gray
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub Run()
        Try
            ' Each run starts from a new empty table. The scan then waits until the birth-year
            ' list reports that it has loaded.
            InitializeDataTable()

            AddHandler m_BY.BirthYearListLoaded, AddressOf m_BY_BirthYearListLoaded
            m_BY.Initialize()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Async Sub CheckBY()
        ' The window's width follows its content.
        Me.SizeToContent = SizeToContent.Width
        Me.spChecks.IsEnabled = False
        Me.mnuMain.IsEnabled = False
        Me.grdBY.IsEnabled = False

        ' The scan runs off the UI thread. The filters, menu and grid stay disabled until it ends,
        ' so no second pass can start meanwhile.
        ' The grid lets go of the table, and the scan fills a fresh copy of it: the grid's view of
        ' the old table keeps listening to it, and WPF refuses changes to it from another thread.
        Me.grdBY.ItemsSource = Nothing
        ' Clone copies the columns but not the rows.
        m_DataTable = m_DataTable.Clone()
        ' DoCheckBY catches its own exceptions, so the controls below are re-enabled even when the
        ' scan fails. After the Await, execution is back on the UI thread.
        Await Task.Run(AddressOf Me.DoCheckBY)

        Me.grdBY.ItemsSource = m_DataTable.DefaultView
        Me.spChecks.IsEnabled = True
        Me.grdBY.IsEnabled = True
        Me.mnuMain.IsEnabled = True
    End Sub

    Private Sub DoCheckBY()
        Try
            ' The table is already empty after Clone, so clearing it only confirms a fresh start.
            m_DataTable.Clear()

            For PX As Integer = 0 To m_Dict.Count - 1
                ' Profiles are visited in the dictionary's enumeration order.
                Dim Profile As clsProfile = m_Dict.Values.ElementAtOrDefault(PX)

                For AX As Integer = 0 To Profile.Actors.Count - 1
                    Dim Actor As clsActor = Profile.Actors(AX)

                    ' A birth year of 0 means none is recorded, and only those people are looked
                    ' up. Names missing from the list come back as Nothing and are skipped.
                    If Actor.BirthYear = 0 Then
                        Dim ByEntry As clsByEntry = m_BY.GetBirthYears(Actor.FullName)
                        If ByEntry IsNot Nothing Then
                            Dim Status As String = String.Empty
                            ' For example, years {"1950","????"} add a row with "May need
                            ' birthyear (1950,????)" under Maybe or Both, and no row under Needed.
                            ' Years {"1950"} add "NEEDS birthyear (1950)" under Needed or Both.
                            ' The two tests exclude each other, so at most one status is set.
                            If HasUnknownBY(ByEntry.BirthYears) AndAlso m_SelectionStatus <> eStatus.Needed Then Status = String.Format("May need birthyear ({0})", String.Join(",", ByEntry.BirthYears))
                            If Not HasUnknownBY(ByEntry.BirthYears) AndAlso m_SelectionStatus <> eStatus.Maybe Then Status = String.Format("NEEDS birthyear ({0})", String.Join(",", ByEntry.BirthYears))

                            ' Cast members are labelled "Cast" in the Function column.
                            If Status <> String.Empty Then AddToTable(Profile, ByEntry, Status, "Cast")
                        End If
                    End If
                Next

                ' Crew members follow the same rules as the cast, but the Function column takes
                ' the credit's subtype.
                For CX As Integer = 0 To Profile.Credits.Count - 1
                    Dim Credit As clsCredit = Profile.Credits(CX)

                    If Credit.BirthYear = 0 Then
                        Dim ByEntry As clsByEntry = m_BY.GetBirthYears(Credit.FullName)
                        If ByEntry IsNot Nothing Then
                            Dim Status As String = String.Empty
                            If HasUnknownBY(ByEntry.BirthYears) AndAlso m_SelectionStatus <> eStatus.Needed Then Status = String.Format("May need birthyear ({0})", String.Join(",", ByEntry.BirthYears))
                            If Not HasUnknownBY(ByEntry.BirthYears) AndAlso m_SelectionStatus <> eStatus.Maybe Then Status = String.Format("NEEDS birthyear ({0})", String.Join(",", ByEntry.BirthYears))

                            If Status <> String.Empty Then AddToTable(Profile, ByEntry, Status, Credit.CreditSubtype)
                        End If
                    End If
                Next
            Next    ' Profiles
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
