'*****************************************************************************
'　機能： 共通の文字列処理
'*****************************************************************************
Public Class Utils

    '*****************************************************************************
    '　機能： 末尾に文字列が無ければ付け加える
    '　引数： path  (パス)、str  (末尾の文字列)
    '　戻値： 末尾がstrで終わるパス
    '*****************************************************************************
    Public Shared Function AddBackslashEndsWith(ByVal path As String, ByVal str As String) As String
        ' With "C:\img" and "\" the result is "C:\img\", and "C:\img\" comes back unchanged.
        If path.EndsWith(str) Then
            Return path
        End If
        Return path & str
    End Function

    '*****************************************************************************
    '　機能： すべての文字が半角かどうか(シフトJISで1バイトの文字)
    '　引数： text  (調べる文字列)
    '　戻値： 半角のみの時True
    '*****************************************************************************
    Public Shared Function IsHalf(ByVal text As String) As Boolean
        ' Code page 932 is Shift-JIS. Each single-byte character counts 1 byte and each
        ' double-byte character counts 2, so bytes equal length only when no character is
        ' double-byte. "abc" gives 3 = 3, True. An empty string gives 0 = 0, True.
        Return System.Text.Encoding.GetEncoding(932).GetByteCount(text) = text.Length
    End Function
End Class
