''' <summary>The window, its languages, settings, options and menus.</summary>
Public Class WindowTests
    ''' <summary>
    ''' Reads the private Tipper field by reflection, so renaming it or changing its type breaks
    ''' every tooltip assert.
    ''' </summary>
    Shared Function ToolTipOf(ByVal installer As pelmeVel.Installer, ByVal target As Control) As String
        Dim tips = CType(GetType(pelmeVel.Installer).GetField("Tipper", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(installer), ToolTip)
        Return tips.GetToolTip(target)
    End Function

    <Fact>
    Public Sub StartShowsTextsTooltipsAndMenu()
        If RanInChild(Me) Then Return
        Dim installer = StartInstaller()
        Assert.Equal("LOAD", installer.btnLoad.Text)
        Assert.Equal("GO!", installer.btnGo.Text)
        Assert.Equal("Patch Info's", installer.mnuDxPatch.Text)
        Assert.Equal("Load files to install.", ToolTipOf(installer, installer.btnLoad))
        Assert.Equal("Install the loaded files.", ToolTipOf(installer, installer.btnGo))
        ' Right-clicking the window opens the same menu as mnuDestro.
        Assert.Same(installer.mnuDestro, installer.ContextMenuStrip)
        Assert.True(installer.btnExit.Enabled)
        Assert.True(installer.btnLoad.Visible)
        ' Preview and Uninstall stay off until a load or an install turns them on, as the load and
        ' install tests show.
        Assert.False(installer.btnPreview.Enabled)
        Assert.False(installer.mnuDxUninstall.Enabled)
    End Sub

    <Fact>
    Public Sub LanguageMenuAndFlagChangeTextsAndTheChoiceIsKept()
        If RanInChild(Me) Then Return
        Dim installer = StartInstaller()
        ' One click on the menu changes the button, menu and tooltip texts together.
        installer.mnuDxLanguagesIta.PerformClick()
        Assert.Equal("CARICA", installer.btnLoad.Text)
        Assert.Equal("Esci", installer.mnuDxExit.Text)
        Assert.Equal("Chiudi il programma.", ToolTipOf(installer, installer.btnExit))
        ' Setting CurrentLanguage to English just before Close does not change the next window,
        ' which still opens in Italian, so the kept choice is the one made through the menu.
        installer.CurrentLanguage = ApplicationLanguages.English
        installer.Close()
        installer = StartInstaller()
        Assert.Equal("CARICA", installer.btnLoad.Text)
        ' Each flag click moves to the next language; from Italian, two clicks reach English
        ' again.
        installer.btnFlag.PerformClick()
        Assert.Equal("WCZYTAJ", installer.btnLoad.Text)
        installer.btnFlag.PerformClick()
        Assert.Equal("LOAD", installer.btnLoad.Text)
    End Sub

    <Fact>
    Public Sub MissingLanguageKeyFallsBackToEnglish()
        If RanInChild(Me) Then Return
        ' PrgData lives in the output folder, which Main does not clear between tests, so the
        ' Finally block must restore the Italian file for later tests.
        Dim italian = File.ReadAllLines("PrgData/Lang2.ini")
        File.WriteAllLines("PrgData/Lang2.ini", italian.Where(Function(line) Not line.StartsWith("LoadButton=")))
        Try
            Dim installer = StartInstaller()
            installer.mnuDxLanguagesIta.PerformClick()
            ' Only the missing key falls back to the English text; other keys still come from the
            ' Italian file.
            Assert.Equal("LOAD", installer.btnLoad.Text)
            ' LanguageText is called on the type with a section, a key and an English default, and
            ' returns the current language's text when the key exists.
            Assert.Equal("Caricamento lista file", i68FifaForm.LanguageText("AppWords", "FileListLoading", "Loading file list"))
        Finally
            File.WriteAllLines("PrgData/Lang2.ini", italian)
        End Try
    End Sub

    <Fact>
    Public Sub GameFolderIsSetFromTheMenuAndKept()
        If RanInChild(Me) Then Return
        Dim installer = StartInstaller()
        ' Folder must be set before the click, since the timer fills in the folder dialog with it;
        ' CopyOfGame has already created that folder.
        Answers.Folder = CopyOfGame()
        installer.mnuDxGameFolder.PerformClick()
        Assert.Equal(Answers.Folder, installer.Manager.GamePath)
        installer.Close()
        ' A new window in the same process starts with the folder chosen through the menu.
        installer = StartInstaller()
        Assert.Equal(Answers.Folder, installer.Manager.GamePath)
    End Sub

    <Fact>
    Public Sub OptionsToggleAndRecolour()
        If RanInChild(Me) Then Return
        Dim installer = StartInstaller()
        ' On a fresh window bop0 is off and bop1 is on, so one click each sets canOnlyEAFiles and
        ' clears canOverwriteFiles, and each button takes its own back colour.
        Assert.False(installer.bop2.Enabled)
        installer.bop0.PerformClick()
        Assert.True(installer.canOnlyEAFiles)
        Assert.Equal(Color.FromArgb(200, 10, 150, 70), installer.bop0.BackColor)
        installer.bop1.PerformClick()
        Assert.False(installer.canOverwriteFiles)
        Assert.Equal(Color.FromArgb(200, 190, 10, 40), installer.bop1.BackColor)
    End Sub

    <Fact>
    Public Sub StatusSwitchesTheMainButtons()
        If RanInChild(Me) Then Return
        Dim installer = StartInstaller()
        ' During work both GO! and Exit are disabled; Ready turns Exit back on.
        installer.CurrentStatus = i68FifaForm.FormStatusModes.WorkInProgress
        Assert.False(installer.btnGo.Enabled)
        Assert.False(installer.btnExit.Enabled)
        installer.CurrentStatus = i68FifaForm.FormStatusModes.Ready
        Assert.True(installer.btnExit.Enabled)
    End Sub

    <Fact>
    Public Sub FeaturesShowsTheInfoPageText()
        If RanInChild(Me) Then Return
        Dim installer = StartInstaller()
        installer.mnuDxInfo.PerformClick()
        Dim features = Application.OpenForms.OfType(Of i68ShowForm)().Single()
        Assert.Contains("patch installer for FIFA 13", features.txtView.Text)
        ' The page's HTML list tags are removed before the text is shown.
        Assert.DoesNotContain("<li>", features.txtView.Text)
    End Sub

    <Fact>
    Public Sub LinksOpenTheirPagesInTheBrowser()
        If RanInChild(Me) Then Return
        ' The test relies on links being opened through a program named xdg-open found on PATH;
        ' this script comes first on PATH and appends each URL to pages.txt instead of starting a
        ' browser.
        Directory.CreateDirectory("Browser")
        File.WriteAllText("Browser/xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Path.GetFullPath("Browser") & "/pages.txt""" & vbLf)
        Process.Start("chmod", "+x Browser/xdg-open").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath("Browser") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim installer = StartInstaller()
        For Each link In installer.mnuDxLinks.DropDownItems.OfType(Of ToolStripMenuItem)()
            link.PerformClick()
        Next
        Dim timeLimit = DateTime.Now.AddSeconds(10)
        ' Links open in other processes, so pages.txt is polled for up to ten seconds until it
        ' holds six lines, one per expected link.
        While (Not File.Exists("Browser/pages.txt") OrElse File.ReadAllLines("Browser/pages.txt").Length < 6) AndAlso DateTime.Now < timeLimit
            Thread.Sleep(50)
        End While
        Dim pages = File.ReadAllLines("Browser/pages.txt")
        Assert.Equal(6, pages.Length)
        Assert.Contains("http://www.rsssf.com/nersssf.html", pages)
    End Sub

    <Fact>
    Public Sub ExitButtonAndMenuCloseTheProgram()
        If RanInChild(Me) Then Return
        Dim installer = StartInstaller()
        installer.btnExit.PerformClick()
        Assert.True(installer.IsDisposed)
        ' A second window is started so the menu path to exit is checked on its own.
        installer = StartInstaller()
        installer.mnuDxExit.PerformClick()
        Assert.True(installer.IsDisposed)
    End Sub
End Class
