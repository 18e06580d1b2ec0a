Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports WindowsApplication1

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's forms on one thread with a message loop, as the program's own start does,
''' and sends every web request of the test process to a proxy on this machine's loopback.
''' </summary>
Friend Module Harness
    Private ReadOnly Pump As Control = StartPump()

    Private Function StartPump() As Control
        ' xunit's own AppDomain has a base folder without the trailing separator that the
        ' program's process has and that AppPath()'s callers rely on: Mono's setup is set to match.
        Dim setup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        setup.ApplicationBase = IO.Path.GetFullPath(setup.ApplicationBase) & "/"
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & FreePort())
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
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Polls a condition on the forms' thread until it holds or the time is up.</summary>
    Function WaitFor(f As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do
            If OnUi(f) Then Return True
            Thread.Sleep(100)
        Loop While Date.Now < until
        Return False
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

    Sub CloseUpdater(f As Form13)
        OnUi(Sub() f.Close())
    End Sub
End Module
