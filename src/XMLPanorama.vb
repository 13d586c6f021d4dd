'*****************************************************************************
'　機能： パノラマ画像の一覧(FileInfo)をXMLで読み書きする
'*****************************************************************************
Public Class XMLPanorama
    Implements IDisposable

    ''' <summary>
    ''' The DataSet is named by the constructor's argument and holds the table FileInfo with the
    ''' columns FileName and DisplayName, in the order of the list.
    ''' </summary>
    Public ds As DataSet

    '*****************************************************************************
    '　機能： DataSetとFileInfoテーブルを作成する
    '　引数： dataSetName  (DataSet名、XMLのルート要素名)
    '　戻値： なし
    '*****************************************************************************
    Public Sub New(ByVal dataSetName As String)
        ds = New DataSet(dataSetName)
        With ds.Tables.Add("FileInfo")
            .Columns.Add("FileName", GetType(String))
            .Columns.Add("DisplayName", GetType(String))
        End With
    End Sub

    '*****************************************************************************
    '　機能： XMLファイルを読み込む(ファイルが無い時は空のまま)
    '　引数： path  (XMLファイルのパス)
    '　戻値： なし
    '*****************************************************************************
    Public Sub ReadXML(ByVal path As String)
        If File.Exists(path) = True Then
            ds.ReadXml(path)
        End If
    End Sub

    '*****************************************************************************
    '　機能： XMLファイルに書き込む
    '　引数： path  (XMLファイルのパス)
    '　戻値： なし
    '*****************************************************************************
    Public Sub WriteXML(ByVal path As String)
        ds.WriteXml(path)
    End Sub

    '*****************************************************************************
    '　機能： DataSetを破棄する
    '　引数： なし
    '　戻値： なし
    '*****************************************************************************
    Public Sub Dispose() Implements IDisposable.Dispose
        ds.Dispose()
    End Sub
End Class
