''' <summary>Load, clear and preview a patch, and show its info.</summary>
Public Class LoadTests
    <Fact>
    Public Sub LoadLooseFilesKeepsThePatchFiles()
        If RanInChild(Me) Then Return
        ' The .txt and .exe files are dropped with no message, and the kept files stay in load
        ' order.
        Dim installer = LoadPatch(PatchFile("kit_5_0_0.rx3"), PatchFile("settings.lua"), PatchFile("patch.txt"), PatchFile("setup.exe"))
        Assert.Equal({"kit_5_0_0.rx3", "settings.lua"}, PatchFileList(installer).Select(Function(myFile) myFile.FileName))
        ' A loaded .lua enables bop3 while bop2 stays off; after loading archives bop2 is on.
        Assert.True(installer.bop3.Enabled)
        Assert.False(installer.bop2.Enabled)
        ' Patch info is enabled although patch.txt is not in the list.
        Assert.True(installer.mnuDxPatch.Enabled)
        ' LOAD is hidden and CLEAR is shown while the list has files; with an empty list LOAD is
        ' visible again.
        Assert.False(installer.btnLoad.Visible)
        Assert.True(installer.btnClear.Visible)
        Assert.True(installer.btnPreview.Enabled)
        Assert.Equal("Operation succeeded.", installer.lblMain.Text)
        Assert.Empty(Answers.Messages)
    End Sub

    <Fact>
    Public Sub LoadArchivesExtractsThemAndReportsTheOneThatCannotBeRead()
        If RanInChild(Me) Then Return
        ' Entries from patch.rar come first, in archive order, then the loose kit; broken.rar adds
        ' nothing and raises the one message.
        Dim installer = LoadPatch(DataFile("patch.rar"), DataFile("broken.rar"), PatchFile("kit_5_0_0.rx3"))
        ' Replace makes the separators uniform, since entry names may hold backslashes.
        Assert.Equal({"data/sceneassets/kit/kit_1_0_0.rx3", "data/sceneassets/kit/kit_99_0_0.rx3", "data/ui/game/settings.lua", "data/db/patch.dbc", "kit_5_0_0.rx3"},
                     PatchFileList(installer).Select(Function(myFile) myFile.FileName.Replace("\", "/")))
        ' Entries are extracted under PatchData in the working folder, which Main recreates empty
        ' for each test.
        Assert.Equal("new kit 99" & vbLf, File.ReadAllText("PatchData/data/sceneassets/kit/kit_99_0_0.rx3"))
        Assert.True(installer.bop2.Enabled)
        Assert.Equal({"This archive cannot be read: " & DataFile("broken.rar")}, Answers.Messages)
    End Sub

    ''' <summary>damaged.rar holds a file "data/sceneassets/ball" and then an entry inside that name.</summary>
    <Fact>
    Public Sub LoadDropsArchiveEntriesThatCouldNotBeExtracted()
        If RanInChild(Me) Then Return
        Dim installer = LoadPatch(DataFile("damaged.rar"))
        ' The full list is asserted, so the entry that failed is removed, not kept unextracted.
        Assert.Equal({"data/sceneassets/kit/kit_7_0_0.rx3"}, PatchFileList(installer).Select(Function(myFile) myFile.FileName.Replace("\", "/")))
        Assert.Contains("File not found, skipped:", LogText())
    End Sub

    <Fact>
    Public Sub LoadWithNothingToInstallSaysSo()
        If RanInChild(Me) Then Return
        ' With only files that cannot be installed, the list stays empty and LOAD stays visible.
        Dim installer = LoadPatch(PatchFile("readme.txt"), PatchFile("setup.exe"))
        Assert.Empty(PatchFileList(installer))
        Assert.True(installer.btnLoad.Visible)
        Assert.Equal({"No file to install was found."}, Answers.Messages)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheList()
        If RanInChild(Me) Then Return
        Dim installer = LoadPatch(PatchFile("kit_5_0_0.rx3"))
        ' CLEAR puts the list and buttons back as they are on a fresh window.
        installer.btnClear.PerformClick()
        Assert.Empty(PatchFileList(installer))
        Assert.True(installer.btnLoad.Visible)
        Assert.False(installer.btnPreview.Enabled)
    End Sub

    <Fact>
    Public Sub PreviewShowsPicturesTextsAndArchiveEntries()
        If RanInChild(Me) Then Return
        ' The three files give a picture, a text with known content, and a game archive.
        Dim installer = LoadPatch(DataFile("kit.dds"), PatchFile("settings.lua", "-- settings"), Path.Combine(CopyOfGame(), "data0.big"))
        installer.btnPreview.PerformClick()
        ' The asserts run right after the click, so the preview must open without blocking; Single
        ' fails if no preview window or more than one is open.
        Dim preview = Application.OpenForms.OfType(Of i68ShowForm)().Single()
        Assert.Equal({"kit.dds", "settings.lua", "data0.big"}, preview.lstFiles.Items.Cast(Of String)())
        Assert.Equal(0, preview.lstFiles.SelectedIndex)
        ' The first file is selected on opening and shown as a picture; its width comes from
        ' kit.dds.
        Assert.Equal(4, preview.picView.Image.Width)
        preview.lstFiles.SelectedIndex = 1
        Assert.Equal("-- settings", preview.txtView.Text)
        ' Selecting the archive shows a text listing of its entry paths.
        preview.lstFiles.SelectedIndex = 2
        Assert.Contains("data/sceneassets/kit/kit_1_0_0.rx3", preview.txtView.Text)
    End Sub

    <Fact>
    Public Sub PatchInfoShowsThePatchText()
        If RanInChild(Me) Then Return
        File.WriteAllText("PatchData/Patch.Txt", "Kits of the season")
        ' The mixed-case Patch.Txt is written before LOAD and passed by full path, as the file
        ' dialog gets typed names.
        Dim installer = LoadPatch(Path.GetFullPath("PatchData/Patch.Txt"), DataFile("kit.dds"))
        installer.mnuDxPatch.PerformClick()
        Assert.Equal("Kits of the season", Application.OpenForms.OfType(Of i68ShowForm)().Single().txtView.Text)
    End Sub
End Class
