'*****************************************************************************
'　機能： プログラムが読み書きするファイルのパス(すべてプログラムと同じフォルダ)
'*****************************************************************************
Public Class SystemProperty

    ''' <summary>ワークスペースフォルダ(パノラマ画像とパノラマXML)</summary>
    Public Shared ReadOnly Property WorkspacePath() As String
        Get
            ' Built on the application's base directory rather than the current directory, so
            ' every path stays fixed whatever folder the program is started from.
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Workspace")
        End Get
    End Property

    ''' <summary>パノラマXML</summary>
    Public Shared ReadOnly Property PanoramaXMLPath() As String
        Get
            ' Lives inside the workspace folder, which Main creates at startup.
            Return Path.Combine(WorkspacePath, "Panorama.xml")
        End Get
    End Property

    ''' <summary>最後に画像を読み込んだフォルダを保持するファイル</summary>
    Public Shared ReadOnly Property SourceImageDirPath() As String
        Get
            ' Kept beside the program rather than in the workspace folder.
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SourceImageDir.txt")
        End Get
    End Property

    ''' <summary>画面の位置とサイズを保持するファイル</summary>
    Public Shared ReadOnly Property WindowPositionPath() As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowPosition.txt")
        End Get
    End Property
End Class
