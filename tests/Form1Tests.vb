Imports System.IO
Imports System.Reflection
Imports Awesomium.Core
Imports Awesomium.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Some tests drive a Form1 inside this process and others start the built reader under mono and
''' read what it prints. Parallel runs are off because the tests share the registry, temp files,
''' WebCore's shared config and Application.OpenForms.
''' </summary>
Public Class Form1Tests

    ' Opens the reader's window as the program does, with the Awesomium stand-in as its browser.
    Private Shared Sub WithForm(test As Action(Of Form1, WebControl))
        Using form As New Form1()
            form.Show()
            ' The browser is taken as mainPanel's first child, so the cast throws if Form1 puts
            ' any other control there first.
            test(form, CType(form.mainPanel.Controls(0), WebControl))
        End Using
    End Sub

    ' Plays what a person does to a control that has no Perform method, e.g. OnClick.
    Private Shared Sub Raise(control As Control, handler As String, e As EventArgs)
        ' The On* handlers are protected, so they are looked up on Control with NonPublic and
        ' Instance. MethodInfo.Invoke still dispatches virtually, so an override such as
        ' WebControl.OnMouseUp runs.
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {e})
    End Sub

    ' Starts the built reader under mono, as a person or the file association does.
    Private Shared Function StartReader(ParamArray args As String()) As Process
        ' Every argument, the exe path first, is wrapped in double quotes and joined with spaces,
        ' so a path with a space stays one argument: "<base>/BraleriaJbReader.exe" "<temp>/第一幕
        ' command line.braleria".
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BraleriaJbReader.exe")}.Concat(args).Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' Output is decoded as UTF-8 so that Chinese text printed by the reader compares equal to
        ' the test's literals.
        info.StandardOutputEncoding = Text.Encoding.UTF8
        Return Process.Start(info)
    End Function

    ' The first line the reader writes that fits; Nothing once it has ended or kept still for 30 seconds.
    Private Shared Function ReadLineWhere(reader As Process, fits As Func(Of String, Boolean)) As String
        Do
            Dim line = reader.StandardOutput.ReadLineAsync()
            ' A read that gets no line within 30 seconds ends the search with Nothing; the pending
            ' read is left behind.
            If Not line.Wait(30000) Then Return Nothing
            ' A Nothing result means the stream has ended, so it is returned without calling fits
            ' and the loop stops.
            If line.Result Is Nothing OrElse fits(line.Result) Then Return line.Result
        Loop
    End Function

    ' Answers the reader's open dialog once it is up, as a person would: types the file name
    ' into the focused box and presses Open, or presses Cancel when there is no name.
    Private Shared Sub AnswerOpenDialog(fileName As String)
        ' This is a Windows Forms timer, so it ticks on the UI thread whenever a message loop
        ' runs. The open dialog's modal loop drives it, so the answer arrives while the page's
        ' call is still blocked in the dialog.
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' The dialog is recognised only by its title, and the lookup
                                   ' repeats every 100 ms until the dialog exists.
                                   Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "打开剧本文件")
                                   If dialog Is Nothing Then Return
                                   ' The timer is disposed on the first tick that finds the
                                   ' dialog, so each call answers only one dialog.
                                   timer.Dispose()
                                   Dim controls = New List(Of Control) From {dialog}
                                   Dim i = 0
                                   ' The list grows while it is walked by index, giving a
                                   ' breadth-first walk that collects every nested control of the
                                   ' dialog.
                                   While i < controls.Count
                                       controls.AddRange(controls(i).Controls.Cast(Of Control)())
                                       i += 1
                                   End While
                                   ' The name goes into whichever ComboBox has focus; First throws
                                   ' if none has it.
                                   If fileName IsNot Nothing Then controls.OfType(Of ComboBox)().First(Function(c) c.Focused).Text = fileName
                                   ' Nothing presses "Cancel" and any file name presses "Open".
                                   controls.OfType(Of Button)().First(Function(b) b.Text = If(fileName Is Nothing, "Cancel", "Open")).PerformClick()
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub StartsMaximizedShowingHome()
        WithForm(Sub(form, browser)
                     ' "2" is the button text while maximized; after a restore the other test
                     ' expects "1".
                     Assert.Equal("2", form.btnMax.Text)
                     Assert.Equal(Screen.PrimaryScreen.WorkingArea, form.Bounds)
                     Assert.True(WebCore.IsRunning)
                     Assert.Equal(Path.Combine(Application.StartupPath, "Cache"), form.WebSessionProvider1.DataPath)
                     Assert.Equal(New Uri(Path.Combine(Application.StartupPath, "Assets/index.html")), browser.Source)
                 End Sub)
    End Sub

    <Fact>
    Public Sub StartWithoutArgumentRegistersTheFileType()
        ' The keys are deleted first, and False means no error if they are absent, so the values
        ' read later can only have been written by the started reader.
        Registry.ClassesRoot.DeleteSubKeyTree(".braleria", False)
        Registry.ClassesRoot.DeleteSubKeyTree("JbReader", False)
        Using reader = StartReader()
            Try
                ' The window is up once the reader prints its home address; the home page sits next to it.
                Dim home = ReadLineWhere(reader, Function(line) line.EndsWith("/Assets/index.html"))
                ' The printed address is a file URI, and LocalPath turns it back into a path so
                ' the file can be checked.
                Assert.True(File.Exists(New Uri(home).LocalPath))
                Assert.Equal("JbReader", ReadClassesRoot(".braleria"))
                ' The expected command is the exe path, a space, "%l" in quotes, and a trailing
                ' space.
                Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BraleriaJbReader.exe") & " ""%l"" ", ReadClassesRoot("JbReader\shell\open\command"))
            Finally
                ' Kill runs in Finally so the reader process ends even when an assertion throws.
                reader.Kill()
            End Try
        End Using
    End Sub

    ' Mono's registry reaches its store a few seconds after a write; closing the key each time
    ' makes the next read see the store again.
    Private Shared Function ReadClassesRoot(name As String) As Object
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do
            Using key = Registry.ClassesRoot.OpenSubKey(name)
                ' AndAlso binds tighter than OrElse, so the read stops when the key has a default
                ' value or the 20 seconds have passed. After the deadline it returns what is
                ' there, which is Nothing when the key is missing.
                If key IsNot Nothing AndAlso key.GetValue("") IsNot Nothing OrElse DateTime.Now > deadline Then Return key?.GetValue("")
            End Using
            ' A 200 ms pause between tries gives about 100 tries before the deadline.
            Threading.Thread.Sleep(200)
        Loop
    End Function

    <Fact>
    Public Sub ScriptOnTheCommandLineReachesThePage()
        Dim file = Path.Combine(Path.GetTempPath(), "第一幕 command line.braleria")
        ' The file name has Chinese text and a space, and the content has an LF, quotes and a
        ' backslash, so one run checks both quoting and escaping.
        IO.File.WriteAllText(file, "第一幕" & vbLf & "他说：""走\吧""")
        Using reader = StartReader(file)
            Try
                Assert.Equal("showScript(""第一幕\n他说：\""走\\吧\"""")", ReadLineWhere(reader, Function(line) line.StartsWith("showScript(")))
            Finally
                reader.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PageOpensAScript()
        Dim file = Path.Combine(Path.GetTempPath(), "opened from the page.braleria")
        IO.File.WriteAllText(file, "剧本")
        WithForm(Sub(form, browser)
                     ' For a name that already exists, this returns the same object, so winObj
                     ' holds the methods Form1 bound on it.
                     Dim winObj = browser.CreateGlobalJavascriptObject("winObj")
                     ' The answer is scheduled before Invoke because Invoke does not return until
                     ' the dialog closes.
                     AnswerOpenDialog(file)
                     Assert.Equal("剧本", winObj.Invoke("callOpenFile"))
                     AnswerOpenDialog(Nothing)
                     ' A cancelled dialog gives an empty string, not Nothing.
                     Assert.Equal("", winObj.Invoke("callOpenFile"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub PageReloads()
        WithForm(Sub(form, browser)
                     Dim ready As Uri = Nothing
                     AddHandler browser.DocumentReady, Sub(sender, e) ready = e.Url
                     browser.CreateGlobalJavascriptObject("winObj").Invoke("callReload")
                     Assert.Equal(browser.Source, ready)
                 End Sub)
    End Sub

    <Fact>
    Public Sub HomeButtonGoesHome()
        WithForm(Sub(form, browser)
                     Dim home = browser.Source
                     browser.Source = New Uri("about:blank")
                     ' Clicking PictureBox1 must go back to the address the form started with.
                     Raise(form.PictureBox1, "OnClick", EventArgs.Empty)
                     Assert.Equal(home, browser.Source)
                 End Sub)
    End Sub

    <Fact>
    Public Sub RestoreAndMaximizeMirrorEachOther()
        WithForm(Sub(form, browser)
                     ' The form starts maximized, so this first click restores it to form.x,
                     ' form.y, form.w and form.h.
                     form.btnMax.PerformClick()
                     Assert.Equal("1", form.btnMax.Text)
                     Assert.Equal(New Rectangle(form.x, form.y, form.w, form.h), form.Bounds)
                     Assert.True(form.mainLayout.Visible)
                     Assert.Same(form.mainLayout, form.topPanel.Parent)
                     Assert.Same(form.mainLayout, form.mainPanel.Parent)
                     ' The cell position is (column, row), so the top panel sits in column 1 row 0
                     ' and the main panel in column 1 row 2.
                     Assert.Equal(New TableLayoutPanelCellPosition(1, 0), form.mainLayout.GetPositionFromControl(form.topPanel))
                     Assert.Equal(New TableLayoutPanelCellPosition(1, 2), form.mainLayout.GetPositionFromControl(form.mainPanel))
                     Assert.Equal(Cursors.SizeNS, form.sizeUp1.Cursor)
                     Dim normal = {form.Bounds, form.topPanel.Bounds, form.mainPanel.Bounds}

                     ' Clicking the title toggles the state the same way btnMax does.
                     Raise(form.lblTitle, "OnClick", EventArgs.Empty)
                     Assert.Equal("2", form.btnMax.Text)
                     Assert.Equal(Screen.PrimaryScreen.WorkingArea, form.Bounds)
                     Assert.False(form.mainLayout.Visible)
                     Assert.Same(form, form.topPanel.Parent)
                     Assert.Equal(DockStyle.Top, form.topPanel.Dock)
                     Assert.Same(form, form.mainPanel.Parent)
                     Assert.Equal(Cursors.Arrow, form.sizeUp1.Cursor)

                     form.btnMax.PerformClick()
                     ' Restoring a second time gives back the exact earlier bounds of the form and
                     ' both panels.
                     Assert.Equal(normal, {form.Bounds, form.topPanel.Bounds, form.mainPanel.Bounds})
                 End Sub)
    End Sub

    <Fact>
    Public Sub MinimizeAndClose()
        ' With no window manager here, a shown window is never iconified: the form stays unshown.
        Using form As New Form1()
            Raise(form.btnMin, "OnClick", EventArgs.Empty)
            Assert.Equal(FormWindowState.Minimized, form.WindowState)
            Raise(form.btnClose, "OnClick", EventArgs.Empty)
            ' Clicking btnClose must leave the form disposed even though it was never shown.
            Assert.True(form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub SignInRedirectReturnsHomeWithFragment()
        WithForm(Sub(form, browser)
                     Dim home = browser.Source.AbsoluteUri
                     browser.Source = New Uri("http://reader.example/bdsocial/cordova.html#token=42")
                     Assert.Equal(home & "#token=42", browser.Source.AbsoluteUri)
                     browser.Source = New Uri("http://reader.example/bdsocial/cordova.html")
                     Assert.Equal(home, browser.Source.AbsoluteUri)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ContextMenuIsSuppressed()
        WithForm(Sub(form, browser)
                     ' The value starts as Nothing so that Assert.True also fails when the event
                     ' never fires.
                     Dim handled As Boolean? = Nothing
                     ' This handler is added after Form1's own handler, so it reads Handled after
                     ' Form1 has set it.
                     AddHandler browser.ShowContextMenu, Sub(sender, e) handled = e.Handled
                     Raise(browser, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 10, 10, 0))
                     Assert.True(handled)
                 End Sub)
    End Sub

End Class
