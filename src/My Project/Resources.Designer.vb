Namespace My.Resources
    'タスクトレイのアイコン（Resources.resx）
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("FakeTVRecorder.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        '待機中のアイコン
        Friend ReadOnly Property FakeTvmaid() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("FakeTvmaid"), System.Drawing.Icon)
            End Get
        End Property

        '番組データ取得中のアイコン
        Friend ReadOnly Property FakeTvmaid2() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("FakeTvmaid2"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
