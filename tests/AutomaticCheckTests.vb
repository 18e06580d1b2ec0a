Imports Xunit

''' <summary>
''' Runs Update.exe as its own process with the command line the suite's programs use for the
''' automatic check, and judges the check by whether the process ends. It must exit within 30
''' seconds when the published components match the local ones or the server can't be reached. Once
''' a component differs, it must stay open and show its window.
''' </summary>
Public Class AutomaticCheckTests
    ''' <summary>The command line with which the suite's programs start the automatic check.</summary>
    Private Const Automatic = "startAUTO;Calvara Registry Fix;CheckComp"

    Sub New()
        ForgetSettings()
        LocalFile("Lib\old.dll", "old")
    End Sub

    <Fact>
    Sub TheUpdaterEndsByItselfUnlessThereIsAnUpdate()
        Publish("3.5.0", "", {("Lib\old.dll", "old"), ("Config.set", "c"), ("Uninstall.exe", "u")})
        Assert.True(StartUpdater(Automatic, UseServer()).WaitForExit(30000), "nothing to update")
        Assert.True(StartUpdater(Automatic, UseServer(reachable:=False)).WaitForExit(30000), "server unreachable")

        Publish("3.5.0", "", {("Lib\old.dll", "changed"), ("Config.set", "c"), ("Uninstall.exe", "u")})
        Using updater = StartUpdater(Automatic, UseServer())
            Try
                ' This waits for either a window or an exit, so an updater that ends early fails
                ' the next assertion at once.
                Assert.True(Eventually(Function() UpdaterWindow() <> "" OrElse updater.HasExited), "no window")
                Assert.False(updater.HasExited)
            Finally
                If Not updater.HasExited Then updater.Kill()
            End Try
        End Using
    End Sub
End Class
