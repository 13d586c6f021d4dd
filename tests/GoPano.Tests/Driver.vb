''' <summary>
''' Lays out the files beside the program and runs frmPanorama as the program does, with
''' ShowDialog. The steps run in turn on the form's message loop; each message box or open-file
''' dialog that opens meanwhile is answered with the next answer, a DialogResult or the file
''' names to type, and its caption is kept in Captions. Two timers are used because Mono does
''' not fire a timer again while its own Tick is held in a modal dialog.
''' </summary>
Friend Class Driver
    Public ReadOnly Form As New frmPanorama
    Public ReadOnly Captions As New List(Of String)
    Public ReadOnly SourceDir As String = Path.Combine(Path.GetDirectoryName(SystemProperty.WorkspacePath), "Source")
    Private ReadOnly _answers As New Queue(Of Object)
    Private ReadOnly _steps As New Queue(Of Action)
    Private _failure As Exception
    Private _fileDialogTicks As Integer

    ''' <summary>
    ''' Each row is "file name|display name"; its JPEG is made in the workspace, red, lime and blue
    ''' in turn.
    ''' </summary>
    Public Sub New(ByVal ParamArray rows() As String)
        For Each stale As String In {SystemProperty.WorkspacePath, SourceDir}
            If Directory.Exists(stale) Then Directory.Delete(stale, True)
            Directory.CreateDirectory(stale)
        Next
        File.Delete(SystemProperty.SourceImageDirPath)
        File.Delete(SystemProperty.WindowPositionPath)
        If rows.Length = 0 Then Return
        Dim xml As String = "<Panorama>"
        For i As Integer = 0 To rows.Length - 1
            Dim parts() As String = rows(i).Split("|"c)
            MakeJpeg(Path.Combine(SystemProperty.WorkspacePath, parts(0)), {Color.Red, Color.Lime, Color.Blue}(i Mod 3))
            xml &= "<FileInfo><FileName>" & parts(0) & "</FileName><DisplayName>" & parts(1) & "</DisplayName></FileInfo>"
        Next
        File.WriteAllText(SystemProperty.PanoramaXMLPath, xml & "</Panorama>")
    End Sub

    Public Shared Function MakeJpeg(ByVal file As String, ByVal fill As Color) As String
        Using bmp As New Bitmap(400, 100), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(fill)
            bmp.Save(file, Imaging.ImageFormat.Jpeg)
        End Using
        Return file
    End Function

    Public Function Source(ByVal name As String, ByVal fill As Color) As String
        Return MakeJpeg(Path.Combine(SourceDir, name), fill)
    End Function

    Public Sub Run(ByVal answers() As Object, ByVal ParamArray steps() As Action)
        For Each answer As Object In answers
            _answers.Enqueue(answer)
        Next
        For Each stepAction As Action In steps
            _steps.Enqueue(stepAction)
        Next
        Using stepTimer As New Timer With {.Interval = 50}, answerTimer As New Timer With {.Interval = 50}
            AddHandler stepTimer.Tick, AddressOf NextStep
            AddHandler answerTimer.Tick, AddressOf Answer
            stepTimer.Start()
            answerTimer.Start()
            Form.ShowDialog()
        End Using
        If _failure IsNot Nothing Then Throw New Exception(_failure.Message, _failure)
        Assert.Empty(_answers)
    End Sub

    Private Sub NextStep(ByVal sender As Object, ByVal e As EventArgs)
        If _steps.Count = 0 Then
            Form.Close()
            Return
        End If
        Try
            _steps.Dequeue()()
        Catch ex As Exception
            _failure = ex
            _steps.Clear()
        End Try
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each dialog As Form In Application.OpenForms
            If dialog IsNot Form AndAlso dialog.Visible Then
                Dim reply As Object = If(_answers.Count = 0, DialogResult.OK, _answers.Peek())
                If TypeOf reply Is DialogResult Then
                    dialog.DialogResult = reply
                ElseIf _fileDialogTicks < 20 Then
                    ' Mono's file dialog hangs when it is closed while it still makes thumbnails.
                    _fileDialogTicks += 1
                    Return
                Else
                    _fileDialogTicks = 0
                    Dim controls As Control() = dialog.Controls.Cast(Of Control).ToArray()
                    controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = reply
                    ' Clicked after this Tick returns, so a message box it opens is answered too.
                    dialog.BeginInvoke(New Action(AddressOf controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick))
                End If
                Captions.Add(dialog.Text)
                If _answers.Count > 0 Then _answers.Dequeue()
                Return
            End If
        Next
    End Sub

    ''' <summary>Raises a grid event as a user's click or drop does.</summary>
    Public Sub Raise(ByVal onEvent As String, ByVal args As EventArgs)
        GetType(DataGridView).GetMethod(onEvent, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {args.GetType()}, Nothing).Invoke(Form.dgvPanorama, {args})
    End Sub

    Public Sub Drop(ByVal ParamArray files() As String)
        Raise("OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    Public Sub ClickDelete(ByVal row As Integer)
        Form.dgvPanorama.CurrentCell = Form.dgvPanorama.Rows(row).Cells("Button")
        Raise("OnCellContentClick", New DataGridViewCellEventArgs(Form.dgvPanorama.Columns("Button").Index, row))
    End Sub

    ''' <summary>Types a display name into the cell and ends the edit; False when it is refused.</summary>
    Public Function EditName(ByVal row As Integer, ByVal text As String) As Boolean
        Form.dgvPanorama.CurrentCell = Form.dgvPanorama.Rows(row).Cells("DisplayName")
        Form.dgvPanorama.BeginEdit(True)
        Form.dgvPanorama.EditingControl.Text = text
        Return Form.dgvPanorama.EndEdit()
    End Function

    ''' <summary>The display names in grid order.</summary>
    Public Function Names() As String()
        Return Form.dgvPanorama.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("DisplayName").Value.ToString).ToArray()
    End Function

    ''' <summary>The colour at the centre of each row's thumbnail, in grid order; Empty for none.</summary>
    Public Function Thumbnails() As Color()
        Return Form.dgvPanorama.Rows.Cast(Of DataGridViewRow).Select(Function(r) Dominant(r.Cells("Image").Value)).ToArray()
    End Function

    Private Shared Function Dominant(ByVal thumbnail As Bitmap) As Color
        If thumbnail Is Nothing Then Return Color.Empty
        Dim c As Color = thumbnail.GetPixel(100, 40)
        If c.R > 128 Then Return Color.Red
        If c.G > 128 Then Return Color.Lime
        Return Color.Blue
    End Function

    ''' <summary>The file names and display names of the saved XML, in order.</summary>
    Public Shared Function SavedRows() As String()
        Dim saved As XElement = XElement.Load(SystemProperty.PanoramaXMLPath)
        Return saved.Elements("FileInfo").Select(Function(f) f.Element("FileName").Value & "|" & f.Element("DisplayName").Value).ToArray()
    End Function
End Class
