' Lets the user keep a list of panorama JPEG images: each entry is a row in the "FileInfo" table
' of an XMLPanorama dataset, bound to dgvPanorama and shown with a 200x80 thumbnail, a hidden
' FileName, an editable DisplayName and a delete button. Images come in by drag and drop or an
' open dialog through SetPanoramaInfo. The four sort buttons reorder rows through SortTable. File
' changes are only staged in addFileList and delFileList while the form is open. FormClosing
' copies and deletes the workspace files and rewrites the XML only when btnAdd has set
' DialogResult to OK. checkChangeFlag records unsaved edits so closing can ask first.
Imports System.IO

Public Class frmPanorama
    ''' <summary>
    ''' Its "FileInfo" table is both the grid's data source and what WriteXML saves on an OK close;
    ''' the object is disposed only when a close goes ahead.
    ''' </summary>
    Private _xml As New XMLPanorama("Panorama")
    ''' <summary>
    ''' Staged additions: each key is a bare file name and each value is the full source path. On an
    ''' OK close every entry is copied into the workspace under its key, overwriting any file
    ''' already there.
    ''' </summary>
    Private addFileList As New System.Collections.Hashtable
    ''' <summary>
    ''' Staged deletions: each key is a bare file name and each value is its workspace path, which
    ''' is deleted permanently on an OK close. SetPanoramaInfo removes an entry when the same name
    ''' is added again.
    ''' </summary>
    Private delFileList As New System.Collections.Hashtable
    ''' <summary>
    ''' Set by any reorder, add or delete, and cleared only when btnAdd's save prompt is confirmed;
    ''' while it is True, FormClosing asks before letting the form close.
    ''' </summary>
    Private checkChangeFlag As Boolean

    ''' <summary>
    ''' Start folder for the open dialog. It is read from the file at SourceImageDirPath on load,
    ''' replaced by the folder of each dialog pick, and written back on close if it still exists.
    ''' </summary>
    Private readDirPath As String

    '*****************************************************************************
    '　機能： 画面を描画する
    '　引数： なし
    '　戻値： なし
    '*****************************************************************************
    Public Sub New()
        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'フォームが閉じる時のイベントを追加
        AddHandler FormClosed, AddressOf Form_Exit

        'ソートボタンのイベントを追加
        AddHandler Me.btnTop.Click, AddressOf SortButton_Click
        ' All four buttons share one handler, which tells them apart by control Name, so these
        ' names must match the cases in SortButton_Click.
        AddHandler Me.btnUp.Click, AddressOf SortButton_Click
        AddHandler Me.btnDown.Click, AddressOf SortButton_Click
        AddHandler Me.btnBottom.Click, AddressOf SortButton_Click
    End Sub

    '*****************************************************************************
    '　機能： 画面が閉じる時のイベント
    '　引数： sender  - イベントの発生元
    ' 　　　 e       - イベントの引数
    '　戻値： なし
    '*****************************************************************************
    Private Sub Form_Exit(ByVal sender As Object, ByVal e As System.EventArgs)
        'フォームが閉じる時のイベントを削除
        RemoveHandler FormClosed, AddressOf Form_Exit

        'ソートボタンのイベントを削除
        RemoveHandler Me.btnTop.Click, AddressOf SortButton_Click
        ' Detaches exactly the handlers attached in the constructor.
        RemoveHandler Me.btnUp.Click, AddressOf SortButton_Click
        RemoveHandler Me.btnDown.Click, AddressOf SortButton_Click
        RemoveHandler Me.btnBottom.Click, AddressOf SortButton_Click
    End Sub

    '*****************************************************************************
    '　機能：　上へ,下へ,最上へ,最下へボタンのクリックイベント
    '　引数：　sender  (イベントの発生元)
    '　 　　　e       (イベントの引数) 
    '　戻値：　なし
    '*****************************************************************************
    Private Sub SortButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'データグリッドの行数が1行以上の時
        If dgvPanorama.RowCount <> 0 Then
            'sender情報の取得
            Dim btn As Button
            ' Relies on late-bound conversion from Object; only the button's Name is used below.
            btn = sender

            Dim intSelCount As Integer
            Dim intRowIndex As Integer

            '変数の初期化
            Dim sortType As SortTable.SortType
            ' Created per click and disposed once the selection has been restored.
            Dim xmlSort As New SortTable

            'データグリッドの行インデックスを保持
            intRowIndex = dgvPanorama.CurrentRow.Index

            ' The clicked button's name picks the move direction that is passed to DataSort
            ' together with the current row index.
            Select Case btn.Name
                Case "btnTop"
                    sortType = SortTable.SortType.Top
                Case "btnUp"
                    sortType = SortTable.SortType.Up
                Case "btnDown"
                    sortType = SortTable.SortType.Down
                Case "btnBottom"
                    sortType = SortTable.SortType.Bottom
            End Select

            'DataTable情報のソート
            xmlSort.DataSort(_xml.ds.Tables("FileInfo"), dgvPanorama.DataSource, sortType, intRowIndex)
            '列の情報を更新
            dgvPanorama.DataSource = _xml.ds.Tables("FileInfo")
            ' The grid is rebound after the table is reordered, so the layout is applied again;
            ' DGVMolding adds its extra columns only when they are missing.
            DGVMolding(dgvPanorama)
            '行の選択をFalseに
            dgvPanorama.CurrentRow.Selected = False

            'インデックスの更新
            Select Case sortType
                ' The new index follows the moved row. Top gives 0, Up gives one less, Down gives
                ' one more and Bottom gives the last index, so row 0 moved Up gives -1.
                Case SortTable.SortType.Top
                    intRowIndex = 0

                Case SortTable.SortType.Up
                    intRowIndex -= 1

                Case SortTable.SortType.Down
                    intRowIndex += 1

                Case SortTable.SortType.Bottom
                    intRowIndex = dgvPanorama.Rows.Count - 1

            End Select

            ' An in-range index becomes the current cell. Otherwise the nearer end row is only
            ' highlighted: with 3 rows, Down on row 2 gives 3, which fails the range test and
            ' falls to the last branch, selecting row 2.
            If intRowIndex >= 0 And intRowIndex <= (dgvPanorama.Rows.Count - 1) Then
                'データグリッドの行選択
                dgvPanorama.CurrentCell = dgvPanorama.Rows(intRowIndex).Cells(0)
                dgvPanorama.Rows(intRowIndex).Selected = True
            ElseIf intRowIndex <= 0 Then
                'データグリッドの1行目を選択
                dgvPanorama.Rows(0).Selected = True
            ElseIf intRowIndex >= (dgvPanorama.Rows.Count - 1) Then
                'データグリッドの最下行を選択
                dgvPanorama.Rows(dgvPanorama.Rows.Count - 1).Selected = True
            End If

            'ソートクラスを破棄
            xmlSort.Dispose()
            xmlSort = Nothing

            ' Thumbnails are rebuilt for every row after the rebind. The n-th table row is paired
            ' with the n-th grid row, which holds because every column is NotSortable.
            intSelCount = 0
            Dim strImgPath As String
            Dim drowImg As Image
            Dim dr As DataRow

            'DataGridViewに画像情報を追加
            For Each dr In _xml.ds.Tables("FileInfo").Rows
                strImgPath = String.Empty
                ' A workspace file takes precedence over a staged source. With neither, the
                ' path stays empty, FileStream throws, and the Catch leaves this row without a
                ' thumbnail; later rows still get theirs.
                If File.Exists(Utils.AddBackslashEndsWith(SystemProperty.WorkspacePath, "\") & dr("FileName").ToString) Then
                    strImgPath = Utils.AddBackslashEndsWith(SystemProperty.WorkspacePath, "\") & dr("FileName").ToString
                ElseIf addFileList.Contains(dr("FileName")) Then
                    strImgPath = addFileList(dr("FileName")).ToString
                End If

                ' Reset for each row so that a failed load leaves this row's cell empty instead of
                ' repeating the previous row's thumbnail.
                drowImg = Nothing
                Try
                    'ファイル開く
                    Using fs = New FileStream(strImgPath, FileMode.Open, FileAccess.Read)
                        'FileStreamで画像作成
                        Using img As Image = Image.FromStream(fs, False)
                            'パノラマ用に描画
                            drowImg = DrowPanorama(img, 200, 80)
                        End Using
                        fs.Close()
                    End Using
                Catch ex As Exception
                End Try
                'DGVに反映
                dgvPanorama.Rows(intSelCount).Cells("Image").Value = drowImg
                ' Advances on every row, including ones whose image failed, to keep table and grid
                ' indexes aligned.
                intSelCount += 1
            Next
            '画像情報が書き変わったフラグ
            checkChangeFlag = True
        End If
    End Sub

    '*****************************************************************************
    '　機能：　フォームがロードされる前のイベント
    '　引数：　sender  (イベントの発生元)
    ' 　　　 　e       (イベントの引数) 
    '　戻値：　なし
    '*****************************************************************************
    Private Sub frmPanorama_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '位置とサイズの復元
        WindowPosition.ReadWindowPosition(Me)
        ' The folder path is stored as plain text in code page 932, the same encoding FormClosing
        ' writes it with. A path that no longer names a directory is dropped, so the dialog falls
        ' back to its default folder.
        If File.Exists(SystemProperty.SourceImageDirPath) = True Then
            Using sr As New StreamReader(SystemProperty.SourceImageDirPath, System.Text.Encoding.GetEncoding(932))
                readDirPath = sr.ReadToEnd
                If Directory.Exists(readDirPath) = False Then
                    readDirPath = String.Empty
                End If
            End Using
        End If

        'パノラマXML情報の読込
        _xml.ReadXML(SystemProperty.PanoramaXMLPath)
        ' Binding comes before DGVMolding, because DGVMolding sets properties on the FileName and
        ' DisplayName columns that the binding creates.
        dgvPanorama.DataSource = _xml.ds.Tables("FileInfo")
        DGVMolding(dgvPanorama)

        'データグリッドの行数が1行以上の時
        If dgvPanorama.Rows.Count <> 0 Then
            ' Starts scrolled to the top with the first cell selected.
            dgvPanorama.FirstDisplayedScrollingRowIndex = 0

            dgvPanorama.Rows(0).Cells(0).Selected = True
        End If
        ' Only files already in the workspace get thumbnails here, since nothing has been staged
        ' yet when the form loads.
        If dgvPanorama.Rows.Count <> 0 Then
            Dim intSelCount As Integer = 0
            Dim drowImg As Image
            Dim dr As DataRow

            'DataGridViewに画像情報の追加
            For Each dr In _xml.ds.Tables("FileInfo").Rows
                ' A listed file missing from the workspace leaves its row without a thumbnail.
                If File.Exists(Utils.AddBackslashEndsWith(SystemProperty.WorkspacePath, "\") & dr("FileName").ToString) Then
                    'ファイルを開く
                    Using fs = New FileStream(Utils.AddBackslashEndsWith(SystemProperty.WorkspacePath, "\") & dr("FileName").ToString, FileMode.Open, FileAccess.Read)
                        'FileStreamで画像作成
                        drowImg = Image.FromStream(fs, False)
                        'パノラマ用に描画
                        drowImg = DrowPanorama(drowImg, 200, 80)
                        fs.Close()
                    End Using
                    'DGVに反映
                    dgvPanorama.Rows(intSelCount).Cells("Image").Value = drowImg
                End If
                ' Incremented even when the file is missing, so the next DataRow still lands on
                ' its own grid row.
                intSelCount += 1
            Next
        End If
    End Sub

    '*****************************************************************************
    '　機能：　フォームが閉じられる前のイベント
    '　引数：　sender(イベントの発生元)
    ' 　　　 　e    (イベントの引数) 
    '　戻値：　なし
    '*****************************************************************************
    Private Sub frmPanorama_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '保存していないとキャンセル
        If checkChangeFlag = True Then
            ' The dialog defaults to Cancel (Button2), and any answer other than OK keeps the form
            ' open.
            If MessageBox.Show("保存を行っていない作業があります。" & vbCrLf & _
                               "このまま終了すると作業内容は保存されません" & vbCrLf & _
                               "よろしいですか？", "確認", MessageBoxButtons.OKCancel, _
                               MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then
                e.Cancel = True

            End If
        End If

        ' Everything below runs only for a close that goes ahead, including one where the user
        ' accepted losing unsaved work.
        If e.Cancel = False Then
            ' Staged changes are applied only after btnAdd set DialogResult to OK. Copies run
            ' first, then deletions, then the XML write, all in one Try. An exception shows its
            ' message, skips the remaining steps, and the form still closes.
            If Me.DialogResult = Windows.Forms.DialogResult.OK Then
                'OKボタン押下時
                Try
                    'パノラマ保存情報に更新があれば保存
                    For Each strAddFile As String In addFileList.Keys
                        ' A staged source that has vanished since it was picked is skipped; the
                        ' others overwrite the workspace file of the same name.
                        If File.Exists(addFileList(strAddFile).ToString) = True Then
                            File.Copy(addFileList(strAddFile).ToString, Utils.AddBackslashEndsWith(SystemProperty.WorkspacePath, "\") & strAddFile, True)
                        End If
                    Next
                    For Each strDelFile As String In delFileList.Keys
                        ' Deletion bypasses the recycle bin. A queued workspace file that never
                        ' existed is simply skipped.
                        If File.Exists(delFileList(strDelFile).ToString) = True Then
                            My.Computer.FileSystem.DeleteFile(delFileList(strDelFile).ToString, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                        End If
                    Next
                    _xml.WriteXML(SystemProperty.PanoramaXMLPath)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
            ' The last-used folder is saved whether or not the user saved the panorama list.
            Try
                If Directory.Exists(readDirPath) = True Then
                    Using sw As New StreamWriter(SystemProperty.SourceImageDirPath, False, System.Text.Encoding.GetEncoding(932))
                        sw.Write(readDirPath)
                        sw.Close()
                    End Using
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' Disposed only on a close that goes ahead, since a cancelled close returns before
            ' reaching here.
            _xml.Dispose()
            _xml = Nothing

            '位置とサイズの保存
            WindowPosition.WriteWindowPosition(Me)
        End If
    End Sub

    '*****************************************************************************
    '　機能：　データグリッドビューの情報設定
    '　引数：　dgv  (データグリッドビュー)
    '　戻値：　なし
    '*****************************************************************************
    Private Sub DGVMolding(ByVal dgv As DataGridView)
        ' Called after every bind and every batch of additions, so each step must be safe to
        ' repeat; the two extra columns are added only when absent.
        With dgv
            .AllowUserToAddRows = False                                             'ユーザーに行追加を許可しない. 
            .AllowUserToDeleteRows = False                                          'ユーザーに行削除を許可しない.
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill             'データグリッドビューのフィット　大きさ自動調整
            .SelectionMode = DataGridViewSelectionMode.CellSelect                   'セル選択
            .RowHeadersVisible = False                                              '行ヘッダーを表示しない
            .AllowUserToResizeColumns = False                                       '列の幅を変更できるかどうか
            .AllowUserToResizeRows = False                                          '行の大きさを変更できるかどうか
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing    'コラムヘッダーの大きさを変更できるかどうか
            .MultiSelect = False                                                    '複数行選択　できない
            .ScrollBars = ScrollBars.Both                                           'スクロールバーをを水平と垂直に表示

            Dim col As DataGridViewImageColumn
            Dim btnCol As DataGridViewButtonColumn
            Dim dgvCol As DataGridViewColumn
            ' The image column goes in at index 0. NullValue is Nothing so rows without a
            ' thumbnail show an empty cell instead of the default placeholder image.
            If Not dgv.Columns.Contains("Image") Then
                col = New DataGridViewImageColumn           '画像列の作成
                col.Name = "Image"                          '列名
                col.HeaderText = "画像"                      'カラムヘッダー名
                .Columns.Insert(0, col)                     '挿入する場所
                col.DefaultCellStyle.NullValue = Nothing
                col.ReadOnly = True                         '読み取り専用
            End If
            ' Appended as the last column; the delete handler finds it by the Name "Button".
            If Not dgv.Columns.Contains("Button") Then
                '通常のボタンを表示
                'インスタンスを作成する
                btnCol = New DataGridViewButtonColumn
                '名前を決める
                btnCol.Name = "Button"
                '列のボタンにテキストを表示
                btnCol.UseColumnTextForButtonValue = True
                '文字を指定する
                btnCol.Text = "削除"
                'DataGridViewに追加
                .Columns.Add(btnCol)

                .Columns("Button").HeaderText = "削除"
                .Columns("Button").Width = 100
                .Columns("Button").ReadOnly = True
            End If

            ' FileName is hidden but still read by the delete handler and written by
            ' SetPanoramaInfo.
            .Columns("FileName").Visible = False
            .Columns("DisplayName").HeaderText = "表示名"

            ' Turning off column sorting keeps grid order equal to table order, which the
            ' index-based thumbnail loops and SetPanoramaInfo rely on.
            For Each dgvCol In .Columns
                dgvCol.SortMode = DataGridViewColumnSortMode.NotSortable                       '列を永続的にソートできないようにする
                dgvCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter  'アラインメントプロパティの設定
            Next dgvCol

            ' Rows are 80 pixels high to match the 80-pixel thumbnail height.
            Dim dgvRow As DataGridViewRow
            For Each dgvRow In .Rows
                dgvRow.Height = 80
            Next dgvRow
        End With
    End Sub

    '*****************************************************************************
    '　機能：　データグリッドビューのボタン押下時に発生するイベント
    '　引数：　sender  (イベントの発生元)
    '        　e       (イベントの引数) 
    '　戻値：　なし
    '*****************************************************************************
    Private Sub dgvPanorama_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvPanorama.CellContentClick
        ' The handler runs for clicks in any cell, so the checks below narrow it to the delete
        ' button.
        Dim dgv As DataGridView = sender

        'ボタンの列クリック時
        If e.ColumnIndex >= 0 And e.RowIndex >= 0 Then
            ' Only the button column deletes; clicks in other cells do nothing here.
            If dgv.Columns(e.ColumnIndex).Name = "Button" Then
                '削除のダイアログを表示
                If MessageBox.Show("画像情報を削除しますか？", "確認", MessageBoxButtons.OKCancel, _
                                   MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.OK Then
                    ' The file name must be read before RemoveAt below, because removing the DataRow
                    ' also removes its grid row.
                    Dim strFileName As String = dgv.Rows(dgv.CurrentRow.Index).Cells("FileName").Value.ToString

                    '削除ファイル名に情報を追加
                    If addFileList.Contains(strFileName) Then
                        ' Dropping the staged copy means a file added and then deleted in the same
                        ' session is never copied into the workspace.
                        addFileList.Remove(strFileName)
                    End If

                    ' The workspace path is queued even for a file that was only staged, because
                    ' closing checks that the file exists before deleting it.
                    delFileList.Add(strFileName, Utils.AddBackslashEndsWith(SystemProperty.WorkspacePath, "\") & strFileName)
                    '選択行の削除
                    _xml.ds.Tables("FileInfo").Rows.RemoveAt(e.RowIndex)
                    ' The row disappears from the grid at once, but the file is touched only on an
                    ' OK close.
                    checkChangeFlag = True
                End If

            End If
        End If
    End Sub

    '*****************************************************************************
    '　機能：　データグリッドビューのドラッグ&ドロップイベント 入る時
    '　引数：　sender  (イベントの発生元)
    '        　e       (イベントの引数) 
    '　戻値：　なし
    '*****************************************************************************
    Private Sub dgvPanorama_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvPanorama.DragEnter
        'コピーのデータ形式であるか確認
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            'コピーを行う
            e.Effect = DragDropEffects.Copy
        Else
            '無効のデータを示す
            e.Effect = DragDropEffects.None
        End If
    End Sub

    '*****************************************************************************
    '　機能：　データグリッドビューのドラッグ&ドロップイベント 放された時
    '　引数：　sender  (イベントの発生元)
    '         　e       (イベントの引数)
    '　戻値：　なし
    '*****************************************************************************
    Private Sub dgvPanorama_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvPanorama.DragDrop
        ' Sender is the grid itself, so the layout and selection below apply to the control that
        ' received the drop.
        Dim dgv As DataGridView
        dgv = sender

        'ドロップされたすべてのファイル名を取得する
        Dim strFileArray() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        ' Only names ending in .jpg or .jpeg, in any letter case, are considered; other dropped
        ' files are skipped without a message.
        For Each strFile As String In strFileArray
            If strFile.EndsWith(".jpg", StringComparison.OrdinalIgnoreCase) OrElse strFile.EndsWith(".jpeg", StringComparison.OrdinalIgnoreCase) Then
                '選択されたファイル名がjpgだったら処理を続行

                If Utils.IsHalf(System.IO.Path.GetFileNameWithoutExtension(strFile)) = True Then
                    ' Names already in the table are ignored inside SetPanoramaInfo, so dropping
                    ' the same file twice adds one row.
                    SetPanoramaInfo(strFile)

                Else
                    '警告メッセージを出す
                    MessageBox.Show("ファイル名は半角英数で作成してください。" & vbCrLf & _
                                  "ファイル名：" & System.IO.Path.GetFileNameWithoutExtension(strFile), _
                                  "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If
        Next

        ' Applied once after the whole batch so that the new rows get the 80-pixel height; the
        ' view then scrolls to and selects the last row, where new entries appear.
        DGVMolding(dgv)

        'データグリッドの行数が1行以上の時
        If dgv.RowCount <> 0 Then
            '一番後ろを指定
            dgv.FirstDisplayedScrollingRowIndex = dgv.Rows.Count - 1
            '一番後ろを選択
            dgv.Rows(dgv.Rows.Count - 1).Cells(0).Selected = True
        End If
    End Sub

    '*****************************************************************************
    '　機能：　パノラマ用の画像に描画
    '　引数：　img  (元画像)、w  (横幅)、h  (縦幅)
    '　戻値：　BackImg  (変換後画像情報)
    '*****************************************************************************
    Private Function DrowPanorama(ByVal img As Image, ByVal w As Integer, ByVal h As Integer) As Image
        ' The caller owns the returned bitmap; the source image is only read from.
        Dim BackImg As New Bitmap(w, h)

        Using g As Graphics = Graphics.FromImage(BackImg)
            '背景塗りつぶし
            g.FillRectangle(New SolidBrush(Color.Transparent), 0, 0, w, h)

            ' The smaller of the two ratios makes the image fit inside w by h with its aspect
            ' ratio kept. A 1000x200 source gives ratios 0.2 and 0.4, so it is drawn at 200x40.
            Dim ratio_w As Double = w / img.Width         'リサイズ比率
            Dim ratio_h As Double = h / img.Height        'リサイズ比率
            Dim ratio As Double = Math.Min(ratio_w, ratio_h)  '小さい方の比率に変換
            ' CInt rounds to the nearest integer. For a 400x400 source the ratios are 0.5 and 0.2,
            ' giving 80x80.
            Dim resizeWidth As Integer = CInt(img.Width * ratio)   'リサイズ後の横幅 = 元画像の横幅×リサイズ比率
            Dim resizeHeight As Integer = CInt(img.Height * ratio)  'リサイズ後の縦幅 = 元画像の縦幅×リサイズ比率

            '描画後の画像情報に元の画像を描画する
            g.DrawImage(img, (w - resizeWidth) \ 2, (h - resizeHeight) \ 2, resizeWidth, resizeHeight)
        End Using
        ' The image is centred with integer division: a 200x40 result sits at (0,20), and an 80x80
        ' result sits at (60,0).
        Return BackImg
    End Function

    '*****************************************************************************
    '　機能：　登録ボタンがクリックされた時の処理
    '　引数：　sender  (イベントの発生元)
    '         　e       (イベントの引数)
    '　戻値：　なし
    '*****************************************************************************
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' Saving an empty list is refused with a warning.
        If dgvPanorama.Rows.Count <> 0 Then
            'パノラマ画像の情報を保存
            If MessageBox.Show("パノラマ画像の情報を保存します。" & vbCrLf & _
                               "よろしいですか？", "確認", MessageBoxButtons.OKCancel, _
                               MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.OK Then
                ' Clearing the flag stops FormClosing from asking again. A DialogResult of OK is
                ' what makes FormClosing apply the staged changes, and on a form shown with
                ' ShowDialog, setting it also closes the form.
                checkChangeFlag = False
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Else
            ' Shown when there are no rows to save.
            MessageBox.Show("画像がありません", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

    End Sub

    '*****************************************************************************
    '　機能：　ファイル読込ボタンがクリックされた時の処理
    '　引数：　sender  (イベントの発生元)
    ' 　　　 　e       (イベントの引数) 
    '　戻値：　なし
    '*****************************************************************************
    Private Sub btnFileRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileRead.Click
        'OpenFileDialogクラスのインスタンスを作成
        Dim ofd As New OpenFileDialog()

        ' An empty readDirPath leaves the dialog's own default folder.
        With ofd
            '最初に表示されるフォルダを指定する
            .InitialDirectory = readDirPath
            'タイトルを設定する
            .Title = "ファイルの選択"
            '存在しないファイルの名前が指定されたとき警告を表示する
            'デフォルトでTrueなので指定する必要はない
            .CheckFileExists = True
            '存在しないパスが指定されたとき警告を表示する
            'デフォルトでTrueなので指定する必要はない
            .CheckPathExists = True
            'ファイルの種類を指定する
            .Filter = "JPEGファイル(*.jpg;*.jpeg)|*.jpg;*.jpeg"

            'はじめに「ファイル名」で表示される文字列を指定する
            .FileName = ""
            '複数選択を許可する
            .Multiselect = True

            'ダイアログを表示する
            If .ShowDialog() = DialogResult.OK Then

                ' Multiselect returns files from a single folder, so the first file's folder is
                ' remembered for next time.
                Dim strFileArray As String() = .FileNames
                readDirPath = Path.GetDirectoryName(strFileArray(0))

                ' The filter limits picks to JPEG files, so only the file-name check from the
                ' drag-and-drop path is repeated here.
                For Each strFile As String In strFileArray
                    If Utils.IsHalf(System.IO.Path.GetFileNameWithoutExtension(strFile)) = True Then
                        SetPanoramaInfo(strFile)

                    Else
                        '警告メッセージを出す
                        MessageBox.Show("ファイル名は半角英数で作成してください。" & vbCrLf & _
                                      "ファイル名：" & System.IO.Path.GetFileNameWithoutExtension(strFile), _
                                      "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                Next

                'カラムの更新
                DGVMolding(dgvPanorama)

                'データグリッドの行数が1行以上の時
                If dgvPanorama.RowCount <> 0 Then
                    '一番後ろを指定
                    dgvPanorama.FirstDisplayedScrollingRowIndex = dgvPanorama.Rows.Count - 1
                    '一番後ろを選択
                    dgvPanorama.Rows(dgvPanorama.Rows.Count - 1).Cells(0).Selected = True
                End If
            End If


        End With
    End Sub

    '*****************************************************************************
    '　機能：　パノラマ情報を保存用に準備する
    '　引数：　path  (保存する画像情報のパス)
    '　戻値：　なし
    '*****************************************************************************
    Private Sub SetPanoramaInfo(ByVal path As String)
        ' Duplicates are judged by bare file name, so a same-named file from another folder is
        ' silently ignored.
        Dim strFileName As String = System.IO.Path.GetFileName(path)

        ' Single quotes are doubled for the DataTable.Select string literal, so O'Neil.jpg becomes
        ' 'O''Neil.jpg' in the filter.
        Dim dr() As DataRow = _xml.ds.Tables("FileInfo").Select("FileName = '" & strFileName.Replace("'", "''") & "'")
        'ファイル名の重複確認
        If dr.Length = 0 Then
            ' The image is read before the table is touched. A file that cannot be opened or
            ' decoded throws out of this method before any row or staging entry is created.
            Dim drowImg As Image
            'ファイルを開く
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                'FileStreamで画像作成
                drowImg = Image.FromStream(fs, False)
                'パノラマ用に描画
                drowImg = DrowPanorama(drowImg, 200, 80)
                fs.Close()
            End Using

            ' The blank row is filled through the grid's bound cells, which write through to the
            ' DataRow, while the thumbnail goes into the unbound Image column.
            _xml.ds.Tables("FileInfo").Rows.Add(_xml.ds.Tables("FileInfo").NewRow)
            ' The new DataRow shows as the last grid row because every column is NotSortable.
            Dim rowIndex As Integer = _xml.ds.Tables("FileInfo").Rows.Count - 1

            'DGVに反映
            dgvPanorama.Rows(rowIndex).Cells("Image").Value = drowImg
            dgvPanorama.Rows(rowIndex).Cells("FileName").Value = strFileName
            dgvPanorama.Rows(rowIndex).Cells("DisplayName").Value = System.IO.Path.GetFileNameWithoutExtension(path)

            '起動時に読み込んだパノラマ用画像パスと追加・削除された情報を持っておく
            addFileList.Add(_xml.ds.Tables("FileInfo").Rows(rowIndex).Item("FileName").ToString, path)
            ' Closing copies before it deletes, so a pending deletion left for a re-added name
            ' would remove the freshly copied file.
            If delFileList.Contains(strFileName) Then
                delFileList.Remove(strFileName)
            End If
            '画像情報が書き変わったフラグ
            checkChangeFlag = True
        End If
    End Sub

    '*****************************************************************************
    '　機能：　閉じるボタンがクリックされた時の処理
    '　引数：　sender  (イベントの発生元)
    '         　e       (イベントの引数)
    '　戻値：　なし
    '*****************************************************************************
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        'フォームを閉じる
        Me.Close()
    End Sub

    '*****************************************************************************
    '　機能：　セルの編集後のイベント
    '　引数：　sender  (イベントの発生元)
    ' 　　　 　e       (イベントの引数) 
    '　戻値：　なし
    '*****************************************************************************
    Private Sub dgvPanorama_CellValidating(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgvPanorama.CellValidating
        ' Validation runs for every cell edit, so the column name is checked before any rule is
        ' applied.
        Dim dgv As DataGridView
        dgv = sender

        '新規行は無視
        If e.RowIndex <> dgv.NewRowIndex Then
            'データが更新されない時は無視
            If Object.Equals(e.FormattedValue, dgv(e.ColumnIndex, e.RowIndex).FormattedValue) Then
                Exit Sub
            End If

            ' Only the display name is validated. Edits containing <, > or & are refused, as are
            ' empty names, and unchanged cells pass because of the check above.
            If dgv.Columns(e.ColumnIndex).Name = "DisplayName" Then
                '表示名の時
                If System.Text.RegularExpressions.Regex.IsMatch(e.FormattedValue.ToString, "[\<\>\&]", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    'xmlの表示名として「<」「>」「&」が使われた場合、アラートを表示する
                    MessageBox.Show("表示名に「<」、「>」、「&」は使用できません。", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ' Cancelling keeps the edit from being committed to the bound DisplayName
                    ' column, which WriteXML later saves.
                    e.Cancel = True
                ElseIf e.FormattedValue.ToString = String.Empty Then
                    '表示名が空の時アラートを表示する
                    MessageBox.Show("表示名が空です。", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ' Empty text is checked only after the character test, so each refused edit
                    ' gets one warning.
                    e.Cancel = True
                End If
                ' A refused edit goes back to the previous name; under Mono the form re-validates the
                ' cell each time it is activated again, so the bad text would warn without end.
                If e.Cancel Then dgv.CancelEdit()
            End If
        End If
    End Sub
End Class
