Module Module1

    ''' <summary>
    ''' Relative to AppPath(), which callers join without adding a separator.
    ''' </summary>
    Public ConfPatch As String = "User Data\Setting.set"

    Public ProgLoadComplete As Integer = 0
    Public CurLang As String
    Public CheckUPDType As Integer = 0

    Public CheckAutoUPDLastVer As Integer = 0
    Public CheckAutoUPDLastFile As Integer = 0


    Public LangPath As String
    Public LanguageBD(388) As String
    ''' <summary>
    ''' True for an existing file or directory, and also for a blank or whitespace-only name.
    ''' </summary>
    Public Function InitFileEX(ByVal FileName As String) As Boolean
        On Error Resume Next
        If Trim(FileName) = "" Then Return True
        If My.Computer.FileSystem.FileExists(FileName) Or My.Computer.FileSystem.DirectoryExists(FileName) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetOSv() As String
        Return My.Computer.Info.OSVersion
    End Function

    ''' <summary>
    ''' With WithEXT False, the text from the last dot onward is removed. For example, "de.vlng"
    ''' gives "de". A name starting with its only dot, such as ".vlng", is kept whole.
    ''' </summary>
    Public Function GetFileNameOnly(ByVal str As String, Optional ByVal WithEXT As Boolean = True) As String
        On Error Resume Next
        Dim pointplace As Integer = 0
        GetFileNameOnly = My.Computer.FileSystem.GetName(str)
        If WithEXT = False Then
            pointplace = GetFileNameOnly.LastIndexOf(".")
            If pointplace > 0 Then
                GetFileNameOnly = Left(GetFileNameOnly, pointplace)
            End If
        End If
    End Function

    ''' <summary>
    ''' The returned Collection is 1-based and holds each control before its children, depth first.
    ''' </summary>
    Public Function EnumerateAllControlsOnAForm(ByVal oForm As Form) As Collection
        'enumerates all control of ANY type on a Form
        'including those sited inside container controls eg. any control in a groupbox or tabcontrol.
        'returns a collection that you can then loop through
        'and process AFTER this function has finished
        'this is called recursively to extract the actuals
        'any non-container site controls

        On Error Resume Next
        Dim oSubControl As Control
        'create the collection that will be returned to contain
        'the actual controls
        Dim oControlsCollection As New Collection
        'process every actual control on the Form
        'and put it through to the controls collection
        'If it's a container style site control then
        'call the private routine to process it
        For Each oSubControl In oForm.Controls
            oControlsCollection.Add(oSubControl)
            If oSubControl.Controls.Count > 0 Then
                EnumerateAllControlsInAContainerControl(oSubControl, oControlsCollection)
            End If
        Next
        Return oControlsCollection
    End Function 'EnumerateAllControlsOnAForm

    ''' <summary>
    ''' Adds to the caller's collection, so the result is one flat list across all nesting levels.
    ''' </summary>
    Public Sub EnumerateAllControlsInAContainerControl(ByVal oContainer As Control, ByRef oCollection As Collection)
        On Error Resume Next
        'this private routine processes the contents of the control container
        'and returns them to the CALLER's collection variable
        ' which has to be explictly returned as the parameter is received BY REFERENCE
        Dim oControl As Control
        For Each oControl In oContainer.Controls
            oCollection.Add(oControl)
            If oControl.Controls.Count > 0 Then
                EnumerateAllControlsInAContainerControl(oControl, oCollection)
            End If
        Next
    End Sub 'EnumerateAllControlsInAContainerControl

    Public Function AppPath() As String
        On Error Resume Next
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' Cuts at the first Chr(0), as profile and shell APIs leave in padded buffers. For example,
    ''' "abc" &amp; Chr(0) &amp; "   " gives "abc". Without a null the text is returned unchanged.
    ''' </summary>
    Public Function TrimNullV(ByVal startstr As String) As String
        On Error Resume Next
        Dim foundpos As Integer
        Dim tempstr As String
        foundpos = InStr(startstr, Chr(0))
        If foundpos Then
            tempstr = Left$(startstr, foundpos - 1)
        Else
            tempstr = startstr
        End If
        TrimNullV = tempstr
    End Function

    ''' <summary>
    ''' Adds each *.vlng base name in path to Form2.ComboBox6. English is skipped because built-in
    ''' item 0 already stands for it.
    ''' </summary>
    Public Function GetLanguage(ByVal path As String) As Integer
        On Error Resume Next
        Dim LnPointPlace As Integer = 0

        If InitFileEX(path) Then
            Dim LangName As String
            For Each fileName As String In My.Computer.FileSystem.GetFiles(path)
                ' GetFiles returns full paths, so only the text after the last directory separator is kept.
                LnPointPlace = fileName.LastIndexOf(IO.Path.DirectorySeparatorChar)
                LangName = Microsoft.VisualBasic.Right(fileName, Len(fileName) - LnPointPlace - 1)
                ' The extension check ignores case. For example, "German.VLNG" adds "German".
                If LCase(Mid(LangName, Len(LangName) - 4, 5)) = LCase(".vlng") Then
                    If Trim(Left(LangName, Len(LangName) - 5)) = "English" Then

                    Else
                        Form2.ComboBox6.Items.Add(Left(LangName, Len(LangName) - 5))
                    End If
                End If
            Next

        End If
    End Function

End Module
