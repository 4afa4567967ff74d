' ShapeAbstract wrapper with no members of its own, whose constructor passes Nothing, the default
' value of the geometry parameter's type.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend Class DPIShape
        Inherits ShapeAbstract

        Sub New(ByVal shape As Visio.Shape)
            MyBase.New(shape, Nothing)

            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化
        End Sub
    End Class
End Namespace
