''' <summary>
''' The first sheet of an .xlsx file (whatever its extension), read into DataSet.Tables(0) with the
''' header row as column names.
''' </summary>
Public Class XLSXFile
    Public Path As String
    Public FileName As String
    Public DataSet As DataSet

    ''' <summary>Reads the file; False when it is missing or cannot be read.</summary>
    Public Function Load() As Boolean
        Try
            Using stream = File.OpenRead(Path & "\" & FileName)
                DataSet = New DataSet
                DataSet.Tables.Add(MiniExcel.QueryAsDataTable(stream, True, excelType:=ExcelType.XLSX))
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
