Public Module i68Functions
    ''' <summary>
    ''' Opens the page in the system's browser.
    ''' </summary>
    Public Sub ShowWebPage(ByVal url As String)
        Process.Start(url)
    End Sub
End Module
