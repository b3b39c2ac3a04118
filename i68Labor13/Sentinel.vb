''' <summary>
''' Shows the program's numbered messages in the current language.
''' </summary>
Public Class Sentinel
    ''' <summary>
    ''' Shows the language's [Messages] text for the code (the English text when it has none),
    ''' followed by text.
    ''' </summary>
    Public Shared Sub ShowMessage(ByVal code As Integer, Optional ByVal text As String = "")
        Dim englishText As String
        Select Case code
            Case 511
                englishText = "The main game folder is not set: set it from the menu first."
            Case 551
                englishText = "No file to install was found."
            Case 561
                englishText = "This archive cannot be read:"
            Case Else
                englishText = "Message " & code
        End Select
        MessageBox.Show((i68FifaForm.LanguageText("Messages", CStr(code), englishText) & " " & text).Trim(), Application.ProductName)
    End Sub
End Class
