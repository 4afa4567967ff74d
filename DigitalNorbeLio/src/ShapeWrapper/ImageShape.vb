Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    ''' <summary>
    ''' Image wrapper built on ImageTextAbstract rather than ShapeAbstract, so it takes no geometry
    ''' index and reaches the shape through mShape.
    ''' </summary>
    Friend Class ImageShape
        Inherits ImageTextAbstract

        ''' <summary>
        ''' The shape goes to ImageTextAbstract, which stores it in mShape; the Transparency getter
        ''' below reads through that field on every access.
        ''' </summary>
        Sub New(ByVal shape As Visio.Shape)
            MyBase.New(shape)

            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化

        End Sub

        ''' <summary>
        ''' Only a Transparency value of exactly 100 counts as full; any other value gives False.
        ''' </summary>
        Public Function IsFullTransparent() As Boolean
            If Me.Transparency() = 100 Then
                Return True
            Else
                Return False
            End If
        End Function


#Region "public"


        Public ReadOnly Property Transparency() As Integer
            Get
                ' The cell is the Transparency cell of the shape's Image row, looked up again on
                ' each call, so no value is cached between reads.
                Dim cFillTransparency As Visio.Cell = MyBase.mShape.CellsSRC( _
                                                    Visio.VisSectionIndices.visSectionObject, _
                                                    Visio.VisRowIndices.visRowImage, _
                                                    Visio.VisCellIndices.visImageTransparency)
                If cFillTransparency.ResultIU = 0 Then
                    Return 0
                Else
                    Return 0
                End If
            End Get

        End Property

#End Region

    End Class
End Namespace
