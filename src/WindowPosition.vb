'*****************************************************************************
'　機能： 画面の位置とサイズを保存・復元する
'*****************************************************************************
Public Class WindowPosition

    '*****************************************************************************
    '　機能： 保存された位置とサイズを画面に復元する(保存が無い時はそのまま)
    '　引数： frm  (画面)
    '　戻値： なし
    '*****************************************************************************
    Public Shared Sub ReadWindowPosition(ByVal frm As Form)
        ' With no saved file, the form keeps its own bounds.
        If File.Exists(SystemProperty.WindowPositionPath) = True Then
            '「左,上,幅,高さ」の形式
            Dim values() As String = File.ReadAllText(SystemProperty.WindowPositionPath).Split(","c)
            ' Expects the four values in the order WriteWindowPosition joins them. "30,40,900,600"
            ' gives left 30, top 40, width 900 and height 600. Fewer than four parts, or a part
            ' that is not a number, throws here.
            frm.Bounds = New Rectangle(CInt(values(0)), CInt(values(1)), CInt(values(2)), CInt(values(3)))
        End If
    End Sub

    '*****************************************************************************
    '　機能： 画面の位置とサイズを保存する
    '　引数： frm  (画面)
    '　戻値： なし
    '*****************************************************************************
    Public Shared Sub WriteWindowPosition(ByVal frm As Form)
        ' Joined with commas in the order that ReadWindowPosition splits them back.
        File.WriteAllText(SystemProperty.WindowPositionPath, String.Join(",", frm.Left, frm.Top, frm.Width, frm.Height))
    End Sub
End Class
