'*****************************************************************************
'　機能： FileInfoテーブルの行の並べ替え
'*****************************************************************************
Public Class SortTable
    Implements IDisposable

    ''' <summary>並べ替えの種類(最上へ、上へ、下へ、最下へ)</summary>
    Public Enum SortType
        ''' <summary>
        ''' Top and Bottom send the row to an end of the list; Up and Down move it one place and are
        ''' clamped at the ends.
        ''' </summary>
        Top
        Up
        Down
        Bottom
    End Enum

    '*****************************************************************************
    '　機能： 選択行を移動してテーブルの行を並べ直す
    '　引数： table  (並べ替えるテーブル)、dataSource  (グリッドに表示中のテーブル)
    '　　　　 sortType  (並べ替えの種類)、rowIndex  (選択行のインデックス)
    '　戻値： なし
    '*****************************************************************************
    Public Sub DataSort(ByVal table As DataTable, ByVal dataSource As Object, ByVal sortType As SortType, ByVal rowIndex As Integer)
        'グリッドに表示中の行の値
        Dim items As New List(Of Object())
        ' Copies each row's values from the displayed table in their shown order, so the reorder
        ' follows what the grid shows.
        For Each dr As DataRow In CType(dataSource, DataTable).Rows
            items.Add(dr.ItemArray)
        Next

        '移動先のインデックス(両端より先には移動しない)
        Dim newIndex As Integer
        Select Case sortType
            Case SortType.Top
                newIndex = 0
            Case SortType.Up
                newIndex = Math.Max(rowIndex - 1, 0)
            Case SortType.Down
                ' Clamped to the last index, so Down on the last row keeps it in place; with 3
                ' rows and rowIndex 2, Min(3, 2) = 2.
                newIndex = Math.Min(rowIndex + 1, items.Count - 1)
            Case SortType.Bottom
                newIndex = items.Count - 1
        End Select

        ' Removing and then reinserting shifts the rows in between. With rows A, B, C, rowIndex 2
        ' and Top, removing C leaves A, B, and inserting at 0 gives C, A, B. rowIndex must name an
        ' existing row.
        Dim item As Object() = items(rowIndex)
        items.RemoveAt(rowIndex)
        items.Insert(newIndex, item)

        '新しい順に行の値を書き換える
        For i As Integer = 0 To items.Count - 1
            ' Values are written back into the existing rows of table by position, so the row
            ' objects stay put and only their contents change. table needs at least as many rows
            ' as the displayed table.
            table.Rows(i).ItemArray = items(i)
        Next
    End Sub

    '*****************************************************************************
    '　機能： 破棄する
    '　引数： なし
    '　戻値： なし
    '*****************************************************************************
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
