<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the real main window against stubs/lmutil, each test with its own copy of the sample state.
Public Class LicenseUsageTests
    Implements IDisposable
    ''' <summary>
    ''' Four folders up from the test binaries. Holds the lmutil stub and the sample folder.
    ''' </summary>
    Private Shared ReadOnly Stubs As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
    ''' <summary>
    ''' The same shared settings instance that the form reads on load. Tests change it directly,
    ''' which is why parallel test runs are disabled.
    ''' </summary>
    Private ReadOnly Settings As Global.LicenseUsage.My.MySettings = Global.LicenseUsage.My.MySettings.Default
    ''' <summary>
    ''' A random folder for each test instance. The constructor fills it and Dispose deletes it.
    ''' </summary>
    Private ReadOnly State As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' Set by Answer's timer to the text the servers dialog showed when it opened.
    ''' </summary>
    Private shownServers As String

    Public Sub New()
        IO.Directory.CreateDirectory(State)
        For Each file As String In IO.Directory.GetFiles(IO.Path.Combine(Stubs, "sample"))
            IO.File.Copy(file, IO.Path.Combine(State, IO.Path.GetFileName(file)))
        Next
        ' Points the stub at this test's copy of the per-server files, which the tests edit and
        ' delete.
        Environment.SetEnvironmentVariable("LMUTIL_SERVERS", State)
        ' The environment is process-wide and the constructor runs for every test, so the stubs
        ' folder is added to the front of PATH only once. This makes "lmutil" resolve to the stub
        ' first.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Stubs) Then
            Environment.SetEnvironmentVariable("PATH", Stubs & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        End If
        ' Filter and interval persist in the shared settings, so each test starts from the same
        ' values.
        Settings.Filter = ""
        Settings.IntervalIndex = 2
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(State, True)
    End Sub

    Private Function Open(ByVal servers As String) As frmLicenseUsage
        ' This must be set before Show, because Load reads the servers and fills the list
        ' synchronously. The rows exist as soon as Open returns.
        Settings.Servers = servers
        Dim form As New frmLicenseUsage()
        form.Show()
        Return form
    End Function

    Private Shared Function Rows(ByVal form As frmLicenseUsage) As String()
        ' Joins a row's columns with "|", for example "alice|CAD|27000@lic1|12/14 9:05".
        Return form.lvUsers.Items.Cast(Of ListViewItem).Select(Function(item) String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
    End Function

    Private Shared Function Users(ByVal form As frmLicenseUsage) As String()
        Return form.lvUsers.Items.Cast(Of ListViewItem).Select(Function(item) item.Text).ToArray()
    End Function

    ' Once frmSetServers is open, notes what it shows, types the text and presses the button.
    Private Sub Answer(ByVal text As String, ByVal button As String)
        ' ShowDialog blocks in a modal loop, and a forms timer still ticks inside that loop. Ticks
        ' before the dialog opens return early. The first tick that finds the dialog disposes the
        ' timer, so it acts only once. Find searches child controls by name, such as "OK_Button".
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As frmSetServers = Application.OpenForms.OfType(Of frmSetServers).FirstOrDefault()
                                   If dialog Is Nothing Then Return
                                   timer.Dispose()
                                   shownServers = dialog.txtServers.Text
                                   dialog.txtServers.Text = text
                                   CType(dialog.Controls.Find(button, True)(0), Button).PerformClick()
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub ListsUsersOfEachServerAndTheErrorOfAMisspeltOne()
        ' This is set before Open so that Load applies it, which the assertion below checks.
        Settings.FormLocation = New Drawing.Point(30, 40)
        Using form As frmLicenseUsage = Open("27000@lic1" & vbCrLf & "27000@lic9")
            Assert.Equal({"alice|CAD|27000@lic1|12/14 9:05", "bob|CAD|27000@lic1|12/14 10:30", "carol|SOLVER|27000@lic1|12/15 8:00"}, Rows(form))
            Dim bob As UserData = form.lvUsers.Items(1).Tag
            Assert.Equal("102", bob.Handle)
            Assert.Equal(New DateTime(Now.Year, 12, 14, 10, 30, 0), bob.UserDate)
            ' The misspelt server's nonzero exit puts its own name and output in the status.
            Assert.Equal("27000@lic9: lmutil: Cannot connect to license server system (27000@lic9)", form.lblStatus.Text)
            Assert.Equal(New Drawing.Point(30, 40), form.Location)
            form.Size = New Drawing.Size(420, 380)
            ' Closing a normal window raises FormClosing, which stores the new size.
            form.Close()
            Assert.Equal(New Drawing.Size(420, 380), Settings.FormSize)
        End Using
    End Sub

    <Fact>
    Public Sub ShowsWhyLmutilCannotStart()
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        ' With PATH set to the state folder, lmutil cannot be found, so Process.Start throws and
        ' the caught message becomes the status.
        Environment.SetEnvironmentVariable("PATH", State)
        Try
            Using form As frmLicenseUsage = Open("27000@lic1")
                Assert.Empty(Rows(form))
                Assert.NotEqual("", form.lblStatus.Text)
            End Using
        Finally
            ' Restored in Finally because PATH is shared by the whole process.
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
    End Sub

    <Fact>
    Public Sub ServersDialogOkStoresAndFillsAndCancelChangesNothing()
        Using form As frmLicenseUsage = Open("")
            ' This must be armed before the click, because PerformClick does not return until the
            ' dialog closes. The blank middle line is skipped by FillList.
            Answer("27000@lic1" & vbCrLf & vbCrLf & "27001@lic2", "OK_Button")
            form.btnServers.PerformClick()
            Assert.Equal("", shownServers)
            Assert.Equal("27000@lic1" & vbCrLf & vbCrLf & "27001@lic2", Settings.Servers)
            Assert.Equal({"alice", "bob", "carol", "dave"}, Users(form))
            Assert.Equal("", form.lblStatus.Text)

            ' Cancel discards the typed text, so the stored servers and the rows stay as they
            ' were.
            Answer("27001@lic2", "Cancel_Button")
            form.btnServers.PerformClick()
            Assert.Equal("27000@lic1" & vbCrLf & vbCrLf & "27001@lic2", shownServers)
            Assert.Equal("27000@lic1" & vbCrLf & vbCrLf & "27001@lic2", Settings.Servers)
            Assert.Equal({"alice", "bob", "carol", "dave"}, Users(form))
        End Using
    End Sub

    <Fact>
    Public Sub FilterKeepsUsersOrFeaturesHoldingItIgnoringCase()
        ' "sOl" matches the feature SOLVER regardless of case, so only carol is kept.
        Settings.Filter = "sOl"
        Using form As frmLicenseUsage = Open("27000@lic1")
            Assert.Equal({"carol"}, Users(form))
            ' With the server's file deleted, the later results can only come from the cached
            ' list, which shows that filtering does not rerun lmutil.
            IO.File.Delete(IO.Path.Combine(State, "27000@lic1"))
            form.txtFilter.Text = "BOB"
            Assert.Equal({"bob"}, Users(form))
            Assert.Equal("BOB", Settings.Filter)
            form.txtFilter.Text = ""
            Assert.Equal({"alice", "bob", "carol"}, Users(form))
        End Using
    End Sub

    <Fact>
    Public Sub IntervalSetsTheTimerWhoseTickFillsTheListAgain()
        Settings.IntervalIndex = 4
        Using form As frmLicenseUsage = Open("27000@lic1")
            Assert.Equal("30 min", form.cboInterval.Text)
            Assert.Equal(30 * 60000, form.tmrRefresh.Interval)
            Assert.True(form.tmrRefresh.Enabled)
            form.cboInterval.SelectedIndex = 0
            Assert.Equal(60000, form.tmrRefresh.Interval)
            Assert.Equal(0, Settings.IntervalIndex)
            ' The appended checkout becomes visible only after a refresh.
            IO.File.AppendAllText(IO.Path.Combine(State, "27000@lic1"), "checkout erin ws05 ws05 VIEWER 104 Tue 12/15 9:00" & vbLf)
            ' Calls the timer's protected OnTick through reflection to raise Tick immediately
            ' instead of waiting a minute.
            GetType(Timer).GetMethod("OnTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.tmrRefresh, {EventArgs.Empty})
            Assert.Equal({"alice", "bob", "carol", "erin"}, Users(form))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveFreesTheSelectedCheckoutAndNothingWithoutSelection()
        Dim file As String = IO.Path.Combine(State, "27000@lic1")
        Using form As frmLicenseUsage = Open("27000@lic1")
            Dim before As String = IO.File.ReadAllText(file)
            ' With nothing selected, the handler returns before running anything, so the file and
            ' the rows stay unchanged.
            form.btnRemove.PerformClick()
            Assert.Equal(before, IO.File.ReadAllText(file))
            Assert.Equal(3, form.lvUsers.Items.Count)

            ' Selects bob. The removal then drops his line from the server file, the refreshed
            ' grid omits him, and the status comes from lmremoveOutput.txt.
            form.lvUsers.Items(1).Selected = True
            form.btnRemove.PerformClick()
            Assert.DoesNotContain("bob", IO.File.ReadAllText(file))
            Assert.Equal({"alice", "carol"}, Users(form))
            Assert.Equal("lmremove: freed CAD handle 102 on 27000@lic1", form.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetLmRemoveQuotesEachArgumentAndEscapesItForCmd()
        ' The arguments are user, handle, host, port, feature and start. In the expected text,
        ' every argument is quoted and cmd's special characters are prefixed with ^. In the
        ' handle, the backslash before the quote is doubled and the quote is escaped, and the
        ' trailing backslash is doubled before the closing quote.
        Dim user As New UserData("u", "x\y\""z\", "my host", "27000", "a&b|c<d>e(f)g%h!", Now)
        Assert.Equal("lmutil lmremove -c ^""27000@my host^"" -h ^""a^&b^|c^<d^>e^(f^)g^%h^!^"" ^""my host^"" ^""27000^"" ^""x\y\\\^""z\\^"" >lmremoveOutput.txt", user.GetLmRemove())
    End Sub
End Class
