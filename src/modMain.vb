'*****************************************************************************
'　機能： プログラムの開始(画像選択画面をダイアログで表示する)
'*****************************************************************************
Module modMain

    <STAThread()> _
    Public Sub Main()
        'ワークスペースフォルダが無ければ作成
        Directory.CreateDirectory(SystemProperty.WorkspacePath)

        ' Using disposes the form after ShowDialog returns, since closing a modal form only hides
        ' it.
        Using frm As New frmPanorama
            frm.ShowDialog()
        End Using
    End Sub
End Module
