' Hosts an Awesomium web view that shows a local HTML page, provides its own title bar and resize
' edges, and links the page to .NET through a global winObj object. The edge and title controls
' start a native move or resize by posting a non-client mouse-down with a hit-test code. btnMax
' switches between the designed layout and one that fills the screen's working area, saving the
' bounds in x, y, w and h. On load the form either reads the file named on the command line into
' txt or registers a file association, then starts WebCore and opens home. Each time a document is
' ready, the page's showScript function receives txt.
Imports Awesomium.Core
Imports System.IO
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' Each mouse-down handler calls ReleaseCapture and then SendMessage, which turns a click on a
    ''' child control into a non-client click on the form so that Windows runs its own move or
    ''' resize loop.
    ''' </summary>
    Declare Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Declare Function ReleaseCapture Lib "user32.dll" () As Boolean

    ''' <summary>
    ''' File URI of the local start page, set in Form1_Load and used by the home button and the
    ''' address redirect.
    ''' </summary>
    Private home As String
    ''' <summary>
    ''' Text of the file passed on the command line, or Nothing; only a non-Nothing value is sent to
    ''' the page.
    ''' </summary>
    Private txt As String
    ''' <summary>
    ''' x, y, h and w hold the bounds saved before the working-area layout is applied, and they are
    ''' restored on the next toggle.
    ''' </summary>
    Public x As Integer
    Public y As Integer
    Public h As Integer
    Public w As Integer

    Public Sub New()
        InitializeComponent()
        ' This runs after InitializeComponent because the session provider is created there; the
        ' cache lives in a Cache folder beside the executable.
        WebSessionProvider1.DataPath = Path.Combine(Application.StartupPath, "Cache")
    End Sub


    ''' <summary>
    ''' &amp;HA1 is WM_NCLBUTTONDOWN and wParam is the hit-test code: 11 is the right edge, 15 the
    ''' bottom, 17 bottom-right, 12 the top, 14 top-right, 13 top-left, 16 bottom-left, 10 the left
    ''' and 2 the caption.
    ''' </summary>
    Private Sub sizeRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles sizeRight1.MouseDown, sizeRight2.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' The control that got the click holds mouse capture, which must be released before
            ' Windows can take over the drag.
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 11, 0)
        End If
    End Sub

    Private Sub sizeDown_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles sizeDown.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 15, 0)
        End If
    End Sub


    Private Sub sizeDownRight_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles sizeDownRight.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 17, 0)
        End If
    End Sub
    Private Sub sizeUp_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles sizeUp1.MouseDown, sizeUp2.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 12, 0)
        End If
    End Sub
    Private Sub sizeUpRight_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles sizeUpRight.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 14, 0)
        End If
    End Sub
    Private Sub sizeUpLeft_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles sizeUpLeft.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 13, 0)
        End If
    End Sub
    Private Sub sizeDownLeft_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles sizeDownLeft.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 16, 0)
        End If
    End Sub

    Private Sub sizeLeft_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles sizeLeft1.MouseDown, sizeLeft2.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 10, 0)
        End If
    End Sub
    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnMin_Click(sender As System.Object, e As System.EventArgs) Handles btnMin.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub


    Private Sub btnMax_Click(sender As System.Object, e As System.EventArgs) Handles btnMax.Click
        ' The button text acts as the state flag: "1" means the designed layout and "2" means
        ' filled; any other text does nothing.
        Select Case btnMax.Text
            Case "1"
                Me.x = Me.Location.X
                Me.y = Me.Location.Y
                Me.h = Me.Height
                Me.w = Me.Width
                ' My.Computer.Screen is the primary screen, and using its working area keeps the
                ' taskbar uncovered.
                Me.Location = New Point(My.Computer.Screen.WorkingArea.X, My.Computer.Screen.WorkingArea.Y)
                Me.Size = New Size(My.Computer.Screen.WorkingArea.Size.Width, My.Computer.Screen.WorkingArea.Size.Height)
                btnMax.Text = "2"
                ' While filled, the title drag and the top-edge resize are unhooked and their
                ' cursors reset, so the window can't be moved or resized from the top; the other
                ' edges stay hooked.
                RemoveHandler Me.lblTitle.MouseDown, AddressOf Me.lblTitle_MouseDown
                RemoveHandler Me.sizeUp1.MouseDown, AddressOf Me.sizeUp_MouseDown
                RemoveHandler Me.sizeUp2.MouseDown, AddressOf Me.sizeUp_MouseDown
                sizeUp1.Cursor = Cursors.Arrow
                sizeUp2.Cursor = Cursors.Arrow
                ' The panels move out of mainLayout onto the form, and topPanel loses 3 pixels
                ' here and gets them back in case "2" so that repeated toggles keep its height
                ' stable.
                Me.mainLayout.Visible = False
                topPanel.Parent = Me
                topPanel.Dock = DockStyle.Top
                topPanel.Height -= 3
                Me.mainPanel.Parent = Me
                Me.mainPanel.Dock = DockStyle.Fill
                ' Docking runs from the back of the z-order, so bringing the Fill panel to the
                ' front makes it take only the space left below topPanel.
                mainPanel.BringToFront()
            Case "2"
                Me.Location = New Point(Me.x, Me.y)
                Me.Size = New Size(Me.w, Me.h)
                btnMax.Text = "1"
                AddHandler Me.lblTitle.MouseDown, AddressOf Me.lblTitle_MouseDown
                AddHandler Me.sizeUp1.MouseDown, AddressOf Me.sizeUp_MouseDown
                AddHandler Me.sizeUp2.MouseDown, AddressOf Me.sizeUp_MouseDown
                sizeUp1.Cursor = Cursors.SizeNS
                sizeUp2.Cursor = Cursors.SizeNS
                Me.mainLayout.Visible = True
                topPanel.Parent = mainLayout
                topPanel.Dock = DockStyle.Fill
                topPanel.Height += 3
                Me.mainPanel.Parent = mainLayout
                Me.mainPanel.Dock = DockStyle.Fill
        End Select
    End Sub

    Private Sub btnHome_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox1.Click
        browser.Source = New Uri(home)
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' File read errors and registry write errors are swallowed, which leaves txt as
            ' Nothing.
            If My.Application.CommandLineArgs.Count > 0 Then
                txt = My.Computer.FileSystem.ReadAllText(My.Application.CommandLineArgs(0))
            Else
                ' The extension maps to a program id whose open command is this executable
                ' followed by the quoted file path, so opening such a file starts the program with
                ' that path as argument 0.
                My.Computer.Registry.ClassesRoot.CreateSubKey(".braleria").SetValue("", "JbReader", RegistryValueKind.String)
                My.Computer.Registry.ClassesRoot.CreateSubKey("JbReader\shell\open\command").SetValue("", Application.ExecutablePath & " ""%l"" ", RegistryValueKind.String)
            End If
        Catch ex As Exception

        End Try

        ' Toggles the layout once at startup.
        Me.btnMax.PerformClick()
        ' WebCore can be initialized only once per process, hence the IsRunning check.
        If Not WebCore.IsRunning Then
            Dim config As WebConfig = New WebConfig()
            config.LogLevel = Awesomium.Core.LogLevel.Verbose
            WebCore.Initialize(config)
        End If
        home = New Uri(Path.Combine(Application.StartupPath, "Assets/index.html")).AbsoluteUri
        browser.Source = New Uri(home)
    End Sub

    Private Sub lblTitle_Click(sender As System.Object, e As System.EventArgs) Handles lblTitle.Click
        Me.btnMax.PerformClick()
    End Sub

    Private Sub lblTitle_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Me.Handle, &HA1, 2, 0)
        End If
    End Sub

    ''' <summary>
    ''' No return type is declared, so this returns Object. It gives the whole file text, or "" on
    ''' cancel or on a read failure, which is logged to the console.
    ''' </summary>
    Public Function OpenFile()
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                Using sr As StreamReader = New StreamReader(OpenFileDialog1.FileName)
                    Return sr.ReadToEnd
                End Using
            Catch ex As Exception
                Console.WriteLine("The file could not be read:")
                Console.WriteLine(ex.Message)

            End Try
        End If

        Return ""

    End Function
    ''' <summary>
    ''' Called from the page as winObj.callOpenFile(); the text comes back to JavaScript as a
    ''' string.
    ''' </summary>
    Private Sub winObj_callOpenFile(ByVal sender As Object, ByVal args As JavascriptMethodEventArgs)
        Try
            If args.MustReturnValue Then
                args.Result = OpenFile().ToString
            End If
        Catch ex As Exception
            MessageBox.Show("打开文件出现错误！" & ex.Message)
        End Try
    End Sub
    Private Sub winObj_callReload(ByVal sender As Object, ByVal args As JavascriptMethodEventArgs)
        Try
            If args.MustReturnValue Then
                ' True makes the reload ignore the cache.
                browser.Reload(True)
            End If
        Catch ex As Exception
            MessageBox.Show("保存文件出现错误！")
        End Try
    End Sub

    Private Sub winObj_callNavigate(ByVal sender As Object, ByVal args As JavascriptMethodEventArgs)
        Try
            Dim target As Uri = Nothing
            ' Only absolute http or https addresses get through, and they open in the system's
            ' default handler. A missing argument throws and is silently swallowed.
            If Uri.TryCreate(args.Arguments(0).ToString(), UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
                System.Diagnostics.Process.Start(target.AbsoluteUri)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub browser_DocumentReady(ByVal sender As Object, ByVal e As Awesomium.Core.UrlEventArgs) Handles browser.DocumentReady
        ' With True the encoder adds surrounding quotes, so the text a"b becomes
        ' showScript("a\"b"). This runs on every DocumentReady, so the text is sent again after
        ' reloads and redirects.
        If txt IsNot Nothing Then browser.ExecuteJavascript("showScript(" & System.Web.HttpUtility.JavaScriptStringEncode(txt, True) & ")")
    End Sub

    Private Sub Awesomium_Windows_Forms_WebControl_ShowContextMenu(ByVal sender As Object, ByVal e As Awesomium.Core.ContextMenuEventArgs) Handles browser.ShowContextMenu
        ' Marking the event handled suppresses the built-in context menu.
        e.Handled = True
    End Sub

    Private Sub Awesomium_Windows_Forms_WebControl_NativeViewInitialized(sender As System.Object, e As Awesomium.Core.WebViewEventArgs) Handles browser.NativeViewInitialized
        Try
            ' Each method is bound with True, which is what makes args.MustReturnValue true in its
            ' handler.
            Using wObj As Awesomium.Core.JSObject = browser.CreateGlobalJavascriptObject("winObj")
                wObj.Bind("callOpenFile", True, AddressOf winObj_callOpenFile)
                wObj.Bind("callReload", True, AddressOf winObj_callReload)
                wObj.Bind("callNavigate", True, AddressOf winObj_callNavigate)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub Awesomium_Windows_Forms_WebControl_AddressChanged(sender As System.Object, e As Awesomium.Core.UrlEventArgs) Handles browser.AddressChanged
        Console.WriteLine(e.Url)
        ' Only the fragment, if there is one, carries over onto the local home page.
        If e.Url.AbsoluteUri.IndexOf("http://reader.example/bdsocial/cordova.html") >= 0 Then
            ' For example, a matching address ending in #p2 loads home & "#p2".
            browser.Source = New Uri(home & e.Url.Fragment)
        End If
    End Sub

    Private Sub Awesomium_Windows_Forms_WebControl_ConsoleMessage(sender As System.Object, e As Awesomium.Core.ConsoleMessageEventArgs) Handles browser.ConsoleMessage
        ' Messages from the page's console are written to the process console.
        Console.WriteLine(e.Message)
    End Sub
End Class
