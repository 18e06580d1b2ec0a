Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports WindowsApplication1
Imports Xunit

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's forms on one thread with a message loop, as the program's own start does,
''' and sends every web request of the test process to a proxy on this machine's loopback.
''' </summary>
Friend Module Harness
    Private ReadOnly NoServer As New WebProxy("http://127.0.0.1:" & FreePort())
    Private ReadOnly Pump As Control = StartPump()
    Private ServerPort As Integer = 0

    Private Function StartPump() As Control
        ' xunit's own AppDomain has a base folder without the trailing separator that the
        ' program's process has and that AppPath()'s callers rely on: Mono's setup is set to match.
        Dim setup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        setup.ApplicationBase = IO.Path.GetFullPath(setup.ApplicationBase) & "/"
        WebRequest.DefaultWebProxy = NoServer
        Dim ready As New ManualResetEvent(False)
        Dim c As Control = Nothing
        Dim t As New Thread(Sub()
                                c = New Control()
                                Dim h = c.Handle
                                ready.Set()
                                Application.Run()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.WaitOne()
        Return c
    End Function

    Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Function OnUi(Of T)(f As Func(Of T)) As T
        Return CType(Pump.Invoke(f), T)
    End Function

    Sub OnUi(a As Action)
        Pump.Invoke(a)
    End Sub

    ''' <summary>Runs an action on the forms' thread without waiting, for one that opens a dialog.</summary>
    Sub OnUiLater(a As Action)
        Pump.BeginInvoke(a)
    End Sub

    ''' <summary>Raises a control's Click as a user's click does.</summary>
    Sub Click(c As Control)
        Raise(c, "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>Raises a link label's LinkClicked as a user's click on its link does.</summary>
    Sub ClickLink(l As LinkLabel)
        Raise(l, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(l.Links(0)))
    End Sub

    Private Sub Raise(c As Control, method As String, e As EventArgs)
        c.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>Polls a condition until it holds or the time is up.</summary>
    Function Eventually(f As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do
            If f() Then Return True
            Thread.Sleep(100)
        Loop While Date.Now < until
        Return False
    End Function

    ''' <summary>Polls a condition on the forms' thread until it holds or the time is up.</summary>
    Function WaitFor(f As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Return Eventually(Function() OnUi(f), seconds)
    End Function

    ''' <summary>The program folder, where the program and its stand-ins lie.</summary>
    Function Folder() As String
        Return WindowsApplication1.AppPath()
    End Function

    ''' <summary>Shows the program's main window, the default instance that its start creates.</summary>
    Function OpenUpdater() As Form13
        ' A new start of the program finds no text loaded yet.
        Array.Clear(LanguageBD, 0, LanguageBD.Length)
        Return OnUi(Function()
                        Dim f = WindowsApplication1.My.MyProject.Forms.Form13
                        f.Show()
                        Return f
                    End Function)
    End Function

    ''' <summary>Waits until the window's check for updates has ended.</summary>
    Sub WaitForCheck(f As Form13)
        Assert.True(WaitFor(Function() Not f.Label5.Text.EndsWith(LanguageBD(382))), "the check did not end")
    End Sub

    Sub CloseUpdater(f As Form13)
        Try
            WaitForCheck(f)
        Finally
            OnUi(Sub() f.Close())
        End Try
    End Sub

    Sub ForgetSettings()
        LocalFile(ConfPatch, Nothing)
    End Sub

    ''' <summary>
    ''' Sends the program's requests to the update-server stand-in, started once for the test run,
    ''' or with reachable False to a port where nothing listens. Returns the port.
    ''' </summary>
    Function UseServer(Optional reachable As Boolean = True) As Integer
        If Not reachable Then
            WebRequest.DefaultWebProxy = NoServer
            Return NoServer.Address.Port
        End If
        If ServerPort = 0 Then
            ServerPort = FreePort()
            Dim server = Process.Start(New ProcessStartInfo(Folder() & "UpdateServer.exe", ServerPort & " site") With {.UseShellExecute = False, .WorkingDirectory = Folder()})
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() server.Kill()
            Assert.True(Eventually(Function()
                                       Try
                                           Using c As New Sockets.TcpClient("127.0.0.1", ServerPort)
                                           End Using
                                           Return True
                                       Catch ex As Sockets.SocketException
                                           Return False
                                       End Try
                                   End Function))
        End If
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & ServerPort)
        Return ServerPort
    End Function

    ''' <summary>
    ''' Lays out the update server's data for the stand-in: the last version, the news and the list
    ''' of components (name|description|MD5), each in UTF-16LE, under a language's suffix such as
    ''' "_ua"; each component's bytes as &lt;name&gt;.update on the download host.
    ''' </summary>
    Sub Publish(version As String, news As String, components As (Name As String, Content As String)(), Optional suffix As String = "")
        Dim upd = Folder() & "site/updates.example/download/UPD/"
        Dim download = Folder() & "site/www.softupdates.example/download/UPD/"
        Directory.CreateDirectory(upd)
        Dim lines As New List(Of String)
        For Each c In components
            Dim bytes = Encoding.UTF8.GetBytes(c.Content)
            Dim md5 = BitConverter.ToString(New MD5CryptoServiceProvider().ComputeHash(bytes)).Replace("-", "")
            lines.Add(c.Name & "|About " & c.Name & "|" & md5)
            Dim target = download & c.Name.Replace("\", "/") & ".update"
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.WriteAllBytes(target, bytes)
        Next
        File.WriteAllText(upd & "LastVer.txt", version, Encoding.Unicode)
        File.WriteAllText(upd & "LastVerNews" & suffix & ".txt", news, Encoding.Unicode)
        File.WriteAllText(upd & "LastVerFile" & suffix & ".txt", String.Join(vbCrLf, lines), Encoding.Unicode)
    End Sub

    ''' <summary>Writes a file in the program folder, or removes it when content is Nothing.</summary>
    Sub LocalFile(name As String, content As String)
        Dim file = Folder() & name.Replace("\", "/")
        If content Is Nothing Then
            If IO.File.Exists(file) Then IO.File.Delete(file)
        Else
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, content)
        End If
    End Sub

    ''' <summary>Starts Update.exe as a process of its own, its requests sent to the given port.</summary>
    Function StartUpdater(arguments As String, port As Integer) As Process
        Dim info As New ProcessStartInfo(Folder() & "Update.exe", arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port & "/"
        Return Process.Start(info)
    End Function

    ''' <summary>Runs xdotool, a user's hand on this X display, and returns what it prints.</summary>
    Function XDoTool(arguments As String) As String
        Dim tool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        XDoTool = tool.StandardOutput.ReadToEnd().Trim()
        tool.WaitForExit()
    End Function

    ''' <summary>The X window of a visible updater started as a process of its own, or "".</summary>
    Function UpdaterWindow() As String
        Return XDoTool("search --onlyvisible --name ""Update Software""").Split(ChrW(10)).First()
    End Function

    Function Listed(f As Form13) As String()
        Return OnUi(Function() f.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
    End Function
End Module
