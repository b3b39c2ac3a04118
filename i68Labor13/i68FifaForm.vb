''' <summary>
''' The base window of the game tools: its standard controls, languages, settings, log and the
''' work of checking, installing and uninstalling a patch's files in the game folder.
''' </summary>
Public Class i68FifaForm
    Inherits Form

    ''' <summary>
    ''' One file of a patch: where it lies now (SourceName), its path inside the game folder
    ''' (FileName) and, for an archive entry, the archive it came from (PackFileName).
    ''' </summary>
    Public Class PatchFile
        Public SourceName As String
        Public FileName As String
        Public FileInfo As FileInfo
        Public PackFileName As String
    End Class

    Public Enum FormStatusModes
        Ready
        WorkInProgress
    End Enum

    Public Event ApplicationLanguageChanged As EventHandler
    Public Event GoButtonClick As EventHandler

    Public WithEvents btnGo As New i68BevelButton
    Public WithEvents btnExit As New i68BevelButton
    Public WithEvents btnFlag As New Button
    Public WithEvents btnFifaFS As New Button
    Public WithEvents btnFifaMaster As New Button
    Public WithEvents btnRevMod As New Button
    Public WithEvents cbJobs As New ComboBox
    Public WithEvents lblMain As New Label
    Public WithEvents lblStatus As New Label
    Public WithEvents bbBar As New i68BarBox

    Public Manager As New i68GameManager
    Public trdWork As Thread
    Public isWorkCompleted As Boolean
    Public isWorkInterrupted As Boolean
    Public canOnlyEAFiles As Boolean
    Public canOverwriteFiles As Boolean = True
    Public canModifyDB As Boolean
    Public canModifyLUA As Boolean
    Public RequiresDatabase As Boolean
    Public needBHReferencesRemoval As Boolean
    ''' <summary>The indexes data0.bh to data12.bh to regenerate.</summary>
    Public isBHSelected(12) As Boolean
    Public StartProcess As DateTime

    Public Property DefaultLanguage As ApplicationLanguages = ApplicationLanguages.English
    Public Property LanguagesCount As Integer = 1
    Public Property HasIniFile As Boolean
    Public Property HasJobSelector As Boolean
    ''' <summary>The language of all the program's windows, the one LanguageReader reads.</summary>
    Shared applicationLanguage As ApplicationLanguages = ApplicationLanguages.English
    Dim myStatus As FormStatusModes
    Shared ReadOnly logLock As New Object

    Sub New()
        For Each flatButton In {btnFlag, btnFifaFS, btnFifaMaster, btnRevMod}
            flatButton.FlatStyle = FlatStyle.Flat
            flatButton.BackColor = Color.Transparent
            flatButton.BackgroundImageLayout = ImageLayout.Stretch
        Next
        For Each mainButton In {btnGo, btnExit}
            mainButton.Size = New Size(90, 48)
            mainButton.BorderSize = 5
            mainButton.IsMouseActive = True
            mainButton.HoverColor = Color.Goldenrod
            mainButton.ForeColor = Color.Gold
            mainButton.Font = New Font("Arial Narrow", 14.25!, FontStyle.Bold)
        Next
        For Each textLabel In {lblMain, lblStatus}
            textLabel.BackColor = Color.Transparent
            textLabel.Size = New Size(455, 29)
        Next
        lblMain.Font = New Font("Arial", 12, FontStyle.Bold)
        Controls.AddRange(New Control() {btnGo, btnExit, btnFlag, btnFifaFS, btnFifaMaster, btnRevMod, cbJobs, lblMain, lblStatus, bbBar})
    End Sub

    Public Property CurrentLanguage As ApplicationLanguages
        Get
            Return applicationLanguage
        End Get
        Set(ByVal value As ApplicationLanguages)
            applicationLanguage = value
        End Set
    End Property

    ''' <summary>
    ''' A new reader of the current language's file, PrgData\Lang[N].ini beside the program.
    ''' </summary>
    Public Shared ReadOnly Property LanguageReader As i68IniFile
        Get
            Return New i68IniFile(Application.StartupPath & "\PrgData\Lang" & CInt(applicationLanguage) & ".ini")
        End Get
    End Property

    ''' <summary>
    ''' The current language's text for the key, or the English text when the language has none.
    ''' </summary>
    Public Shared Function LanguageText(ByVal section As String, ByVal key As String, ByVal englishText As String) As String
        Dim reader = LanguageReader
        reader.SectionName = section
        reader.KeyName = key
        Dim text = reader.ReadKey()
        Return If(text = "", englishText, text)
    End Function

    Public Property CurrentStatus As FormStatusModes
        Get
            Return myStatus
        End Get
        Set(ByVal value As FormStatusModes)
            myStatus = value
            RunOnForm(AddressOf SetControls)
        End Set
    End Property

    Public Property ObjectsColor As Color
        Get
            Return btnGo.BackColor
        End Get
        Set(ByVal value As Color)
            btnGo.BackColor = value
            btnExit.BackColor = value
        End Set
    End Property

    Public Property MainLabelText As String
        Get
            Return lblMain.Text
        End Get
        Set(ByVal value As String)
            RunOnForm(Sub() lblMain.Text = value)
        End Set
    End Property

    Public Property CurrentOperationLabelText As String
        Get
            Return lblStatus.Text
        End Get
        Set(ByVal value As String)
            RunOnForm(Sub() lblStatus.Text = value)
        End Set
    End Property

    ''' <summary>Runs the action on the form's thread, so that the workers can change controls.</summary>
    Sub RunOnForm(ByVal action As MethodInvoker)
        If InvokeRequired Then
            Invoke(action)
        Else
            action()
        End If
    End Sub

    ''' <summary>The key of the [Settings] section in Settings.ini beside the program.</summary>
    Function SettingsKey(ByVal keyName As String) As i68IniFile
        Dim settings As New i68IniFile(Application.StartupPath & "\Settings.ini")
        settings.SectionName = "Settings"
        settings.KeyName = keyName
        Return settings
    End Function

    ReadOnly Property ReferencesFileName As String
        Get
            Return Application.StartupPath & "\References.txt"
        End Get
    End Property

    Private Sub i68FifaForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        SetCompatibility()
        InitializeSystem()
    End Sub

    Public Overridable Sub SetCompatibility()
    End Sub

    Public Overridable Sub InitializeSystem()
        If HasIniFile Then
            Manager.GamePath = SettingsKey("GameFolder").ReadKey()
            Dim savedLanguage = SettingsKey("Language").ReadKey()
            CurrentLanguage = If(savedLanguage = "", DefaultLanguage, CType(CInt(savedLanguage), ApplicationLanguages))
        End If
        cbJobs.Visible = HasJobSelector
        RaiseEvent ApplicationLanguageChanged(Me, EventArgs.Empty)
        CurrentStatus = FormStatusModes.Ready
    End Sub

    Public Overridable Sub SetControls()
        If CurrentStatus = FormStatusModes.Ready Then
            btnGo.Enable()
            btnExit.Enable()
        Else
            btnGo.Disable()
            btnExit.Disable()
        End If
    End Sub

    ''' <summary>Saves the current language and shows every text in it.</summary>
    Public Sub UpdateLanguageIO()
        If HasIniFile Then SettingsKey("Language").WriteKey(CStr(CInt(CurrentLanguage)))
        RaiseEvent ApplicationLanguageChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub SetMainToolTips(ByVal tips As ToolTip)
        tips.SetToolTip(btnGo, LanguageText("ToolTips", "GoButton", "Install the loaded files."))
        tips.SetToolTip(btnExit, LanguageText("ToolTips", "ExitButton", "Close the program."))
        tips.SetToolTip(btnFlag, LanguageText("ToolTips", "FlagButton", "Change language."))
    End Sub

    Public Sub ExitApplication()
        Close()
    End Sub

    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGo.Click
        RaiseEvent GoButtonClick(Me, e)
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
        ExitApplication()
    End Sub

    Private Sub btnFlag_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFlag.Click
        CurrentLanguage = CType(CInt(CurrentLanguage) Mod LanguagesCount + 1, ApplicationLanguages)
        UpdateLanguageIO()
    End Sub

    Protected Sub mnuDxExit_Click(ByVal sender As Object, ByVal e As EventArgs)
        ExitApplication()
    End Sub

    Protected Sub mnuDxSearchPath_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using folderDialog As New FolderBrowserDialog
            If folderDialog.ShowDialog(Me) = DialogResult.OK Then
                Manager.GamePath = folderDialog.SelectedPath
                SettingsKey("GameFolder").WriteKey(Manager.GamePath)
            End If
        End Using
    End Sub

    ''' <summary>Appends the line to Log.txt beside the program.</summary>
    Public Sub WriteLogLine(ByVal text As String)
        SyncLock logLock
            File.AppendAllText(Application.StartupPath & "\Log.txt", text & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets each file's FileName to its path relative to the folder it came from (an archive
    ''' entry's archive folder, else folder) and drops the files that are missing.
    ''' </summary>
    Public Sub CheckFiles(ByVal fileList As List(Of PatchFile), ByVal folder As String)
        isWorkInterrupted = False
        For Each myFile In fileList.ToList()
            Dim baseFolder = If(String.IsNullOrEmpty(myFile.PackFileName), folder, Path.GetDirectoryName(myFile.PackFileName)).Replace("\", "/").TrimEnd("/"c) & "/"
            If myFile.SourceName.Replace("\", "/").StartsWith(baseFolder) Then
                myFile.FileName = myFile.SourceName.Substring(baseFolder.Length)
            Else
                myFile.FileName = Path.GetFileName(myFile.SourceName)
            End If
            If Not File.Exists(myFile.SourceName) Then
                WriteLogLine(LanguageText("AppWords", "MissingFile", "File not found, skipped:") & " " & myFile.SourceName)
                fileList.Remove(myFile)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the files into the game folder as the options allow, records each one as a reference
    ''' for the uninstall and regenerates the indexes of the archives that name them.
    ''' </summary>
    Public Sub InstallFiles(ByVal fileList As List(Of PatchFile))
        isWorkInterrupted = False
        If Manager.GamePath = "" Then
            Sentinel.ShowMessage(511)
            isWorkInterrupted = True
            Exit Sub
        End If
        Dim archives = Enumerable.Range(0, isBHSelected.Length).Select(Function(n) Manager.ArchiveEntries(n)).ToList()
        Dim doneCount = 0
        RunOnForm(Sub()
                      bbBar.Maximum = fileList.Count
                      bbBar.Value = 0
                  End Sub)
        For Each myFile In fileList
            If isWorkInterrupted Then Exit For
            Dim target = Manager.GamePath & "\" & myFile.FileName
            Dim extension = Path.GetExtension(myFile.FileName).ToLower()
            Dim entryName = myFile.FileName.Replace("\", "/")
            Dim namingArchives = Enumerable.Range(0, archives.Count).Where(Function(n) archives(n).Contains(entryName, StringComparer.OrdinalIgnoreCase)).ToList()
            CurrentOperationLabelText = myFile.FileName
            If (extension = ".db" OrElse extension = ".dbt" OrElse extension = ".dbc") AndAlso Not canModifyDB Then
            ElseIf (extension = ".lua" OrElse extension = ".rmc") AndAlso Not canModifyLUA Then
            ElseIf canOnlyEAFiles AndAlso namingArchives.Count = 0 Then
            ElseIf File.Exists(target) AndAlso Not canOverwriteFiles Then
            Else
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    File.Copy(myFile.SourceName, target, True)
                    File.AppendAllText(ReferencesFileName, target & Environment.NewLine)
                    namingArchives.ForEach(Sub(n) isBHSelected(n) = True)
                    WriteLogLine(LanguageText("AppWords", "Installed", "Installed") & " " & myFile.FileName)
                Catch ex As Exception
                    WriteLogLine(ex.Message)
                    isWorkInterrupted = True
                End Try
            End If
            doneCount += 1
            RunOnForm(Sub() bbBar.Value = doneCount)
        Next
        RegenerateIndexes()
        WriteLogLine(LanguageText("AppWords", "ElapsedTime", "Elapsed time:") & " " & (DateTime.Now - StartProcess).ToString())
    End Sub

    ''' <summary>Removes the listed files and every recorded reference from the game folder.</summary>
    Public Sub UninstallFiles(ByVal fileList As List(Of PatchFile))
        Dim targets = fileList.Select(Function(myFile) Manager.GamePath & "\" & myFile.FileName).ToList()
        If File.Exists(ReferencesFileName) Then targets.AddRange(File.ReadAllLines(ReferencesFileName))
        For Each target In targets.Where(Function(name) File.Exists(name))
            File.Delete(target)
            WriteLogLine(LanguageText("AppWords", "Removed", "Removed") & " " & target)
        Next
    End Sub

    ''' <summary>
    ''' Writes dataN.bh for each selected archive: its entries that lie loose in the game folder,
    ''' plus the lines it held before unless references are to be removed.
    ''' </summary>
    Public Sub RegenerateIndexes()
        For archiveNumber = 0 To isBHSelected.Length - 1
            Dim indexFileName = Manager.GamePath & "\data" & archiveNumber & ".bh"
            If isBHSelected(archiveNumber) AndAlso File.Exists(Manager.GamePath & "\data" & archiveNumber & ".big") Then
                Dim lines = Manager.ArchiveEntries(archiveNumber).Where(Function(entry) File.Exists(Manager.GamePath & "\" & entry)).ToList()
                If Not needBHReferencesRemoval AndAlso File.Exists(indexFileName) Then lines.AddRange(File.ReadAllLines(indexFileName))
                File.WriteAllLines(indexFileName, lines.Distinct())
            End If
            isBHSelected(archiveNumber) = False
        Next
    End Sub

    ''' <summary>Deletes the record of the installed files.</summary>
    Public Sub DeleteReferences()
        File.Delete(ReferencesFileName)
    End Sub
End Class
