' Lets the user pick game mod files, either loose or packed in RAR archives, sorts them into a
' patch list, and then installs or uninstalls them through methods inherited from the
' i68FifaCompactForm base. Loading, installing and uninstalling each run on a new foreground
' thread kept in trdWork, and each of those worker methods ends by setting the main label and
' calling Abort on that thread. PatchFileList and isPatchLoaded carry the loaded files from
' CaricaFiles and PredisponiFiles to EseguiOperazioni, Disinstalla and the preview window, while
' SetControls shows or hides the buttons from those flags. Every visible text is read from the
' shared LanguageReader, with an English fallback when a key comes back empty.
Imports System.Threading
Imports System.IO
Imports i68Labor13

Public Class Installer
    Inherits i68Labor13.i68FifaCompactForm

    ' Class Variables
    Dim PatchPath As String = Application.StartupPath & "\PatchData"
    ''' <summary>
    ''' Files queued for install, filled only by PredisponiFiles. It is emptied by btnClear and
    ''' after every install attempt, whether it succeeded or failed. Preview reads its first item.
    ''' </summary>
    Dim PatchFileList As New List(Of i68Labor13.i68FifaForm.PatchFile)
    ''' <summary>
    ''' Drives the Load/Clear/Preview state in SetControls. CaricaFiles sets it True only when at
    ''' least one file made it into PatchFileList.
    ''' </summary>
    Dim isPatchLoaded As Boolean = False
    Dim isDBWorkingEnabled As Boolean = False
    Dim isLUAWorkingEnabled As Boolean = False
    ''' <summary>
    ''' Alpha 200 green marks an option that is switched on; the red below marks one that is
    ''' switched off. Both are used by the bop click handlers and ImpostaComandiOpzione.
    ''' </summary>
    Dim colorChecked As Color = Color.FromArgb(200, 10, 150, 70)
    Dim colorUnchecked As Color = Color.FromArgb(200, 190, 10, 40)
    Dim colorPreview As Color = Color.RoyalBlue
    ''' <summary>
    ''' A single ToolTip instance that ImpostaToolTips reconfigures and refills on every language
    ''' change.
    ''' </summary>
    Dim Tipper As New ToolTip
     
    Sub New()
        ' InitializeComponent has to run before ImpostaLayout, because the layout code sets sizes
        ' and positions on the designer-created controls.
        MyBase.New()
        InitializeComponent()
        Me.ImpostaLayout()
        ' These two menu items are wired by hand instead of with Handles clauses, so each
        ' AddHandler must run exactly once or the handler would fire more than once per click.
        AddHandler mnuDxGameFolder.Click, AddressOf mnuDxSearchPath_Click
        AddHandler mnuDxExit.Click, AddressOf mnuDxExit_Click
    End Sub

    '   And our overrides
    Public Overrides Sub InitializeSystem()
        ' The base initialisation runs first, so the inherited flags such as canModifyDB already
        ' hold their values when they are tested below.
        MyBase.InitializeSystem()
        ' Always disable software management to avoid unwanted uninstall/reinstall
        Me.mnuDxUninstall.Enabled = False
        ' When database changes are off, bop2 is disabled before the colors are refreshed.
        ' ImpostaComandiOpzione paints only enabled buttons, so bop2 keeps its disabled look.
        If Me.canModifyDB = False Then
            Me.bop2.Disable()
        End If
        Me.ImpostaComandiOpzione()
    End Sub
    ''' <summary>
    ''' Sets the target game version on the shared Manager and turns the strict version flag off.
    ''' </summary>
    Public Overrides Sub SetCompatibility()
        'Impostiamo la versione di gioco massima e la customizzazione dell'interfaccia
        Manager.GameVersionFor = i68GameManager.GameVersions.Fifa2013
        Manager.IsGameVersionStrict = False
    End Sub
    Public Overrides Sub SetControls()
        ' Uninstall becomes available only after EseguiOperazioni has set isWorkCompleted. Load
        ' and Clear swap visibility so that exactly one of them is shown, and Preview is recolored
        ' every time it is enabled again.
        MyBase.SetControls()
        If isWorkCompleted Then
            Me.mnuDxUninstall.Enabled = True
        Else
            Me.mnuDxUninstall.Enabled = False
        End If
        If isPatchLoaded = False Then
            Me.btnClear.Visible = False
            Me.btnLoad.Visible = True
            Me.btnPreview.Disable()
        Else
            Me.btnLoad.Visible = False
            Me.btnClear.Visible = True
            Me.btnPreview.BackColor = Me.colorPreview
            Me.btnPreview.Enable()
        End If
    End Sub
    '   Eventi form
    Private Sub Installer_ApplicationLanguageChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ApplicationLanguageChanged
        ' Rebuilds tooltips, context menu texts and button captions so that all of them follow the
        ' newly selected language.
        Me.ImpostaToolTips()
        Me.ImpostaMenuContestuale()
        Me.ImpostaTestoControlli()
    End Sub
    Private Sub Installer_GoButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GoButtonClick
        ' The status is set before the thread starts so the form shows itself as busy at once.
        ' IsBackground False makes this a foreground thread, which keeps the process alive until
        ' the install ends, even if the form closes first.
        Me.CurrentStatus = i68FifaForm.FormStatusModes.WorkInProgress
        trdWork = New Thread(AddressOf Me.EseguiOperazioni)
        trdWork.IsBackground = False
        trdWork.Start()
    End Sub
    Private Sub Installer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    Private Sub bop0_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bop0.Click
        ' Flips the inherited flag and repaints the button to match: green when the flag is True,
        ' red when it is False. bop1 to bop3 below follow the same pattern with their own flags.
        canOnlyEAFiles = Not canOnlyEAFiles
        If canOnlyEAFiles Then
            bop0.BackColor = colorChecked
        Else
            bop0.BackColor = colorUnchecked
        End If
    End Sub
    Private Sub bop1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bop1.Click
        ' Toggles the overwrite flag and repaints bop1 to show its new state.
        canOverwriteFiles = Not canOverwriteFiles
        If canOverwriteFiles Then
            bop1.BackColor = colorChecked
        Else
            bop1.BackColor = colorUnchecked
        End If
    End Sub
    Private Sub bop2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bop2.Click
        ' Toggles the database flag. InitializeSystem may have disabled this button earlier.
        canModifyDB = Not canModifyDB
        If canModifyDB Then
            bop2.BackColor = colorChecked
        Else
            bop2.BackColor = colorUnchecked
        End If
    End Sub
    Private Sub bop3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bop3.Click
        ' Toggles the script flag. PredisponiFiles enables this button only when .lua or .rmc
        ' files are loaded.
        canModifyLUA = Not canModifyLUA
        If canModifyLUA Then
            bop3.BackColor = colorChecked
        Else
            bop3.BackColor = colorUnchecked
        End If
    End Sub
    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ' The clearing message is read before the list is emptied so that it can be logged once
        ' the state has been reset.
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Customized.SectionName = "AppWords"
        Customized.KeyName = "Clearing"
        Dim RemovingFilesMessage = Customized.ReadKey()
        Customized = Nothing
        isPatchLoaded = False
        PatchFileList.Clear()
        ' Marks the work as interrupted and does not reset the flag here. A later CaricaFiles run
        ' checks this flag when it chooses between the success label and the failure label.
        isWorkInterrupted = True
        Me.CurrentStatus = i68FifaForm.FormStatusModes.Ready
        WriteLogLine(RemovingFilesMessage)
        WriteLogLine("***************************")
    End Sub
    Private Sub btnLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        ' Reset drops any title, filter and selection left over from an earlier use of the dialog.
        ' The selected names are read later by CaricaFiles on the worker thread, through
        ' fdbOpen.FileNames.
        fdbOpen.Reset()
        fdbOpen.Title = "Open EASport Fifa File"
        fdbOpen.Filter = "FIFA Files|*.rx3;*.dds;*.lua|RX3 Files|*.rx3|BIG Files|*.big|DDS Files|*.dds|RAR Files|*.rar|ALL Files|*.*"
        fdbOpen.FilterIndex = 0
        fdbOpen.Multiselect = True
        ' On Cancel nothing changes: no thread is started and the current list stays as it is.
        If fdbOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.CurrentStatus = i68FifaForm.FormStatusModes.WorkInProgress
            trdWork = New Thread(AddressOf Me.CaricaFiles)
            trdWork.IsBackground = False
            trdWork.Start()
        Else
            Exit Sub
        End If
    End Sub
    Private Sub btnPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreview.Click
        Dim viewForm As New i68ShowForm
        ' Only the first queued file decides whether a preview opens. The extension keeps its
        ' original case, so ".dds" matches but ".DDS" falls to the Else branch and exits. The two
        ' branches with empty bodies simply continue on to show the form.
        Dim kExt As String = Path.GetExtension(PatchFileList(0).FileName)
        If (kExt = ".dds" Or kExt = ".rx3" Or kExt = ".big") Then
        ElseIf (kExt = ".lua" Or kExt = ".ini" Or kExt = ".txt" Or kExt = ".nfo" Or kExt = ".dat" Or kExt = ".dbt" Or kExt = ".dbs" Or kExt = ".bmp" Or kExt = ".jpg" Or kExt = ".png") Then
        Else
            Exit Sub
        End If
        ' The preview form gets the whole list, with the first file's source path as the current
        ' file.
        viewForm.FileList = PatchFileList
        viewForm.CurrentFileName = PatchFileList(0).SourceName
        viewForm.Show(Me)
    End Sub
    Private Sub mnuDxInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDxInfo.Click
        Dim FeaturesForm As New i68ShowForm
        FeaturesForm.CurrentMode = i68ShowForm.InfoModes.Features
        ' Tries Info followed by the current language value and .htm in the resources folder, then
        ' falls back to Info1.htm. If neither file exists, no window opens.
        If IO.File.Exists(Manager.ResourcesPath & "\Info" & Me.CurrentLanguage & ".htm") Then
            FeaturesForm.CurrentFileName = Manager.ResourcesPath & "\Info" & Me.CurrentLanguage & ".htm"
        ElseIf IO.File.Exists(Manager.ResourcesPath & "\Info1.htm") Then
            FeaturesForm.CurrentFileName = Manager.ResourcesPath & "\Info1.htm"
        Else : Exit Sub
        End If
        FeaturesForm.Show(Me)
    End Sub
    Private Sub mnuDxLanguagesIng_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDxLanguagesIng.Click
        ' Each language item sets CurrentLanguage and then calls UpdateLanguageIO; only the
        ' language value differs between the three handlers.
        Me.CurrentLanguage = ApplicationLanguages.English
        Me.UpdateLanguageIO()
    End Sub
    Private Sub mnuDxLanguagesPol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDxLanguagesPol.Click
        Me.CurrentLanguage = ApplicationLanguages.Polish
        Me.UpdateLanguageIO()
    End Sub
    Private Sub mnuDxLanguagesIta_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDxLanguagesIta.Click
        Me.CurrentLanguage = ApplicationLanguages.Italian
        Me.UpdateLanguageIO()
    End Sub
    Private Sub mnuDxLinksFifamania_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDxLinksFifamania.Click
        ' Each Links menu item only opens a fixed web page through ShowWebPage.
        i68Labor13.i68Functions.ShowWebPage("http://www.fifamania.it/")
    End Sub
    Private Sub mnuDxLinksFManiaForum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDxLinksFManiaForum.Click
        i68Labor13.i68Functions.ShowWebPage("http://italia.soccergaming.com/forum/index.php?showforum=163")
    End Sub
    Private Sub mnuDxLinksFifaMaster_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDxLinksFifaMaster.Click
        i68Labor13.i68Functions.ShowWebPage("http://www.fifa-master.com/")
    End Sub
    Private Sub mnuDxLinksFifasoccer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDxLinksFifasoccer.Click
        i68Labor13.i68Functions.ShowWebPage("http://www.fifasoccer.ru/en")
    End Sub
    Private Sub mnuDxLinksRSSSF_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDxLinksRSSSF.Click
        i68Labor13.i68Functions.ShowWebPage("http://www.rsssf.com/nersssf.html")
    End Sub
    Private Sub mnuDxLinksSGForum_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDxLinksSGForum.Click
        i68Labor13.i68Functions.ShowWebPage("http://www.soccergaming.com/forums/forumdisplay.php?f=239")
    End Sub
    Private Sub mnuDxPatch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDxPatch.Click
        Dim PatchForm As New i68ShowForm
        PatchForm.CurrentMode = i68ShowForm.InfoModes.Readme
        ' Patch.Txt is preferred over Info.Txt, both looked up in PatchPath. With neither present,
        ' the readme window is not shown.
        If IO.File.Exists(Me.PatchPath & "\Patch.Txt") Then
            PatchForm.CurrentFileName = Me.PatchPath & "\Patch.Txt"
        ElseIf IO.File.Exists(Me.PatchPath & "\Info.Txt") Then
            PatchForm.CurrentFileName = Me.PatchPath & "\Info.Txt"
        Else : Exit Sub
        End If
        PatchForm.Show(Me)
    End Sub
    Private Sub mnuDxUninstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDxUninstall.Click
        ' Runs Disinstalla on a foreground worker. Unlike the Go handler, it does not set the
        ' status before the thread starts.
        trdWork = New Thread(AddressOf Me.Disinstalla)
        trdWork.IsBackground = False
        trdWork.Start()
    End Sub
    ' Our methods
    Sub AvviaOperazioniDBDeprecated()
        Dim EXECUTING_String As String
        Dim READING_String As String
        Dim LANG_TABLE As String
        Dim LANG_CLONING_FIELD As String
        Dim LANG_CHANGING_FIELD As String
        Dim LANG_SEARCHING_FOR_RECORD As String
        Dim LANG_ERROR_SKIPCOMMAND As String
        Dim LANG_FROM As String
        ' modid and modidfk carry the key values forward across rows. Both start at 0, and their
        ' use is explained at the fieldmodify branch.
        Dim modid As Integer
        Dim modidfk As Integer
        'Impostiamo alcune variabili
        Me.CurrentStatus = i68FifaForm.FormStatusModes.WorkInProgress
        'Recupero le scritte e comandi dai language file
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Customized.SectionName = "AppWords"
        Customized.KeyName = "Executing"
        EXECUTING_String = Customized.ReadKey()
        ' Each label falls back to fixed English text when its language key is empty.
        If EXECUTING_String = "" Then EXECUTING_String = "Applying DB changes"
        Customized.KeyName = "Reading"
        READING_String = Customized.ReadKey()
        If READING_String = "" Then READING_String = "Reading DB command file"
        Customized.KeyName = "Table"
        LANG_TABLE = Customized.ReadKey()
        If LANG_TABLE = "" Then LANG_TABLE = "Table"
        Customized.KeyName = "Cloning"
        LANG_CLONING_FIELD = Customized.ReadKey()
        If LANG_CLONING_FIELD = "" Then LANG_CLONING_FIELD = "Cloning"
        Customized.KeyName = "Changing"
        LANG_CHANGING_FIELD = Customized.ReadKey()
        If LANG_CHANGING_FIELD = "" Then LANG_CHANGING_FIELD = "Setting"
        Customized.KeyName = "Searching"
        LANG_SEARCHING_FOR_RECORD = Customized.ReadKey()
        If LANG_SEARCHING_FOR_RECORD = "" Then LANG_SEARCHING_FOR_RECORD = "Searching"
        Customized.KeyName = "Skipping"
        LANG_ERROR_SKIPCOMMAND = Customized.ReadKey()
        If LANG_ERROR_SKIPCOMMAND = "" Then LANG_ERROR_SKIPCOMMAND = "Error found, skipping command line"
        Customized.SectionName = "MainWords"
        Customized.KeyName = "From"
        LANG_FROM = Customized.ReadKey()
        If LANG_FROM = "" Then LANG_FROM = "to"
        Customized = Nothing
        ' Carichiamo il file da processare (Patch.dbc)
        WriteLogLine(READING_String)
        Dim myDatabasePatcher As New XLSXFile
        myDatabasePatcher.FileName = "Patch.dbc"
        myDatabasePatcher.Path = Me.PatchPath
        ' If the command file fails to load, the method returns with only the reading line logged,
        ' and the status stays WorkInProgress.
        If myDatabasePatcher.Load = False Then Exit Sub
        Me.CurrentOperationLabelText = EXECUTING_String
        WriteLogLine(EXECUTING_String)
        ' Otteniamo la dataview appropriata
        Dim myData As New DataView(myDatabasePatcher.DataSet.Tables(0))
        Dim myPreviousTable As String = ""
        ' Writing into currentRow changes the row in the underlying DataSet table, which lets the
        ' filled-in keys appear in the log lines below.
        For Each currentRow As DataRowView In myData
            If IsDBNull(currentRow("id")) = False Then
                Select Case currentRow("command")
                    Case "fieldmodify"
                        ' An empty keyvalue reuses the last explicit key. For example, row A has
                        ' keyvalue 10, so modid becomes 10. Row B has a null keyvalue and
                        ' keyvalue2 = 3, so it gets 10 and modidfk becomes 3. Row C has both null,
                        ' so it gets 10 and 3. modidfk changes only on rows whose keyvalue is
                        ' null.
                        If IsDBNull(currentRow("keyvalue")) Then
                            currentRow("keyvalue") = modid
                            If IsDBNull(currentRow("keyvalue2")) Then
                                currentRow("keyvalue2") = modidfk
                            Else
                                modidfk = currentRow("keyvalue2")
                            End If
                        Else
                            modid = currentRow("keyvalue")
                        End If
                        Manager.SetDBValue(CStr(currentRow("dbtable")), CStr(currentRow("keyfield")), CStr(currentRow("keyvalue")), currentRow("keyfield2").ToString(), currentRow("keyvalue2").ToString(), CStr(currentRow("moddingfield")), CStr(currentRow("value")))
                        ' The table header is logged only when the table name changes, so
                        ' consecutive rows for the same table are grouped under one header.
                        If myPreviousTable <> currentRow("dbtable") Then
                            WriteLogLine(" ")
                            WriteLogLine(LANG_TABLE & " [" & currentRow("dbtable") & "]")
                            myPreviousTable = currentRow("dbtable")
                        End If
                        WriteLogLine(" ")
                        WriteLogLine(LANG_SEARCHING_FOR_RECORD & " [" & currentRow("keyfield") & "] " & currentRow("keyvalue") & " [" & currentRow("keyfield2") & "] " & currentRow("keyvalue2"))
                        WriteLogLine(LANG_CHANGING_FIELD & " [" & currentRow("moddingfield") & "] " & currentRow("value"))
                    Case "recordclone"
                        If myPreviousTable <> currentRow("dbtable") Then
                            WriteLogLine(" ")
                            WriteLogLine(LANG_TABLE & " [" & currentRow("dbtable") & "]")
                            myPreviousTable = currentRow("dbtable")
                        End If
                        WriteLogLine(" ")
                        WriteLogLine(LANG_SEARCHING_FOR_RECORD & " [" & currentRow("keyfield") & "] " & currentRow("keyvalue") & " [" & currentRow("keyfield2") & "] " & currentRow("keyvalue2"))
                        WriteLogLine(LANG_CLONING_FIELD & " and " & LANG_CHANGING_FIELD & " [" & currentRow("moddingfield") & "] " & currentRow("value"))
                    Case Else
                        WriteLogLine(" ")
                        WriteLogLine(LANG_ERROR_SKIPCOMMAND & " " & currentRow("id"))
                End Select
            End If
        Next
        WriteLogLine("***************************")
    End Sub
    Public Sub CaricaFiles()
        ' Runs on the worker thread started by btnLoad_Click and builds the patch list from the
        ' dialog selection.
        Dim myFileList As List(Of String)
        Dim OK_String As String
        Dim KO_String As String
        Dim LOADING_String As String
        Dim myFile As String
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Customized.SectionName = "MainWords"
        Customized.KeyName = "OperationSucceeded"
        OK_String = Customized.ReadKey()
        If OK_String = "" Then OK_String = "Operation succeeded."
        Customized.KeyName = "OperationFailed"
        KO_String = Customized.ReadKey()
        If KO_String = "" Then KO_String = "Operation failed."
        Customized.SectionName = "AppWords"
        Customized.KeyName = "FileListLoading"
        LOADING_String = Customized.ReadKey()
        If LOADING_String = "" Then LOADING_String = "Loading file list"
        Customized = Nothing
        Me.MainLabelText = LOADING_String
        WriteLogLine(LOADING_String)
        myFileList = New List(Of String)
        ' The dialog names are copied into a List, because PredisponiFiles and the folder lookup
        ' below both work on that list.
        For Each myFile In fdbOpen.FileNames
            myFileList.Add(myFile)
        Next
        PredisponiFiles(myFileList)
        ' CheckFiles receives the folder of the first selected file. The dialog returned OK, so
        ' the list holds at least one name.
        Me.CheckFiles(PatchFileList, IO.Path.GetDirectoryName(myFileList(0)))
        ' An empty result, for example a selection made only of .exe files, shows message 551 and
        ' leaves isPatchLoaded False.
        If PatchFileList.Count > 0 Then
            isPatchLoaded = True
            Me.SetControls()
        Else
            Sentinel.ShowMessage(551, "")
        End If
        ' On failure the status is not set back to Ready; only the failure label is shown.
        If Not isWorkInterrupted Then
            Me.MainLabelText = OK_String
            Me.CurrentStatus = i68FifaForm.FormStatusModes.Ready
        Else
            Me.MainLabelText = KO_String
        End If
        trdWork.Abort()
    End Sub
    Public Sub Disinstalla()
        ' Removes the installed files on the worker thread started from the Uninstall menu. Each
        ' later step runs only while isWorkInterrupted is still False.
        Dim OK_String As String
        Dim KO_String As String
        Dim UNINSTALL_String As String
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Customized.SectionName = "MainWords"
        Customized.KeyName = "OperationSucceeded"
        OK_String = Customized.ReadKey()
        If OK_String = "" Then OK_String = "Operation succeeded."
        Customized.KeyName = "OperationFailed"
        KO_String = Customized.ReadKey()
        If KO_String = "" Then KO_String = "Operation failed."
        Customized.SectionName = "AppWords"
        Customized.KeyName = "Uninstalling"
        UNINSTALL_String = Customized.ReadKey()
        If UNINSTALL_String = "" Then UNINSTALL_String = "Unistalling"
        Customized = Nothing
        Me.MainLabelText = UNINSTALL_String
        ' Set to True before UninstallFiles; EseguiOperazioni sets it to False before installing.
        needBHReferencesRemoval = True
        UninstallFiles(PatchFileList)
        If isWorkInterrupted = False Then
            Dim membro As Integer = 0
            ' Selects isBHSelected entries 0 to 12 inclusive, which is 13 entries, so that
            ' RegenerateIndexes covers all of them.
            While membro <= 12
                isBHSelected(membro) = True
                membro += 1
            End While
            Me.RegenerateIndexes()
        End If
        If isWorkInterrupted = False Then
            ' DeleteReferences runs only after the indexes have been rebuilt without any
            ' interruption.
            Me.DeleteReferences()
        End If
        If isWorkInterrupted = False Then
            Me.MainLabelText = OK_String
            Me.CurrentStatus = i68FifaForm.FormStatusModes.Ready
        Else
            Me.MainLabelText = KO_String
            Me.WriteLogLine(KO_String)
            ' On failure the label is set and the failure is logged. With a debugger attached,
            ' execution stops here.
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End If
        trdWork.Abort()
    End Sub
    Public Sub EseguiOperazioni()
        ' Installs PatchFileList on the worker thread started by the Go button.
        Dim OK_String As String
        Dim KO_String As String
        Dim Install_String As String
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Customized.SectionName = "MainWords"
        Customized.KeyName = "OperationSucceeded"
        OK_String = Customized.ReadKey()
        If OK_String = "" Then OK_String = "Operation succeeded."
        Customized.KeyName = "OperationFailed"
        KO_String = Customized.ReadKey()
        If KO_String = "" Then KO_String = "Operation failed."
        Customized.SectionName = "AppWords"
        Customized.KeyName = "Patching"
        Install_String = Customized.ReadKey()
        If Install_String = "" Then Install_String = "Patching"
        Customized = Nothing
        Me.MainLabelText = Install_String
        ' StartProcess records when the install began, just before InstallFiles runs.
        StartProcess = DateTime.Now
        needBHReferencesRemoval = False
        InstallFiles(PatchFileList)
        ' Both outcomes empty the list and clear isPatchLoaded, so a new Load is needed before the
        ' next run. Only success sets isWorkCompleted, which SetControls uses to enable Uninstall.
        If isWorkInterrupted = False Then
            isPatchLoaded = False
            PatchFileList.Clear()
            isWorkCompleted = True
            Me.CurrentStatus = i68FifaForm.FormStatusModes.Ready
            Me.MainLabelText = OK_String
        Else
            isPatchLoaded = False
            PatchFileList.Clear()
            Me.CurrentStatus = i68FifaForm.FormStatusModes.Ready
            Me.MainLabelText = KO_String
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End If
        trdWork.Abort()
    End Sub
    Sub ImpostaComandiOpzione()
        ' Paints each option button from its flag, but only while the button is enabled; disabled
        ' buttons keep the look they were given when they were disabled.
        If bop0.Enabled Then
            bop0.BackColor = If(canOnlyEAFiles, colorChecked, colorUnchecked)
        End If
        If bop1.Enabled Then
            bop1.BackColor = If(bop1.Enabled And canOverwriteFiles, colorChecked, colorUnchecked)
        End If
        If bop2.Enabled Then
            bop2.BackColor = If(bop2.Enabled And canModifyDB, colorChecked, colorUnchecked)
        End If
        If bop3.Enabled Then
            bop3.BackColor = If(bop3.Enabled And canModifyLUA, colorChecked, colorUnchecked)
        End If

    End Sub
    Sub ImpostaLayout()
        ' SuspendLayout and ResumeLayout group all the size and position changes below into a
        ' single layout pass.
        SuspendLayout()
        KeyPreview = True
        cbJobs.SendToBack()
        ' Keeps the language that was current at construction as the form's default language.
        DefaultLanguage = Me.CurrentLanguage
        Width = 580
        Height = 360
        ' For a centered form, the top edge is halved, which moves the window up; a Top of 300
        ' becomes 150.
        If StartPosition = FormStartPosition.CenterScreen Then
            Top = Top / 2
        End If
        Me.btnFlag.Size = New Size(65, 32)
        Me.btnFlag.Location = New Point(19, 114)
        Me.btnFifaMaster.Size = New Size(65, 65)
        Me.btnFifaMaster.Location = New Point(496, 131)
        Me.btnRevMod.Size = New Size(65, 65)
        Me.btnRevMod.Location = New Point(496, 200)
        Me.btnFifaFS.Size = New Size(65, 32)
        Me.btnFifaFS.Location = New Point(496, 95)
        btnGo.Size = New Size(90, 48)
        ' btnGo and btnLoad get the same size and position, so the two buttons overlap on the
        ' form.
        btnGo.Location = New Point(19, 286)
        btnLoad.Size = New Size(90, 48)
        btnLoad.Location = New Point(19, 286)
        btnExit.Size = New Size(90, 48)
        btnExit.Location = New Point(475, 286)
        btnPreview.Size = New Size(90, 26)
        btnPreview.Location = New Point(21, 151)
        lblMain.Location = New Point(19, 186)
        bbBar.Location = New Point(110, 270)
        BackColor = Color.SlateGray
        ForeColor = Color.Gainsboro
        ObjectsColor = Color.FromArgb(72, 78, 65)
        Me.btnFifaFS.FlatAppearance.MouseOverBackColor = Color.FromArgb(100, 255, 255, 192)
        Me.btnFifaMaster.FlatAppearance.MouseOverBackColor = Color.FromArgb(100, 255, 255, 255)
        Me.btnRevMod.FlatAppearance.MouseOverBackColor = Color.FromArgb(105, 250, 250, 255)
        ' The hover color is a lighter shade of the preview blue.
        btnPreview.HoverColor = ControlPaint.Light(Me.colorPreview, 0.8)
        ResumeLayout()
    End Sub
    Public Sub ImpostaMenuContestuale()
        ' Fills the context menu texts from the ContextMenu section. Any key that returns an empty
        ' string gets the English text instead.
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Dim wordFromLanguage As String = ""
        Customized.SectionName = "ContextMenu"
        Customized.KeyName = "Exit"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            mnuDxExit.Text = wordFromLanguage
        Else
            mnuDxExit.Text = "Exit"
        End If
        Customized.KeyName = "WorkingFolder"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            mnuDxGameFolder.Text = wordFromLanguage
        Else
            mnuDxGameFolder.Text = "Set Working Folder"
        End If
        Customized.KeyName = "Info"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            mnuDxInfo.Text = wordFromLanguage
        Else
            mnuDxInfo.Text = "Features"
        End If
        Customized.KeyName = "Languages"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            mnuDxLanguages.Text = wordFromLanguage
        Else
            mnuDxLanguages.Text = "Languages"
        End If
        Customized.KeyName = "Links"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            mnuDxLinks.Text = wordFromLanguage
        Else
            mnuDxLinks.Text = "Links"
        End If
        Customized.KeyName = "Patch"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            mnuDxPatch.Text = wordFromLanguage
        Else
            mnuDxPatch.Text = "Patch Info's"
        End If
        Customized.KeyName = "Uninstall"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            mnuDxUninstall.Text = wordFromLanguage
        Else
            mnuDxUninstall.Text = "Uninstall Patch"
        End If
        Customized = Nothing
    End Sub
    Public Sub ImpostaTestoControlli()
        ' Fills the button captions from the Controls section, using English fallbacks for empty
        ' keys.
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Dim wordFromLanguage As String = ""
        Customized.SectionName = "Controls"
        Customized.KeyName = "ExitButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            btnExit.Text = wordFromLanguage
        Else
            btnExit.Text = "EXIT"
        End If
        Customized.KeyName = "GoButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            btnGo.Text = wordFromLanguage
        Else
            btnGo.Text = "GO!"
        End If
        Customized.KeyName = "LoadButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            btnLoad.Text = wordFromLanguage
        Else
            btnLoad.Text = "LOAD"
        End If
        Customized.KeyName = "ClearButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            btnClear.Text = wordFromLanguage
        Else
            btnClear.Text = "CLEAR"
        End If
        Customized.KeyName = "PreviewButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            btnPreview.Text = wordFromLanguage
        Else
            btnPreview.Text = "PREVIEW"
        End If
        Customized = Nothing
    End Sub
    Sub ImpostaToolTips()
        ' The delays are in milliseconds: a tip appears after 1 second and stays up for 10
        ' seconds. ShowAlways shows tips even when the form is not the active window.
        Tipper.InitialDelay = 1000
        Tipper.ReshowDelay = 1000
        Tipper.AutoPopDelay = 10000
        Tipper.ShowAlways = True
        Tipper.UseAnimation = True
        Tipper.UseFading = True
        Tipper.IsBalloon = False
        ' The base tooltips are set first; the form-specific texts below are added after them on
        ' the same ToolTip.
        Me.SetMainToolTips(Tipper)
        Dim Customized = i68Labor13.i68FifaForm.LanguageReader
        Dim wordFromLanguage As String = ""
        Customized.SectionName = "ToolTips"
        Customized.KeyName = "Main"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            Tipper.SetToolTip(Me, wordFromLanguage)
        Else
            Tipper.SetToolTip(Me, "Click on right mouse button for features and info's.")
        End If
        Customized.KeyName = "LoadButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            Tipper.SetToolTip(btnLoad, wordFromLanguage)
        Else
            Tipper.SetToolTip(btnLoad, "Load files to install.")
        End If
        Customized.KeyName = "ClearButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            Tipper.SetToolTip(btnClear, wordFromLanguage)
        Else
            Tipper.SetToolTip(btnClear, "Clear loaded file list.")
        End If
        Customized.KeyName = "PreviewButton"
        wordFromLanguage = Customized.ReadKey()
        If wordFromLanguage <> "" Then
            Tipper.SetToolTip(btnPreview, wordFromLanguage)
        Else
            Tipper.SetToolTip(btnPreview, "Show a preview of files to install.")
        End If
        Customized = Nothing
    End Sub
    ''' <summary>
    ''' Sorts the selected paths into PatchFileList and enables the database or script options when
    ''' matching files are found. Loose files are filtered by their lowercased extension. RAR
    ''' archives are copied, listed and extracted, and their entries are filtered by extension.
    ''' </summary>
    Sub PredisponiFiles(ByVal myFileList As List(Of String))
        If myFileList.Count > 0 Then
            ' counter starts at 0 and numbers the temp copies, so the first archive becomes
            ' temp0.rar and the next temp1.rar. An existing copy with the same name is
            ' overwritten.
            Dim counter As Integer
            For Each file As String In myFileList
                Dim myPatchFile As New i68Labor13.i68FifaForm.PatchFile
                myPatchFile.SourceName = file
                myPatchFile.FileInfo = New FileInfo(file)
                Dim kExtension = Path.GetExtension(file).ToLower()
                If kExtension = ".rar" Then
                    Dim RarFile As New i68Labor13.RARWorker
                    Try
                        Dim tempFileName = Me.PatchPath & "\temp" & counter & ".rar"
                        ' counter advances only after a successful copy, so if a copy fails, the
                        ' next archive reuses the same temp name.
                        IO.File.Copy(myPatchFile.SourceName, tempFileName, True)
                        myPatchFile.SourceName = tempFileName
                        counter += 1
                        RarFile.ProgramPath = Application.StartupPath & "\PrgData"
                        RarFile.SourcePath = Path.GetDirectoryName(myPatchFile.SourceName)
                        RarFile.WorkingArchive = Path.GetFileName(myPatchFile.SourceName)
                        RarFile.ShowFileList()
                    Catch ex As Exception
                        ' Any failure while copying or listing shows message 561 with the original
                        ' path, and that archive is skipped without being extracted.
                        Sentinel.ShowMessage(561, file)
                        Continue For
                    End Try
                    ' Entry extensions are compared here without lowercasing. Executables, nested
                    ' archives, documents and images are dropped; every other entry is queued.
                    For Each PatchedFile As String In RarFile.FileList
                        Dim myDataFile As New i68Labor13.i68FifaForm.PatchFile
                        Select Case Path.GetExtension(PatchedFile)
                            Case "", ".exe", ".lnk", ".dll", ".rar", ".zip"
                            Case ".txt", ".doc", ".nfo"
                            Case ".jpg", ".jpeg", ".bmp", ".png", ".psd", ".tif"
                            Case Else
                                ' Entries that would resolve outside PatchPath are skipped. For
                                ' example, an entry "..\x.lua" resolves to the parent folder and
                                ' is not queued.
                                If Not IsInsideFolder(Me.PatchPath, Me.PatchPath & "\" & PatchedFile) Then Continue For
                                myDataFile.SourceName = Me.PatchPath & "\" & PatchedFile
                                myDataFile.FileInfo = New FileInfo(myDataFile.SourceName)
                                ' PackFileName links each extracted entry back to the temp archive
                                ' it came from.
                                myDataFile.PackFileName = myPatchFile.SourceName
                                PatchFileList.Add(myDataFile)
                                ' .dbt and .dbc entries mark the patch as needing the database and
                                ' enable bop2. .rmc and .lua entries enable bop3.
                                If Path.GetExtension(PatchedFile) = ".dbt" Or Path.GetExtension(PatchedFile) = ".dbc" Then
                                    RequiresDatabase = True
                                    bop2.Enabled = True
                                End If
                                If Path.GetExtension(PatchedFile) = ".rmc" Or Path.GetExtension(PatchedFile) = ".lua" Then
                                    bop3.Enabled = True
                                End If
                        End Select
                    Next
                    ' Extraction happens only after every entry has been listed and filtered.
                    RarFile.ExtractFiles()
                ElseIf kExtension = ".zip" Then
                Else
                    Select Case kExtension
                        Case ".exe", ".dll", ".lnk"
                        Case ".ini"
                            ' An .ini file is queued unless it is named patch plus the same
                            ' extension. For example, setup.ini is queued and patch.ini is not.
                            If Path.GetFileName(myPatchFile.SourceName).ToLower <> "patch" & Path.GetExtension(myPatchFile.SourceName) Then PatchFileList.Add(myPatchFile)
                        Case ".txt", ".nfo", ".doc"
                            ' A readme named patch.txt, patch.nfo or patch.doc is not queued, but
                            ' it enables the Patch menu. Other documents are dropped.
                            If Path.GetFileName(myPatchFile.SourceName).ToLower = "patch" & kExtension Then
                                mnuDxPatch.Enabled = True
                            End If
                        ' Database files are always queued and enable the database option.
                        Case ".dbt", ".dbc", ".db"
                            PatchFileList.Add(myPatchFile)
                            RequiresDatabase = True
                            bop2.Enable()
                        Case ".jpg", ".jpeg", ".bmp", ".png"
                            If Path.GetFileName(myPatchFile.SourceName).ToLower <> "patch" & Path.GetExtension(myPatchFile.SourceName) Then
                                ' Of the image files, only the single .bmp name tested here is
                                ' queued; every other image is dropped.
                                If Path.GetFileName(myPatchFile.SourceName).ToLower = "fifa13.bmp" Then
                                    PatchFileList.Add(myPatchFile)
                                End If
                            End If
                        Case ".psd", ".tif"
                        Case ".lua", ".rmc"
                            PatchFileList.Add(myPatchFile)
                            bop3.Enable()
                        ' Any extension not listed above is queued unchanged.
                        Case Else
                            PatchFileList.Add(myPatchFile)
                    End Select
                End If
            Next
        Else
            ' An empty list shows message 551, marks the work as interrupted and exits the
            ' application.
            Sentinel.ShowMessage(551)
            isWorkInterrupted = True
            ExitApplication()
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when candidate resolves to a path under baseFolder. Both paths are made
    ''' absolute, and the base gets exactly one trailing separator. For example, with base
    ''' D:\Tool\PatchData, the path D:\Tool\PatchData\a.lua is inside, while
    ''' D:\Tool\PatchData2\a.lua and D:\Tool\a.lua are not. Case is ignored.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(candidate)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' A path that cannot be resolved makes GetFullPath throw and counts as outside, so
            ' that entry is skipped.
            Return False
        End Try
    End Function
End Class
