''' <summary>The DB command file PatchData\Patch.dbc applied to the game database stand-in.</summary>
Public Class DatabaseTests
    Shared Function Player(ByVal game As String, ByVal playerId As String) As DataRow
        Dim database As New DataSet
        database.ReadXml(game & "/data/db/fifa_ng_db.xml")
        ' Single throws unless exactly one row matches, so each lookup also requires the player id
        ' to be unique in the saved database.
        Return database.Tables("players").Select("playerid = '" & playerId & "'").Single()
    End Function

    <Fact>
    Public Sub CommandFileSetsTheDatabaseValues()
        If RanInChild(Me) Then Return
        Dim commands As New DataTable
        For Each column In {"id", "command", "dbtable", "keyfield", "keyvalue", "keyfield2", "keyvalue2", "moddingfield", "value"}
            commands.Columns.Add(column, GetType(Object))
        Next
        ' The columns are id, command, table, first key, second key, field to set, and value. For
        ' example, this row sets overallrating to 80 for the player whose playerid is 1 and teamid
        ' is 1.
        commands.Rows.Add(1, "fieldmodify", "players", "playerid", 1, "teamid", 1, "overallrating", 80)
        commands.Rows.Add(2, "fieldmodify", "players", "playerid", 2, "teamid", 2, "overallrating", 75)
        ' With no playerid, this row is matched only on teamid 2. The assertions expect player 2's
        ' potential to become 90.
        commands.Rows.Add(3, "fieldmodify", "players", "playerid", DBNull.Value, "teamid", 2, "potential", 90)
        commands.Rows.Add(4, "recordclone", "players", "playerid", 3, "teamid", 1, "surname", "Clone")
        ' The assertions expect this fielddelete row to be logged as an error and skipped, and
        ' player 3's surname to stay "Smith".
        commands.Rows.Add(5, "fielddelete", "players", "playerid", 3, "teamid", 1, "surname", "")
        ' With no second key, only playerid 3 is matched, so player 3's potential is expected to
        ' become 85.
        commands.Rows.Add(6, "fieldmodify", "players", "playerid", 3, DBNull.Value, DBNull.Value, "potential", 85)
        ' The command file is written as an XLSX workbook under the .dbc name, relative to the
        ' current folder, before the installer starts.
        MiniExcelLibs.MiniExcel.SaveAs("PatchData/Patch.dbc", commands, excelType:=MiniExcelLibs.ExcelType.XLSX)
        Dim game = CopyOfGame()
        Dim installer = StartInstaller()
        installer.Manager.GamePath = game
        installer.AvviaOperazioniDBDeprecated()
        ' Player 3's overallrating is expected to stay 65 and player 2's potential to go from 75
        ' to 90, so only the fieldmodify rows change values.
        Assert.Equal({"80", "75", "75", "90", "65", "Smith", "85"}, {Player(game, "1")("overallrating"), Player(game, "1")("potential"), Player(game, "2")("overallrating"), Player(game, "2")("potential"), Player(game, "3")("overallrating"), Player(game, "3")("surname"), Player(game, "3")("potential")})
        Dim log = LogText()
        Assert.Contains("Table [players]", log)
        Assert.Contains("Searching [playerid] 2 [teamid] 2", log)
        Assert.Contains("Setting [potential] 90", log)
        Assert.Contains("Error found, skipping command line 5", log)
    End Sub

    <Fact>
    Public Sub WithoutCommandFileNothingChanges()
        If RanInChild(Me) Then Return
        Dim game = CopyOfGame()
        Dim installer = StartInstaller()
        installer.Manager.GamePath = game
        installer.AvviaOperazioniDBDeprecated()
        ' 70 is player 1's unchanged rating, which the command file in the other test sets to 80.
        Assert.Equal("70", Player(game, "1")("overallrating"))
        ' The whole log must be this single line, so with no command file nothing besides the
        ' reading notice may be written.
        Assert.Equal("Reading DB command file" & Environment.NewLine, LogText())
    End Sub
End Class
