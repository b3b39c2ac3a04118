''' <summary>
''' The game the tools work on: its version, its folder, the entries of its .big archives and its
''' database.
''' </summary>
Public Class i68GameManager
    Public Enum GameVersions
        Fifa2013 = 2013
    End Enum

    Public GameVersionFor As GameVersions = GameVersions.Fifa2013
    Public IsGameVersionStrict As Boolean
    ''' <summary>The game's main folder; "" until it is set.</summary>
    Public GamePath As String = ""

    ''' <summary>The program's data folder, PrgData beside the program.</summary>
    Public ReadOnly Property ResourcesPath As String
        Get
            Return Application.StartupPath & "\PrgData"
        End Get
    End Property

    ''' <summary>The entry names of the game's dataN.big, or none when it is missing.</summary>
    Public Function ArchiveEntries(ByVal archiveNumber As Integer) As List(Of String)
        Dim bigFileName = GamePath & "\data" & archiveNumber & ".big"
        If GamePath = "" OrElse Not File.Exists(bigFileName) Then Return New List(Of String)
        Return ReadBigEntries(bigFileName)
    End Function

    ''' <summary>
    ''' The entry names of a BIG archive: "BIGF", the total size, then big-endian the entry count
    ''' and the header size, and per entry its offset, its size and its name ending in a zero byte.
    ''' </summary>
    Public Shared Function ReadBigEntries(ByVal bigFileName As String) As List(Of String)
        Dim entries As New List(Of String)
        Using reader As New BinaryReader(File.OpenRead(bigFileName))
            reader.ReadBytes(8)
            Dim countBytes = reader.ReadBytes(4)
            Array.Reverse(countBytes)
            reader.ReadBytes(4)
            For entry = 1 To BitConverter.ToInt32(countBytes, 0)
                reader.ReadBytes(8)
                Dim name As New List(Of Byte)
                Dim nameByte = reader.ReadByte()
                While nameByte <> 0
                    name.Add(nameByte)
                    nameByte = reader.ReadByte()
                End While
                entries.Add(Text.Encoding.ASCII.GetString(name.ToArray()))
            Next
        End Using
        Return entries
    End Function

    ''' <summary>
    ''' Sets field to value in every row of the table whose keyfield is keyvalue and, when keyfield2
    ''' is not empty, whose keyfield2 is keyvalue2; then saves the database. The database is the
    ''' DataSet XML file data\db\fifa_ng_db.xml in the game folder.
    ''' </summary>
    Public Sub SetDBValue(ByVal table As String, ByVal keyfield As String, ByVal keyvalue As String, ByVal keyfield2 As String, ByVal keyvalue2 As String, ByVal field As String, ByVal value As String)
        Dim databaseFileName = GamePath & "\data\db\fifa_ng_db.xml"
        Dim database As New DataSet
        database.ReadXml(databaseFileName)
        For Each row As DataRow In database.Tables(table).Rows
            If CStr(row(keyfield)) = keyvalue AndAlso (keyfield2 = "" OrElse CStr(row(keyfield2)) = keyvalue2) Then row(field) = value
        Next
        database.WriteXml(databaseFileName)
    End Sub
End Class
