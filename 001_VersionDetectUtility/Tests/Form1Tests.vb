''' <summary>
''' Seeds the Uninstall keys that Form1 probes, shows the form as the program does and reads the
''' rows it draws. Every key written here is removed again afterwards.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The trailing backslash lets a release key be appended directly, as in Uninstall &amp;
    ''' Rel164.
    ''' </summary>
    Private Const Uninstall As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
    Private Const Rel164 As String = "{35E8CBC7-B96E-4BF1-A93D-7631688B219B}"
    Private Const Rel165 As String = "{1EC43839-8D5F-4576-A0E3-30CEFD208A04}"
    Private Const Rel162 As String = "{4A9D83F9-47C1-45EA-817A-3093F3AC61FE}"

    ''' <summary>
    ''' Returns the plain Uninstall path when Form1.OSArchitecture is "x86", otherwise the
    ''' Wow6432Node path, so seeding and cleanup reach the same machine key Form1 is expected to
    ''' read.
    ''' </summary>
    Private Shared Function MachinePath() As String
        If Form1.OSArchitecture = "x86" Then Return Uninstall
        Return "Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\"
    End Function

    Private Sub Seed(ByVal hive As RegistryKey, ByVal keyPath As String, ByVal name As String, ByVal version As String)
        ' CreateSubKey opens the key if it already exists, so seeding the same key twice
        ' overwrites both values; Using closes the handle before the form reads it.
        Using key As RegistryKey = hive.CreateSubKey(keyPath)
            key.SetValue("DisplayName", name)
            key.SetValue("DisplayVersion", version)
        End Using
    End Sub

    Private Shared Sub RemoveAll()
        For Each guid As String In New String() {Rel164, Rel165, Rel162}
            ' Passing False makes a missing key a no-op, so cleanup succeeds for the keys a test
            ' never seeded.
            Registry.CurrentUser.DeleteSubKeyTree(Uninstall & guid, False)
            Registry.LocalMachine.DeleteSubKeyTree(MachinePath() & guid, False)
        Next
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this clears leftovers from an aborted earlier
    ''' run before every test, and Dispose clears them again afterwards.
    ''' </summary>
    Public Sub New()
        RemoveAll()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveAll()
    End Sub

    ' Rows drawn by CreateLable are the unnamed labels; each row is its labels left to right.
    Private Shared Function Rows(ByVal form As Form) As List(Of String)
        Dim labels = form.Controls.OfType(Of Label)().Where(Function(l) l.Name = "")
        ' Labels sharing a Top form one row, rows run top to bottom, and cells are joined left to
        ' right, e.g. three labels at one Top give "SPB 16.5 | 16.5.0 | Per-User".
        Return labels.GroupBy(Function(l) l.Top).OrderBy(Function(g) g.Key) _
            .Select(Function(g) String.Join(" | ", g.OrderBy(Function(l) l.Left).Select(Function(l) l.Text))).ToList()
    End Function

    Private Shared Function MenuItem(ByVal form As Form, ByVal menu As String, ByVal item As String) As ToolStripItem
        ' First throws if no menu or item has that exact text, which fails the test.
        Dim top = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text = menu)
        Return top.DropDownItems.OfType(Of ToolStripItem)().First(Function(m) m.Text = item)
    End Function

    Private Shared Function Shown() As Form1
        Dim form As New Form1()
        form.Show()
        ' Pumps pending messages so the form's load and layout run before its labels are read.
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub PerUserEntryWinsOverAllUsersAndMachineOnlyReleaseIsListed()
        Seed(Registry.LocalMachine, MachinePath() & Rel164, "SPB 16.4 machine", "16.4.0")
        Seed(Registry.CurrentUser, Uninstall & Rel164, "SPB 16.4 user", "16.4.1")
        Seed(Registry.LocalMachine, MachinePath() & Rel162, "SPB 16.2", "16.2.0")
        Using form = Shown()
            ' The per-user 16.4 entry replaces the machine one instead of adding a row, and the
            ' machine-only 16.2 row comes first because rows are ordered by position.
            Assert.Equal(New String() {"SPB 16.2 | 16.2.0 | All Users", "SPB 16.4 user | 16.4.1 | Per-User"}, Rows(form))
        End Using
    End Sub

    <Fact>
    Public Sub NoReleaseShowsTheNotice()
        Using form = Shown()
            Assert.Equal(New String() {"No Cadence SPB Releases are installed"}, Rows(form))
        End Using
    End Sub

    <Fact>
    Public Sub RefreshRebuildsTheSameRowsWithoutDuplicates()
        Seed(Registry.CurrentUser, Uninstall & Rel165, "SPB 16.5", "16.5.0")
        Using form = Shown()
            Dim before = Rows(form)
            Dim oldMenu = form.MainMenuStrip
            MenuItem(form, "File", "Refresh").PerformClick()
            ' Refresh must dispose the old menu strip, and the count check below confirms that
            ' exactly one menu strip remains.
            Assert.True(oldMenu.IsDisposed)
            Assert.Equal(New String() {"SPB 16.5 | 16.5.0 | Per-User"}, before)
            Assert.Equal(before, Rows(form))
            Assert.Equal(1, form.Controls.OfType(Of MenuStrip)().Count())
        End Using
    End Sub

    <Fact>
    Public Sub AboutOpensModeless()
        Using form = Shown()
            MenuItem(form, "Help", "About").PerformClick()
            ' Single fails the test if the click opened no About window or more than one.
            Dim about = Application.OpenForms.OfType(Of About)().Single()
            Assert.True(about.Visible)
            Assert.False(about.Modal)
            Assert.Contains("Version Detect Utility", about.Text)
            ' Closing it keeps the window from lingering in OpenForms for later tests.
            about.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindow()
        ' Not in a Using block, since Exit is expected to close the form itself; DoEvents then
        ' lets the close finish.
        Dim form = Shown()
        MenuItem(form, "File", "Exit").PerformClick()
        Application.DoEvents()
        Assert.DoesNotContain(form, Application.OpenForms.Cast(Of Form)())
    End Sub
End Class
