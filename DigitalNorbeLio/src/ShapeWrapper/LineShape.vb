' Wrapper for one-dimensional shapes that exposes the begin and end point cells of the XForm1D row
' as read-write coordinates. Each accessor fetches its cell again through the mShape field
' inherited from ShapeAbstract and works in internal units (inches). Setters use ResultIUForce, so
' guarded cells are written too.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend Class LineShape
        Inherits ShapeAbstract

        ''' <summary>
        ''' The geometry index defaults to 0 and is passed unchanged to ShapeAbstract.
        ''' </summary>
        Sub New(ByVal shape As Visio.Shape, Optional ByVal geometry As Integer = 0)
            MyBase.New(shape, geometry)

            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化

        End Sub


#Region "public"
        ''' <summary>
        ''' Begin and end points are in the parent's coordinates. The segment length is Sqrt((EndX -
        ''' BeginX)^2 + (EndY - BeginY)^2), so begin (1, 1) and end (4, 5) give 5.
        ''' </summary>
        Public Property BeginX() As Double
            Set(ByVal value As Double)
                Dim cBeginX As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DBeginX)
                ' Moving only BeginX changes the length; to shift the whole line without reshaping
                ' it, change BeginX and EndX by the same amount.
                cBeginX.ResultIUForce = value
            End Set
            Get
                Dim cBeginX As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DBeginX)
                Return cBeginX.ResultIU
            End Get
        End Property

        Public Property BeginY() As Double
            Set(ByVal value As Double)
                Dim cBeginY As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DBeginY)
                cBeginY.ResultIUForce = value
            End Set
            Get
                Dim cBeginY As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DBeginY)
                Return cBeginY.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' EndX and EndY give the point the line runs to; swapping them with BeginX and BeginY
        ''' reverses its direction but keeps its length.
        ''' </summary>
        Public Property EndX() As Double
            Set(ByVal value As Double)
                Dim cEndX As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DEndX)
                cEndX.ResultIUForce = value
            End Set
            Get
                Dim cEndX As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DEndX)
                Return cEndX.ResultIU
            End Get
        End Property

        Public Property EndY() As Double
            Set(ByVal value As Double)
                Dim cEndY As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DEndY)
                cEndY.ResultIUForce = value
            End Set
            Get
                Dim cEndY As Visio.Cell = MyBase.mShape.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowXForm1D, _
                            Visio.VisCellIndices.vis1DEndY)
                Return cEndY.ResultIU
            End Get
        End Property
#End Region

    End Class
End Namespace
