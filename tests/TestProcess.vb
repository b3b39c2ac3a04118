<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs each test as the program runs: in a process of its own started from the test output
''' folder, so that Application.StartupPath holds PrgData and PatchData as beside pelmeVel.exe.
''' The test host calls RanInChild, which starts "mono pelmeVel.Tests.exe Class Test"; Main then
''' runs the test body there on a clean folder, and its failure fails the test.
''' </summary>
Public Module TestProcess
    ReadOnly OutputFolder As String = Path.GetDirectoryName(New Uri(GetType(TestProcess).Assembly.CodeBase).LocalPath)

    Public Function RanInChild(ByVal test As Object, <Runtime.CompilerServices.CallerMemberName> Optional ByVal testName As String = "") As Boolean
        If Path.GetFileName(Application.ExecutablePath) = "pelmeVel.Tests.exe" Then Return False
        Dim start As New ProcessStartInfo("mono", "--debug pelmeVel.Tests.exe " & test.GetType().FullName & " " & testName) With {
            .WorkingDirectory = OutputFolder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("HOME") = OutputFolder
        Using child = Process.Start(start)
            Dim output = child.StandardOutput.ReadToEndAsync()
            Dim errors = child.StandardError.ReadToEnd()
            Assert.True(child.WaitForExit(120000), "The test did not end in two minutes.")
            Assert.True(child.ExitCode = 0, errors & output.Result)
        End Using
        Return True
    End Function

    <STAThread>
    Public Sub Main(ByVal args As String())
        For Each leftover In {"Settings.ini", "Log.txt", "References.txt"}
            If File.Exists(leftover) Then File.Delete(leftover)
        Next
        For Each folder In {"PatchData", "Desktop", "Patch", "Browser"}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        Directory.CreateDirectory("PatchData")
        Directory.CreateDirectory("Patch")
        Dim answering As New Threading.Timer(AddressOf Answers.AnswerOpenWindows, Nothing, 200, 200)
        Dim testClass = Type.GetType(args(0))
        Try
            testClass.GetMethod(args(1)).Invoke(Activator.CreateInstance(testClass), Nothing)
        Catch ex As Reflection.TargetInvocationException
            Console.Error.WriteLine(ex.InnerException)
            Environment.Exit(1)
        End Try
        Environment.Exit(0)
    End Sub

    ''' <summary>The Installer as the program starts it: created and shown.</summary>
    Public Function StartInstaller() As pelmeVel.Installer
        Dim installer As New pelmeVel.Installer
        installer.Show()
        Application.DoEvents()
        Return installer
    End Function

    ''' <summary>The Installer's list of patch files.</summary>
    Public Function PatchFileList(ByVal installer As pelmeVel.Installer) As List(Of i68FifaForm.PatchFile)
        Return CType(GetType(pelmeVel.Installer).GetField("PatchFileList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(installer), List(Of i68FifaForm.PatchFile))
    End Function

    ''' <summary>Starts the Installer and loads the files through LOAD and its file dialog.</summary>
    Public Function LoadPatch(ByVal ParamArray fileNames As String()) As pelmeVel.Installer
        Dim installer = StartInstaller()
        Answers.FileNames = fileNames
        installer.btnLoad.PerformClick()
        WaitForWork(installer)
        Return installer
    End Function

    ''' <summary>Keeps the window's messages flowing until the Installer's worker thread ends.</summary>
    Public Sub WaitForWork(ByVal installer As pelmeVel.Installer)
        Dim timeLimit = DateTime.Now.AddSeconds(60)
        While installer.trdWork IsNot Nothing AndAlso installer.trdWork.IsAlive AndAlso DateTime.Now < timeLimit
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Application.DoEvents()
    End Sub

    ''' <summary>A copy of the game stand-in stubs/FIFA13, in the folder Desktop/Game of the child's home.</summary>
    Public Function CopyOfGame() As String
        Dim game = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Game")
        For Each stubFile In Directory.GetFiles(Path.Combine(OutputFolder, "FIFA13"), "*", SearchOption.AllDirectories)
            Dim target = game & stubFile.Substring(Path.Combine(OutputFolder, "FIFA13").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(stubFile, target)
        Next
        Return game
    End Function

    ''' <summary>Writes a file of the patch folder Patch and returns its path.</summary>
    Public Function PatchFile(ByVal name As String, Optional ByVal text As String = "patch file") As String
        Dim fileName = Path.Combine(OutputFolder, "Patch", name)
        File.WriteAllText(fileName, text)
        Return fileName
    End Function

    Public Function DataFile(ByVal name As String) As String
        Return Path.Combine(OutputFolder, "Data", name)
    End Function

    Public Function LogText() As String
        Return File.ReadAllText(Path.Combine(OutputFolder, "Log.txt"))
    End Function
End Module

''' <summary>
''' Answers the windows that a test opens, as a user would: a message box is read and closed; the
''' file dialog gets FileNames typed in and is opened; the folder dialog gets Folder selected and
''' is confirmed.
''' </summary>
Public Class Answers
    Public Shared Messages As New List(Of String)
    Public Shared FileNames As String()
    Public Shared Folder As String
    Shared ReadOnly answered As New HashSet(Of Form)

    Shared Sub AnswerOpenWindows(ByVal state As Object)
        Dim openForms As Form()
        Try
            openForms = Application.OpenForms.Cast(Of Form)().ToArray()
        Catch ex As InvalidOperationException
            Exit Sub
        End Try
        For Each window In openForms.Where(Function(form) form.Visible AndAlso form.Modal AndAlso Not answered.Contains(form))
            Dim windowType = window.GetType()
            If windowType.Name = "MessageBoxForm" Then
                SyncLock Messages
                    Messages.Add(CStr(windowType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(window)))
                End SyncLock
            ElseIf window.Controls.OfType(Of TreeView)().Any() Then
                Dim folders = window.Controls.OfType(Of TreeView)().First()
                window.Invoke(Sub() folders.GetType().GetMethod("SetSelectedPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(folders, {Folder}))
            ElseIf window.Controls.OfType(Of ComboBox)().Any(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown) Then
                window.Invoke(Sub() window.Controls.OfType(Of ComboBox)().First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown).Text = String.Join(" ", FileNames.Select(Function(name) """" & name & """")))
            Else
                Continue For
            End If
            answered.Add(window)
            window.BeginInvoke(Sub() If window.AcceptButton IsNot Nothing Then window.AcceptButton.PerformClick() Else window.DialogResult = DialogResult.OK)
        Next
    End Sub
End Class
