Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports WindowsApplication1
Imports Xunit

''' <summary>
''' These tests check the Language dialog that LinkLabel6 opens, and how a chosen language reaches
''' the settings and the window's texts. Each test works on the settings file under User Data and an
''' emptied Language folder. OpenDialog clicks the link without waiting, reads the dialog's list and
''' current text on the forms' thread, may select an entry, then closes the dialog and waits until
''' it is disposed.
''' </summary>
Public Class LanguageTests
    Private ReadOnly Settings As String
    ''' <summary>
    ''' These are the sections, besides Update, that a language choice also writes its Language key
    ''' to.
    ''' </summary>
    Private ReadOnly Tools As String() = {"Schedule", "Calvara Registry Fix", "Calvara Disk Cleaner", "Calvara Registry Optimizer",
        "Calvara Registry Backup", "Calvara Registry Search", "Calvara StartUP Manager", "Calvara Uninstall Manager"}

    Sub New()
        Settings = Folder() & "User Data\Setting.set"
        ForgetSettings()
        ' The folders that the program makes at its start, before any setting is written.
        Directory.CreateDirectory(Folder() & "Language")
        Directory.CreateDirectory(Folder() & "User Data")
        For Each f In Directory.GetFiles(Folder() & "Language")
            File.Delete(f)
        Next
    End Sub

    Private Sub WriteLanguageFile(name As String, text As String)
        File.WriteAllText(Folder() & "Language/" & name, text, New UTF8Encoding(False))
    End Sub

    ''' <summary>Opens the Language dialog as LinkLabel6 does; returns its list and selection.</summary>
    Private Function OpenDialog(form As Form13, Optional choose As Integer = -1) As String()
        OnUiLater(Sub() Click(form.LinkLabel6))
        Assert.True(WaitFor(Function() Application.OpenForms.OfType(Of Form2).Any(Function(d) d.Visible)))
        Dim dialog = OnUi(Function() Application.OpenForms.OfType(Of Form2).First())
        Dim shown = OnUi(Function()
                             Dim items = dialog.ComboBox6.Items.Cast(Of Object).Select(Function(i) i.ToString).
                                 Concat({dialog.ComboBox6.Text}).ToArray()
                             ' The choice is made by index before closing, and closing the dialog
                             ' is what saves it, as the following asserts show.
                             If choose >= 0 Then dialog.ComboBox6.SelectedIndex = choose
                             dialog.Close()
                             Return items
                         End Function)
        ' LinkLabel6's handler ends by disposing the dialog.
        Assert.True(WaitFor(Function() dialog.IsDisposed))
        Return shown
    End Function

    <Fact>
    Sub ChoosingALanguageFileSavesItForTheUpdaterAndEveryTool()
        WriteLanguageFile("german.vlng", "[UPDATE]" & vbCrLf)
        WriteLanguageFile("English.vlng", "[UPDATE]" & vbCrLf)
        Dim form = OpenUpdater()
        Try
            Dim shown = OpenDialog(form, choose:=2)
            ' The two built-in languages come first, then the files found. English.vlng is not
            ' listed although it was written, so index 2 picks german.
            Assert.Equal({"English [Default]", "Ukrainian", "german", "English [Default]"}, shown)
            Assert.Equal("german", sGetINI(Settings, "Update", "Language", ""))
            For Each tool In Tools
                Assert.Equal("german", sGetINI(Settings, tool, "Language", ""))
            Next
            ' A reopened dialog shows the saved file as its current choice.
            Assert.Equal("german", OpenDialog(form).Last())
        Finally
            CloseUpdater(form)
        End Try
    End Sub

    <Fact>
    Sub TheBuiltInLanguagesSaveTheToolsOwnNames()
        Dim form = OpenUpdater()
        Try
            OpenDialog(form, choose:=1)
            Assert.Equal("Ukrainian", sGetINI(Settings, "Update", "Language", ""))
            ' For a built-in language the tools are given a name of their own, which differs from
            ' the one saved under Update.
            Assert.All(Tools, Sub(tool) Assert.Equal("Ukraine (Default)", sGetINI(Settings, tool, "Language", "")))
            Assert.Equal("Ukrainian", OpenDialog(form, choose:=0).Last())
            ' Index 0 saves the default entry's full text under Update, while the tools get plain
            ' English.
            Assert.Equal("English [Default]", sGetINI(Settings, "Update", "Language", ""))
            Assert.All(Tools, Sub(tool) Assert.Equal("English", sGetINI(Settings, tool, "Language", "")))
        Finally
            CloseUpdater(form)
        End Try
    End Sub

    <Fact>
    Sub TheSavedUkrainianIsShownAtStart()
        ' Ukrainian is saved before the window opens, so the window's texts come from the built-in
        ' Ukrainian strings at start.
        writeINI(Settings, "Update", "Language", "Ukrainian")
        Dim form = OpenUpdater()
        Try
            Assert.Equal("Оновлення програми", OnUi(Function() form.Label3.Text))
            Assert.Equal("Оновити зараз", OnUi(Function() form.LinkLabel1.Text))
            Assert.Equal("Що нового?", OnUi(Function() form.TabPage1.Text))
        Finally
            CloseUpdater(form)
        End Try
    End Sub

    <Fact>
    Sub ASavedLanguageFileIsAppliedAndAMissingKeyKeepsTheEnglishText()
        ' Each key sets one numbered text of the window. 382 is also the text that WaitForCheck
        ' watches for at the end of Label5.
        WriteLanguageFile("german.vlng", "[UPDATE]" & vbCrLf & "362=Aktuelle Version:" & vbCrLf & "364=Was ist neu?" & vbCrLf &
            "366=Dateien" & vbCrLf & "367=Dateiname" & vbCrLf & "368=Beschreibung" & vbCrLf & "372=Portable Version (ZIP)" & vbCrLf &
            "379=Ordner wählen" & vbCrLf & "382=Prüfung..." & vbCrLf)
        writeINI(Settings, "Update", "Language", "german")
        Dim form = OpenUpdater()
        Try
            Assert.Equal("Aktuelle Version: 3.5.0", OnUi(Function() form.Label4.Text))
            Assert.Equal("Portable Version (ZIP)", OnUi(Function() form.LinkLabel4.Text))
            Assert.Equal({"Was ist neu?", "Dateien"}, OnUi(Function() {form.TabPage1.Text, form.TabPage2.Text}))
            Assert.Equal({"Dateiname", "Beschreibung"}, OnUi(Function() {form.ColumnHeader1.Text, form.ColumnHeader2.Text}))
            Assert.Equal("Ordner wählen", OnUi(Function() form.SaveFileDialog1.Title))
            ' The file has no key for LinkLabel1, so the link keeps its English text.
            Assert.Equal("Update NOW", OnUi(Function() form.LinkLabel1.Text))
        Finally
            CloseUpdater(form)
        End Try
    End Sub
End Class
