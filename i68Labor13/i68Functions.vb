Public Module i68Functions
    ''' <summary>
    ''' Opens the page in the system's browser: on Linux and macOS through xdg-open, which Mono's
    ''' own shell execute does not reach.
    ''' </summary>
    Public Sub ShowWebPage(ByVal url As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", url)
        Else
            Process.Start(url)
        End If
    End Sub
End Module
