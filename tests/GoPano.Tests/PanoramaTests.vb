<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job of frmPanorama, then the refusals and edge cases that the jobs rest on.
''' </summary>
Public Class PanoramaTests
    ''' <summary>
    ''' Typed as Object so they can sit in the same answer arrays as file-name strings; Driver tells
    ''' the two apart by type.
    ''' </summary>
    Private Shared ReadOnly OK As Object = DialogResult.OK
    Private Shared ReadOnly Cancel As Object = DialogResult.Cancel

    Private Shared Function InWorkspace(ByVal name As String) As String
        Return Path.Combine(SystemProperty.WorkspacePath, name)
    End Function

    ''' <summary>
    ''' Rows are listed b before a, so the check shows the saved order rather than a sorted one; b
    ''' is red and a is lime.
    ''' </summary>
    <Fact>
    Public Sub LoadShowsSavedListInOrderWithThumbnails()
        Dim d As New Driver("b.jpg|Bee", "a.jpg|Ay")
        ' Written after the Driver, because its constructor deletes this file.
        File.WriteAllText(SystemProperty.WindowPositionPath, "30,40,900,600")
        d.Run({}, Sub()
                      Assert.Equal(New Rectangle(30, 40, 900, 600), d.Form.Bounds)
                      Assert.Equal({"Bee", "Ay"}, d.Names())
                      Assert.Equal({Color.Red, Color.Lime}, d.Thumbnails())
                      ' The 400 by 100 source image is shown as a 200 by 80 thumbnail.
                      Assert.Equal(New Size(200, 80), d.Form.dgvPanorama.Rows(1).Cells("Image").Value.Size)
                  End Sub)
        ' A listed image missing from the workspace leaves only its own row without a thumbnail.
        d = New Driver("a.jpg|Ay", "b.jpg|Bee")
        ' Deleted after the Driver makes it, so the list still names the image.
        File.Delete(InWorkspace("a.jpg"))
        d.Run({}, Sub() Assert.Equal({"Ay", "Bee"}, d.Names()),
              Sub() Assert.Equal({Color.Empty, Color.Lime}, d.Thumbnails()))
    End Sub

    <Fact>
    Public Sub FileDialogAppendsChosenImagesFromTheLastFolder()
        Dim d As New Driver("a.jpg|Ay")
        d.Source("c1.jpg", Color.Lime)
        d.Source("c2.jpg", Color.Blue)
        ' Written after the Driver, whose constructor deletes this file. The added rows take their
        ' file names without extension as display names, in the order typed.
        File.WriteAllText(SystemProperty.SourceImageDirPath, d.SourceDir)
        ' Bare names are found only when the dialog opens in the folder read back at load.
        d.Run({"""c1.jpg"" ""c2.jpg""", OK}, Sub() d.Form.btnFileRead.PerformClick(),
              Sub() Assert.Equal({"Ay", "c1", "c2"}, d.Names()),
              Sub() Assert.Equal({Color.Red, Color.Lime, Color.Blue}, d.Thumbnails()))
    End Sub

    <Fact>
    Public Sub DropAppendsJpegsAndIgnoresOtherFiles()
        Dim d As New Driver("a.jpg|Ay")
        ' The .JPG and .jpeg extensions are both taken in any letter case, and note.txt gets no
        ' row. Only its path is dropped; the file itself is never made.
        d.Run({OK}, Sub() d.Drop(d.Source("d1.JPG", Color.Lime), Path.Combine(d.SourceDir, "note.txt"), d.Source("d2.jpeg", Color.Blue)),
              Sub() Assert.Equal({"Ay", "d1", "d2"}, d.Names()),
              Sub() Assert.Equal({Color.Red, Color.Lime, Color.Blue}, d.Thumbnails()))
    End Sub

    <Fact>
    Public Sub DeletedRowIsGoneAndItsFileRemovedOnSave()
        Dim d As New Driver("a.jpg|Ay", "b.jpg|Bee")
        ' Cancel answers the box of the first delete, so both rows remain. The two OKs go to the
        ' next boxes in turn, and any later box also gets OK.
        d.Run({Cancel, OK, OK}, Sub() d.ClickDelete(0),
              Sub() Assert.Equal({"Ay", "Bee"}, d.Names()),
              Sub() d.ClickDelete(0),
              Sub() Assert.Equal({"Bee"}, d.Names()),
              Sub() d.Drop(d.Source("n.jpg", Color.Blue)),
              Sub() Assert.Equal({"Bee", "n"}, d.Names()),
              Sub() Assert.Equal({Color.Lime, Color.Blue}, d.Thumbnails()),
              Sub() d.Form.btnAdd.PerformClick())
        ' After Register, the deleted row's image is gone from the workspace.
        Assert.False(File.Exists(InWorkspace("a.jpg")))
        Assert.Equal({"b.jpg|Bee", "n.jpg|n"}, Driver.SavedRows())
    End Sub

    <Fact>
    Public Sub ArrowsMoveTheCurrentRowWithItsThumbnail()
        ' Thumbnail colours follow the listed order: a red, b lime, c blue.
        Dim d As New Driver("a.jpg|A", "b.jpg|B", "c.jpg|C")
        ' With C current at index 2: Top gives C, A, B; Down moves C from 0 to 1, giving A, C, B;
        ' Bottom gives A, B, C; Up moves C from 2 to 1, giving A, C, B. The thumbnails move with
        ' the rows, so they read red, blue, lime.
        d.Run({OK}, Sub() d.Form.dgvPanorama.CurrentCell = d.Form.dgvPanorama.Rows(2).Cells("DisplayName"),
              Sub() d.Form.btnTop.PerformClick(),
              Sub() Assert.Equal({"C", "A", "B"}, d.Names()),
              Sub() d.Form.btnDown.PerformClick(),
              Sub() Assert.Equal({"A", "C", "B"}, d.Names()),
              Sub() d.Form.btnBottom.PerformClick(),
              Sub() Assert.Equal({"A", "B", "C"}, d.Names()),
              Sub() d.Form.btnUp.PerformClick(),
              Sub() Assert.Equal({"A", "C", "B"}, d.Names()),
              Sub() Assert.Equal({Color.Red, Color.Blue, Color.Lime}, d.Thumbnails()),
              Sub() d.Form.btnAdd.PerformClick())
        ' The saved order matches the grid after the moves.
        Assert.Equal({"a.jpg|A", "c.jpg|C", "b.jpg|B"}, Driver.SavedRows())
        ' A listed image gone from the workspace costs only its own row its thumbnail.
        d = New Driver("a.jpg|A", "b.jpg|B", "c.jpg|C")
        ' Deleted after the form has loaded. After the move, B's row shows no thumbnail while A
        ' and C keep theirs.
        d.Run({}, Sub() File.Delete(InWorkspace("b.jpg")),
              Sub() d.Form.dgvPanorama.CurrentCell = d.Form.dgvPanorama.Rows(1).Cells("DisplayName"),
              Sub() d.Form.btnTop.PerformClick(),
              Sub() Assert.Equal({"B", "A", "C"}, d.Names()),
              Sub() Assert.Equal({Color.Empty, Color.Red, Color.Blue}, d.Thumbnails()))
    End Sub

    <Fact>
    Public Sub EditedDisplayNameIsSaved()
        Dim d As New Driver("a.jpg|Ay", "b.jpg|Bee")
        ' EditName returns True when the grid accepts the edit.
        d.Run({OK}, Sub() Assert.True(d.EditName(1, "New name")),
              Sub() d.Form.btnAdd.PerformClick())
        Assert.Equal({"a.jpg|Ay", "b.jpg|New name"}, Driver.SavedRows())
    End Sub

    <Fact>
    Public Sub RegisterCopiesAddedImagesAndWritesTheList()
        Dim d As New Driver("a.jpg|Ay")
        d.Run({OK}, Sub() d.Drop(d.Source("n.jpg", Color.Lime)),
              Sub() d.Form.btnAdd.PerformClick())
        ' Register closes the form with DialogResult OK.
        Assert.Equal(DialogResult.OK, d.Form.DialogResult)
        ' The dropped image from the source folder ends up in the workspace.
        Assert.True(File.Exists(InWorkspace("n.jpg")))
        Assert.Equal({"a.jpg|Ay", "n.jpg|n"}, Driver.SavedRows())
    End Sub

    <Fact>
    Public Sub CloseAsksFirstAndKeepsOnlyFolderAndPosition()
        Dim d As New Driver("a.jpg|Ay")
        ' The saved folder starts as the workspace. After a file is chosen from the source folder,
        ' SourceDir is the folder kept.
        File.WriteAllText(SystemProperty.SourceImageDirPath, SystemProperty.WorkspacePath)
        ' The full quoted path goes to the file dialog. Cancel answers the first close
        ' confirmation and keeps the form open; OK answers the second.
        d.Run({"""" & d.Source("n.jpg", Color.Lime) & """", Cancel, OK}, Sub() d.Form.btnFileRead.PerformClick(),
              Sub() d.Form.btnClose.PerformClick(),
              Sub() Assert.True(d.Form.Visible),
              Sub() d.Form.btnClose.PerformClick())
        Assert.Equal({"ファイルの選択", "確認", "確認"}, d.Captions)
        ' Closing without Register leaves n.jpg out of the workspace and the list unchanged.
        Assert.False(File.Exists(InWorkspace("n.jpg")))
        Assert.Equal({"a.jpg|Ay"}, Driver.SavedRows())
        Assert.Equal(d.SourceDir, File.ReadAllText(SystemProperty.SourceImageDirPath))
        Assert.Equal(String.Join(",", d.Form.Left, d.Form.Top, d.Form.Width, d.Form.Height), File.ReadAllText(SystemProperty.WindowPositionPath))
    End Sub

    <Fact>
    Public Sub AddWarnsOfFullWidthNamesAndSkipsListedOnes()
        Dim d As New Driver("a.jpg|Ay")
        ' The full-width name gets the one warning. a.jpg is already listed, so it is skipped with
        ' no box.
        d.Run({OK}, Sub() d.Drop(d.Source("パノラマ.jpg", Color.Lime), d.Source("a.jpg", Color.Blue)),
              Sub() Assert.Equal({"Ay"}, d.Names()))
        Assert.Equal({"警告"}, d.Captions)
    End Sub

    <Fact>
    Public Sub UpOnFirstRowAndDownOnLastKeepTheOrder()
        Dim d As New Driver("a.jpg|A", "b.jpg|B")
        ' Up on row 0 and Down on the last row clamp to the same index, so the order stays A, B.
        d.Run({OK}, Sub() d.Form.dgvPanorama.CurrentCell = d.Form.dgvPanorama.Rows(0).Cells("DisplayName"),
              Sub() d.Form.btnUp.PerformClick(),
              Sub() d.Form.dgvPanorama.CurrentCell = d.Form.dgvPanorama.Rows(1).Cells("DisplayName"),
              Sub() d.Form.btnDown.PerformClick(),
              Sub() Assert.Equal({"A", "B"}, d.Names()),
              Sub() Assert.Equal({Color.Red, Color.Lime}, d.Thumbnails()))
    End Sub

    <Fact>
    Public Sub DisplayNameWithMarkupOrEmptyIsRefused()
        Dim d As New Driver("a.jpg|Ay")
        ' Each of the four refused values raises one warning, and each warning is answered by one
        ' OK.
        d.Run({OK, OK, OK, OK}, Sub()
                                    For Each refused As String In {"a<", "b>", "c&", ""}
                                        Assert.False(d.EditName(0, refused))
                                        ' The cell shows Ay again, so the refused text is rolled
                                        ' back.
                                        Assert.Equal("Ay", d.Form.dgvPanorama.CurrentCell.EditedFormattedValue)
                                    Next
                                    Assert.Equal({"Ay"}, d.Names())
                                End Sub)
        Assert.Equal({"警告", "警告", "警告", "警告"}, d.Captions)
    End Sub

    <Fact>
    Public Sub RegisterWithNoRowsWarnsAndSavesNothing()
        ' With no rows, the constructor writes no Panorama.xml.
        Dim d As New Driver()
        d.Run({OK}, Sub() d.Form.btnAdd.PerformClick(),
              Sub() Assert.True(d.Form.Visible))
        Assert.Equal({"警告"}, d.Captions)
        ' Register only warns; the form stays open and no list is written.
        Assert.False(File.Exists(SystemProperty.PanoramaXMLPath))
    End Sub
End Class
