' Rectangle wrapper adding nothing to RectPolygonAbstract; the constructor forwards the shape and
' the optional geometry index, default 0.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend Class RectShape
        Inherits RectPolygonAbstract

        Sub New(ByVal shape As Visio.Shape, Optional ByVal geometry As Integer = 0)
            MyBase.New(shape, geometry)
            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化
        End Sub
    End Class
End Namespace
