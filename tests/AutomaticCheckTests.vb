Imports Xunit

Public Class AutomaticCheckTests
    Sub New()
        ForgetSettings()
        LocalFile("Lib\old.dll", "old")
    End Sub

    ''' <summary>Starts Update.exe as the suite's programs do for the automatic check.</summary>
    Private Function StartAutomaticCheck(port As Integer) As Process
        Dim info As New ProcessStartInfo(Folder() & "Update.exe", "startAUTO;Calvara Registry Fix;CheckComp") With {.UseShellExecute = False}
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port & "/"
        Return Process.Start(info)
    End Function

    Private Function WindowShown() As Boolean
        Dim search = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ""Update Software""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim found = search.StandardOutput.ReadToEnd()
        search.WaitForExit()
        Return found.Trim() <> ""
    End Function

    <Fact>
    Sub TheUpdaterEndsByItselfUnlessThereIsAnUpdate()
        Publish("3.5.0", "", {("Lib\old.dll", "old"), ("Config.set", "c"), ("Uninstall.exe", "u")})
        Assert.True(StartAutomaticCheck(UseServer()).WaitForExit(30000), "nothing to update")
        Assert.True(StartAutomaticCheck(UseServer(reachable:=False)).WaitForExit(30000), "server unreachable")

        Publish("3.5.0", "", {("Lib\old.dll", "changed"), ("Config.set", "c"), ("Uninstall.exe", "u")})
        Using updater = StartAutomaticCheck(UseServer())
            Try
                Assert.True(WaitFor(Function() WindowShown() OrElse updater.HasExited), "no window")
                Assert.False(updater.HasExited)
            Finally
                If Not updater.HasExited Then updater.Kill()
            End Try
        End Using
    End Sub
End Class
