' Group shape wrapper with no geometry argument; its constructor always passes geometry index 0 to
' ShapeAbstract.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend Class GroupShape
        Inherits ShapeAbstract

        Sub New(ByVal shape As Visio.Shape)
            MyBase.New(shape, 0)

            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化
        End Sub
    End Class
End Namespace
