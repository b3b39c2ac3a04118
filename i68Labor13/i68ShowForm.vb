''' <summary>
''' Shows a patch's files (a preview: the list, and the selected file as a picture or as text), the
''' program's features page, or a patch's readme.
''' </summary>
Public Class i68ShowForm
    Inherits Form

    Public Enum InfoModes
        Preview
        Features
        Readme
    End Enum

    ''' <summary>
    ''' Preview is the default, so the form lists FileList unless the caller sets another mode
    ''' before showing it.
    ''' </summary>
    Public CurrentMode As InfoModes = InfoModes.Preview
    Public CurrentFileName As String
    ''' <summary>
    ''' The list box is filled from this list in the same order, so a list box index also indexes
    ''' FileList.
    ''' </summary>
    Public FileList As New List(Of i68FifaForm.PatchFile)
    Public WithEvents lstFiles As New ListBox
    Public picView As New PictureBox
    Public txtView As New TextBox

    Sub New()
        Size = New Size(700, 480)
        txtView.Multiline = True
        txtView.ReadOnly = True
        txtView.ScrollBars = ScrollBars.Both
        txtView.Dock = DockStyle.Fill
        picView.Dock = DockStyle.Fill
        picView.SizeMode = PictureBoxSizeMode.Zoom
        picView.Visible = False
        lstFiles.Dock = DockStyle.Left
        lstFiles.Width = 240
        Controls.AddRange(New Control() {txtView, picView, lstFiles})
    End Sub

    Private Sub i68ShowForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Text = Path.GetFileName(CurrentFileName)
        Select Case CurrentMode
            Case InfoModes.Features
                lstFiles.Visible = False
                ' Tags are removed first and entities decoded afterwards, so an encoded "&lt;"
                ' turns into "<" without being stripped as a tag.
                ShowText(Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(CurrentFileName), "<[^>]*>", "")).Trim())
            Case InfoModes.Readme
                lstFiles.Visible = False
                ShowText(File.ReadAllText(CurrentFileName))
            Case Else
                lstFiles.Items.AddRange(FileList.Select(Function(myFile) myFile.FileName).ToArray())
                ' If no file's SourceName matches, FindIndex gives -1 and nothing is selected.
                ' Otherwise setting the index raises SelectedIndexChanged, which shows that file.
                lstFiles.SelectedIndex = FileList.FindIndex(Function(myFile) myFile.SourceName = CurrentFileName)
        End Select
    End Sub

    Private Sub lstFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstFiles.SelectedIndexChanged
        ' The guard skips the -1 that an empty selection gives.
        If lstFiles.SelectedIndex >= 0 Then ShowFile(FileList(lstFiles.SelectedIndex))
    End Sub

    ''' <summary>Shows a picture, a text, the entries of a .big, or else the name and size.</summary>
    Sub ShowFile(ByVal myFile As i68FifaForm.PatchFile)
        Select Case Path.GetExtension(myFile.SourceName).ToLower()
            Case ".bmp", ".jpg", ".png"
                Using stream = File.OpenRead(myFile.SourceName), picture = Image.FromStream(stream)
                    ' Image.FromStream needs its stream for the life of the image. Copying into a
                    ' new Bitmap lets the stream and the decoded image be disposed while the copy
                    ' stays on screen.
                    ShowPicture(New Bitmap(picture))
                End Using
            Case ".dds"
                Using stream = File.OpenRead(myFile.SourceName), dds = Pfim.Pfim.FromStream(stream)
                    ' Only Rgba32 becomes 32bpp ARGB; every other Pfim format is read as 24bpp
                    ' RGB.
                    Dim format = If(dds.Format = Pfim.ImageFormat.Rgba32, Imaging.PixelFormat.Format32bppArgb, Imaging.PixelFormat.Format24bppRgb)
                    ' The pixel array is pinned so that the garbage collector cannot move it while
                    ' the Bitmap reads from its address.
                    Dim pixels = Runtime.InteropServices.GCHandle.Alloc(dds.Data, Runtime.InteropServices.GCHandleType.Pinned)
                    Try
                        Using picture As New Bitmap(dds.Width, dds.Height, dds.Stride, format, pixels.AddrOfPinnedObject())
                            ' The copy owns its own pixels, so it remains valid after the handle
                            ' is freed below.
                            ShowPicture(New Bitmap(picture))
                        End Using
                    Finally
                        pixels.Free()
                    End Try
                End Using
            Case ".lua", ".ini", ".txt", ".nfo", ".dat", ".dbt", ".dbs"
                ShowText(File.ReadAllText(myFile.SourceName))
            Case ".big"
                ShowText(String.Join(Environment.NewLine, i68GameManager.ReadBigEntries(myFile.SourceName)))
            Case Else
                ' Extensions that cannot be previewed show only the name and the size in bytes.
                ShowText(myFile.FileName & "  " & New FileInfo(myFile.SourceName).Length & " bytes")
        End Select
    End Sub

    Sub ShowText(ByVal fileText As String)
        txtView.Text = fileText
        ' Select(0, 0) puts the caret at the start with no text selected.
        txtView.Select(0, 0)
        txtView.Visible = True
        ' Both views fill the same area, so exactly one of them is visible at a time.
        picView.Visible = False
    End Sub

    Sub ShowPicture(ByVal picture As Image)
        picView.Image = picture
        picView.Visible = True
        txtView.Visible = False
    End Sub
End Class
