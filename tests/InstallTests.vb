''' <summary>Install a patch into a copy of the game stand-in as the options allow, and uninstall it.</summary>
Public Class InstallTests
    ''' <summary>
    ''' Each path starts with a slash so it can be appended straight onto the game folder;
    ''' Substring(1) drops that slash where a .bh index lists the path relative to the game folder.
    ''' </summary>
    Const Kit = "/data/sceneassets/kit/kit_1_0_0.rx3"
    Const NewKit = "/data/sceneassets/kit/kit_99_0_0.rx3"
    Const Script = "/data/ui/game/settings.lua"

    ''' <summary>Loads patch.rar for a copy of the game, clicks the options given, then GO!.</summary>
    Shared Function InstallPatch(ByVal game As String, ByVal ParamArray options As String()) As pelmeVel.Installer
        Dim installer = LoadPatch(DataFile("patch.rar"))
        ' GamePath is set on the Manager directly, so no folder dialog has to be answered; an
        ' empty string reaches the install unchanged, as InstallWithoutGameFolderFails needs.
        installer.Manager.GamePath = game
        For Each optionName In options
            CType(installer.Controls(optionName), Button).PerformClick()
        Next
        installer.btnGo.PerformClick()
        ' The asserts below must wait for the worker thread that GO! starts.
        WaitForWork(installer)
        Return installer
    End Function

    <Fact>
    Public Sub InstallCopiesTheFilesTheDefaultOptionsAllow()
        If RanInChild(Me) Then Return
        Dim game = CopyOfGame()
        Dim installer = InstallPatch(game)
        Assert.Equal("patched kit 1" & vbLf, File.ReadAllText(game & Kit))
        Assert.True(File.Exists(game & NewKit))
        Assert.False(File.Exists(game & Script))
        Assert.False(File.Exists(game & "/data/db/patch.dbc"))
        ' data0.bh must hold exactly one line, Kit's path; NewKit is installed but gets no line
        ' there.
        Assert.Equal({Kit.Substring(1)}, File.ReadAllLines(game & "/data0.bh"))
        Assert.Equal(4, installer.bbBar.Value)
        Assert.Equal("Operation succeeded.", installer.lblMain.Text)
        Assert.True(installer.mnuDxUninstall.Enabled)
        Assert.Contains("kit_99_0_0.rx3", LogText())
        Assert.Contains("Elapsed time:", LogText())
    End Sub

    <Fact>
    Public Sub EAOnlyInstallsOnlyFilesTheGameArchivesName()
        If RanInChild(Me) Then Return
        Dim game = CopyOfGame()
        ' The game copy's data0.big lists Kit's path (the preview test reads that entry) but not
        ' NewKit's, so with bop0 clicked only Kit is written.
        InstallPatch(game, "bop0")
        Assert.True(File.Exists(game & Kit))
        Assert.False(File.Exists(game & NewKit))
    End Sub

    <Fact>
    Public Sub WithoutOverwriteAnExistingFileIsKept()
        If RanInChild(Me) Then Return
        Dim game = CopyOfGame()
        ' File.WriteAllText does not create folders, so Kit's folder is made first.
        Directory.CreateDirectory(Path.GetDirectoryName(game & Kit))
        File.WriteAllText(game & Kit, "old kit")
        ' On a fresh window bop1 clears canOverwriteFiles, so the existing Kit survives while
        ' NewKit, which has no file yet, is still written.
        InstallPatch(game, "bop1")
        Assert.Equal("old kit", File.ReadAllText(game & Kit))
        Assert.True(File.Exists(game & NewKit))
    End Sub

    <Fact>
    Public Sub AllowLuaInstallsScripts()
        If RanInChild(Me) Then Return
        Dim game = CopyOfGame()
        InstallPatch(game, "bop3")
        Assert.Equal("-- patched settings" & vbLf, File.ReadAllText(game & Script))
        ' The script's path goes into data1.bh, not data0.bh; Contains allows other lines there.
        Assert.Contains(Script.Substring(1), File.ReadAllLines(game & "/data1.bh"))
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheInstalledFilesAndTheirIndexLines()
        If RanInChild(Me) Then Return
        Dim game = CopyOfGame()
        Dim installer = InstallPatch(game)
        installer.mnuDxUninstall.PerformClick()
        WaitForWork(installer)
        Assert.False(File.Exists(game & Kit))
        Assert.False(File.Exists(game & NewKit))
        ' The index file stays but is left with no lines.
        Assert.Empty(File.ReadAllLines(game & "/data0.bh"))
        ' Main deletes References.txt before each test, so its absence reflects this run only.
        Assert.False(File.Exists("References.txt"))
        Assert.Equal("Operation succeeded.", installer.lblMain.Text)
    End Sub

    <Fact>
    Public Sub InstallWithoutGameFolderFails()
        If RanInChild(Me) Then Return
        Dim installer = InstallPatch("")
        ' The timer in Answers reads and closes the message box; exactly one message must appear.
        Assert.Equal({"The main game folder is not set: set it from the menu first."}, Answers.Messages)
        Assert.Equal("Operation failed.", installer.lblMain.Text)
        Assert.False(File.Exists("References.txt"))
    End Sub
End Class
