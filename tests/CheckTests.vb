Imports System.IO
Imports System.Text
Imports WindowsApplication1
Imports Xunit

''' <summary>
''' These tests check what the window shows once its check for updates ends: the status, the news,
''' the last version and the files listed to fetch. Check opens the window, waits for the check,
''' reads the three texts and the list on the forms' thread, and closes the window even when a step
''' fails. The constructor leaves one old component and one language file locally, so each published
''' list is compared against a known folder.
''' </summary>
Public Class CheckTests
    Sub New()
        ForgetSettings()
        LocalFile("Uninstall.exe", Nothing)
        LocalFile("Lib\new.dll", Nothing)
        LocalFile("Lib\old.dll", "old")
        LocalFile("Language\german.vlng", "[UPDATE]")
    End Sub

    Private Function Check(Optional reachable As Boolean = True) As String()
        UseServer(reachable)
        Dim form = OpenUpdater()
        Try
            WaitForCheck(form)
            Return OnUi(Function() {form.Label1.Text, form.TextBox1.Text, form.Label5.Text}).Concat(Listed(form)).ToArray()
        Finally
            CloseUpdater(form)
        End Try
    End Function

    <Fact>
    Sub ANewVersionIsShownWithItsNewsAndTheFilesToFetch()
        Publish("3.6.0", "Faster scans.", {("Calvara Registry Fix.exe", "new"), ("Uninstall.exe", "u"), ("Config.set", "c"),
                                           ("Lib\new.dll", "new"), ("Language\german.vlng", "[UPDATE]")})
        ' german.vlng is left out because its local bytes match the published MD5. Lib\new.dll is
        ' listed because it is missing here.
        Assert.Equal({"Available new version!", "Faster scans.", "Last version: 3.6.0", "Calvara Registry Fix.exe", "Lib\new.dll"}, Check())
    End Sub

    <Fact>
    Sub TheCheckBranches()
        Dim components = {("Calvara Registry Fix.exe", "new"), ("Config.set", "c"), ("Lib\old.dll", "changed"), ("Language\german.vlng", "[UPDATE]")}
        Publish("3.5.0", "", components)
        ' A line without its MD5 is no component.
        File.AppendAllText(Folder() & "site/updates.example/download/UPD/LastVerFile.txt", vbCrLf & "Lib\short.dll|About", Encoding.Unicode)
        Assert.Equal({"Available new components!", "Available new components for program. More information on the tab: ""List of downloadable files""",
                     "Last version: 3.5.0", "Lib\old.dll"}, Check())

        ' 3.4.10 is older than 3.5.0, though its digits run longer.
        LocalFile("Lib\old.dll", "changed")
        Publish("3.4.10", "", components)
        ' With old.dll now matching the published content as well, nothing is listed and the news
        ' stays empty.
        Assert.Equal({"Updates not found!", "", "Last version: 3.4.10"}, Check())

        Assert.Equal({"Unable to connect. Check your Internet connection!", "", "Last version: Unknown"}, Check(reachable:=False))

        ' Once Ukrainian is saved, the check reads the news and list with the _ua suffix and shows
        ' its texts in Ukrainian.
        writeINI(Folder() & ConfPatch, "Update", "Language", "Ukrainian")
        Publish("3.6.0", "Швидше.", components, "_ua")
        Assert.Equal({"Доступна нова версія!", "Швидше.", "Остання версія: 3.6.0", "Calvara Registry Fix.exe"}, Check())
    End Sub
End Class
