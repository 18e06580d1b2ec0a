''' <summary>
''' Lets the user choose the interface language and saves the choice. On load it fills ComboBox6
''' with two fixed entries plus any language files found, reads the saved choice from the settings
''' file, and sets the shared CurLang. When the selection changes, and only once ProgLoadComplete
''' holds 7, it recomputes CurLang and writes the choice under the Update section and eight other
''' sections. Setting SelectedIndex during load raises the same handler, so whether that selection
''' is saved depends on ProgLoadComplete at that moment.
''' </summary>
Public Class Form2

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = Form13.Icon
        ComboBox6.Items.Add("English [Default]")
        ComboBox6.Items.Add("Ukrainian")
        Dim rText As String
        ' GetLanguage adds the name of each .vlng file in the Language folder, without its
        ' extension and skipping one named English, to this combo, so those entries start at index
        ' 2.
        GetLanguage(AppPath() & "Language")
        rText = sGetINI(AppPath() & ConfPatch, "Update", "Language", "English [Default]")
        ' Stored older forms are mapped onto combo entries: "Ukraine (Default)" ends as
        ' "ukrainian" after the second LCase, and "English" becomes "English [Default]"; any other
        ' name just ends up lower case.
        rText = Replace(LCase(rText), LCase("Ukraine (Default)"), "Ukrainian")
        rText = Replace(LCase(rText), LCase("English"), "English [Default]")
        ' A matching .vlng file under LangPath wins, and the combo index is left to the search
        ' below.
        If InitFileEX(LangPath & "\" & rText & ".vlng") Then
            CurLang = rText & ".vlng"
        ElseIf LCase(rText) = LCase("Ukrainian") Then
            CurLang = "Ukrainian"
            ComboBox6.SelectedIndex = 1
        Else
            CurLang = "English [Default]"
            ComboBox6.SelectedIndex = 0
        End If
        ' The match ignores case, so the lower-cased rText still finds its entry; the first hit
        ' overrides the index set above, and with no hit that index stands.
        If ComboBox6.Items.Count > 0 Then
            For i As Integer = 0 To ComboBox6.Items.Count - 1
                If LCase(ComboBox6.Items(i).ToString) = LCase(rText) Then
                    ComboBox6.SelectedIndex = i
                    Exit For
                End If
            Next
        Else
            ComboBox6.SelectedIndex = 0
        End If
    End Sub

    Private Sub ComboBox6_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox6.SelectedIndexChanged

        ' Until ProgLoadComplete equals 7, neither CurLang nor the settings file changes.
        If ProgLoadComplete = 7 Then
            ' CurLang gets the file name with ".vlng" only when that file or folder exists under
            ' LangPath. Otherwise it stays the built-in Ukrainian or falls back to the English default.
            CurLang = ComboBox6.Items(ComboBox6.SelectedIndex).ToString
            If InitFileEX(LangPath + "\" + CurLang & ".vlng") Then
                CurLang = CurLang & ".vlng"
            ElseIf CurLang <> "Ukrainian" Then
                CurLang = "English [Default]"
            End If
            ' The entry text is saved as shown, which Form2_Load reads back and matches against
            ' the list.
            writeINI(AppPath() & ConfPatch, "Update", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
            ' Indexes 0 and 1 are the fixed entries, stored as "English" and "Ukraine (Default)";
            ' a language-file entry is stored under its own name.
            Select Case ComboBox6.SelectedIndex
                Case 0
                    writeINI(AppPath() & ConfPatch, "Schedule", "Language", "English")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Fix", "Language", "English")
                    writeINI(AppPath() & ConfPatch, "Calvara Disk Cleaner", "Language", "English")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Optimizer", "Language", "English")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Backup", "Language", "English")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Search", "Language", "English")
                    writeINI(AppPath() & ConfPatch, "Calvara StartUP Manager", "Language", "English")
                    writeINI(AppPath() & ConfPatch, "Calvara Uninstall Manager", "Language", "English")
                Case 1
                    writeINI(AppPath() & ConfPatch, "Schedule", "Language", "Ukraine (Default)")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Fix", "Language", "Ukraine (Default)")
                    writeINI(AppPath() & ConfPatch, "Calvara Disk Cleaner", "Language", "Ukraine (Default)")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Optimizer", "Language", "Ukraine (Default)")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Backup", "Language", "Ukraine (Default)")
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Search", "Language", "Ukraine (Default)")
                    writeINI(AppPath() & ConfPatch, "Calvara StartUP Manager", "Language", "Ukraine (Default)")
                    writeINI(AppPath() & ConfPatch, "Calvara Uninstall Manager", "Language", "Ukraine (Default)")
                Case Else
                    writeINI(AppPath() & ConfPatch, "Schedule", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Fix", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
                    writeINI(AppPath() & ConfPatch, "Calvara Disk Cleaner", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Optimizer", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Backup", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
                    writeINI(AppPath() & ConfPatch, "Calvara Registry Search", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
                    writeINI(AppPath() & ConfPatch, "Calvara StartUP Manager", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
                    writeINI(AppPath() & ConfPatch, "Calvara Uninstall Manager", "Language", ComboBox6.Items(ComboBox6.SelectedIndex).ToString)
            End Select
        End If
    End Sub
End Class
