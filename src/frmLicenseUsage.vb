''' <summary>
''' Lists the license checkouts that lmutil reports for each saved server and lets the user filter
''' them, refresh them on a timer and free one. Load restores the saved window, filter and interval,
''' starts the timer and calls FillList. FillList runs lmstat once per server through Run,
''' ReadServer parses each reply into the shared users list, and ShowUsers rebuilds the grid from
''' that list. Typing in the filter only calls ShowUsers, so it never runs lmutil. The timer, the
''' servers dialog and the remove button all call FillList.
''' </summary>
Public Class frmLicenseUsage
    ' A user line of lmstat: user host display (v1.0) (server/port handle), start Ddd M/D H:MM
    Private Shared ReadOnly UserLine As New Regex("^\s+(\S+) \S+ \S+ .*\((\S+)/(\S+) (\S+)\), start \S+ (\d+)/(\d+) (\d+):(\d+)")
    ''' <summary>
    ''' Cleared and refilled by each FillList, and read by ShowUsers; each UserData also rides on
    ''' its grid row's Tag.
    ''' </summary>
    Private users As New List(Of UserData)

    Private Sub frmLicenseUsage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Location = My.Settings.FormLocation
        Me.Size = My.Settings.FormSize
        txtFilter.Text = My.Settings.Filter
        ' Setting this raises SelectedIndexChanged, which sets the timer interval before the timer
        ' is started.
        cboInterval.SelectedIndex = My.Settings.IntervalIndex
        tmrRefresh.Start()
        FillList()
    End Sub

    Private Sub frmLicenseUsage_FormClosing(ByVal sender As System.Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Location and size are stored only for a normal window, so a minimized or maximized
        ' window leaves the last normal bounds in place.
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.FormLocation = Me.Location
            My.Settings.FormSize = Me.Size
        End If
    End Sub

    ' Asks lmutil for each server of the list and shows the users it reports.
    Private Sub FillList()
        users.Clear()
        lblStatus.Text = ""
        Try
            ' The list is one server per line; blank and whitespace-only lines are skipped.
            For Each server As String In My.Settings.Servers.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If server.Trim() <> "" Then ReadServer(server.Trim())
            Next
        Catch ex As System.ComponentModel.Win32Exception
            lblStatus.Text = ex.Message
        End Try
        ' Runs even after a failure, so the grid shows whatever was collected before it.
        ShowUsers()
    End Sub

    Private Sub ReadServer(ByVal server As String)
        Dim output As String = Nothing
        If Run("lmutil", "lmstat -a -c " & server, output) <> 0 Then
            ' Each failing server overwrites the status, so only the last failure stays visible.
            lblStatus.Text = server & ": " & output.Trim()
            Return
        End If
        Dim feature As String = ""
        For Each line As String In output.Split(vbLf)
            Dim m As Match = Regex.Match(line, "^Users of (.+?):")
            ' A "Users of X:" header sets the feature for every user line after it, until the next
            ' header. Lines before any header get "".
            If m.Success Then feature = m.Groups(1).Value
            m = UserLine.Match(line)
            If m.Success Then
                ' Groups 5 to 8 are month, day, hour and minute. The year is taken from the clock,
                ' so "12/14 10:30" becomes 10:30 on 14 December of the current year.
                Dim start As New DateTime(Now.Year, CInt(m.Groups(5).Value), CInt(m.Groups(6).Value), CInt(m.Groups(7).Value), CInt(m.Groups(8).Value), 0)
                users.Add(New UserData(m.Groups(1).Value, m.Groups(4).Value, m.Groups(2).Value, m.Groups(3).Value, feature, start))
            End If
        Next
    End Sub

    ' Runs a program found on PATH, with no window and in the temp folder; returns its exit code.
    Private Function Run(ByVal program As String, ByVal arguments As String, ByRef output As String) As Integer
        Dim start As New ProcessStartInfo(program, arguments)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.CreateNoWindow = True
        start.WorkingDirectory = IO.Path.GetTempPath()
        Using started As Process = Process.Start(start)
            ' Standard output is read to the end before waiting. Waiting first could block once
            ' the pipe buffer fills.
            output = started.StandardOutput.ReadToEnd()
            started.WaitForExit()
            Return started.ExitCode
        End Using
    End Function

    ' Lists the users whose name or feature holds the filter text, ignoring case.
    Private Sub ShowUsers()
        lvUsers.Items.Clear()
        For Each user As UserData In users
            ' An empty filter matches everything, because IndexOf("") returns 0.
            If user.UserName.IndexOf(txtFilter.Text, StringComparison.OrdinalIgnoreCase) >= 0 OrElse user.Feature.IndexOf(txtFilter.Text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim item As ListViewItem = lvUsers.Items.Add(user.UserName)
                item.SubItems.Add(user.Feature)
                item.SubItems.Add(user.Port & "@" & user.Machine)
                item.SubItems.Add(user.UserDate.ToString("M/d H:mm"))
                item.Tag = user
            End If
        Next
    End Sub

    Private Sub txtFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFilter.TextChanged
        My.Settings.Filter = txtFilter.Text
        ShowUsers()
    End Sub

    Private Sub cboInterval_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboInterval.SelectedIndexChanged
        My.Settings.IntervalIndex = cboInterval.SelectedIndex
        ' Val takes the leading number of the item text. For example, "30 min" gives 30 × 60000 =
        ' 1,800,000 ms.
        tmrRefresh.Interval = CInt(Val(cboInterval.SelectedItem)) * 60000
    End Sub

    Private Sub tmrRefresh_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRefresh.Tick
        FillList()
    End Sub

    Private Sub btnServers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServers.Click
        Using dialog As New frmSetServers
            dialog.txtServers.Text = My.Settings.Servers
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                My.Settings.Servers = dialog.txtServers.Text
                FillList()
            End If
        End Using
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If lvUsers.SelectedItems.Count = 0 Then Return
        Dim user As UserData = lvUsers.SelectedItems(0).Tag
        ' This goes through cmd because the command ends with a redirect to lmremoveOutput.txt.
        ' Run's working directory is the temp folder, which is why the file is read from there
        ' afterward.
        Run("cmd", "/c " & user.GetLmRemove(), Nothing)
        FillList()
        ' This is set after FillList because FillList clears the status first.
        lblStatus.Text = IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetTempPath(), "lmremoveOutput.txt")).Trim()
    End Sub
End Class
