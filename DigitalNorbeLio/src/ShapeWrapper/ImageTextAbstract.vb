' Base for wrappers that hold a Visio shape directly, without ShapeAbstract, and expose its
' position, pin and size cells as properties. Each property fetches its XFormOut cell through
' CellsSRC on every access and reads or writes it in internal units (inches). Setters use
' ResultIUForce, so guarded cells are overwritten too. GetSquarePath does not touch the wrapped
' shape: it reduces a flat list of coordinates to four extremes.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend MustInherit Class ImageTextAbstract
        ''' <summary>
        ''' Set once by the constructor and exposed read-only through Shape; as a Protected field,
        ''' derived classes can still reassign it.
        ''' </summary>
        Protected mShape As Visio.Shape

        Sub New(ByVal shape As Visio.Shape)
            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化
            mShape = shape
        End Sub

        Public ReadOnly Property Shape() As Visio.Shape
            Get
                Return mShape
            End Get
        End Property

        ''' <summary>
        ''' Expects paths as a flat list x0, y0, x1, y1, ... of values convertible to Double, and
        ''' returns [xMin, yMin, xMax, yMax] in that order. An empty list fails at paths(0) and an
        ''' odd count fails at paths(i + 1) with ArgumentOutOfRangeException; a single pair returns
        ''' that point twice.
        ''' </summary>
        Public Function GetSquarePath(ByVal paths As ArrayList) As ArrayList

            Dim newSquarePath As ArrayList = New ArrayList
            Dim xMax As Double
            Dim yMax As Double
            Dim xMin As Double
            Dim yMin As Double
            Dim x As Double
            Dim y As Double
            ' The first pair seeds both extremes, so the loop starts at index 2.
            xMin = CType(paths(0), Double)
            yMin = CType(paths(1), Double)
            xMax = xMin
            yMax = yMin
            For i As Integer = 2 To paths.Count - 1 Step 2
                x = CType(paths(i), Double)
                y = CType(paths(i + 1), Double)
                ' ElseIf is enough for x because xMax never falls below xMin. Example for x values
                ' 1, 3, 0: both extremes start at 1, then 3 raises xMax to 3, then 0 lowers xMin
                ' to 0.
                If (x >= xMax) Then
                    xMax = x
                ElseIf (x <= xMin) Then
                    xMin = x
                End If

                If (y <= yMax) Then
                    yMax = y
                ElseIf (y >= yMin) Then
                    yMin = y
                End If
            Next
            newSquarePath.Add(xMin)
            newSquarePath.Add(yMin)
            newSquarePath.Add(xMax)
            newSquarePath.Add(yMax)
            Return newSquarePath
        End Function


#Region "public"

        ''' <summary>
        ''' Pin position in the parent's coordinates, in internal units; the shape is placed and
        ''' rotated about this point.
        ''' </summary>
        Public Property PinX() As Double
            Set(ByVal value As Double)
                Dim cPinX As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormPinX)
                cPinX.ResultIUForce = value
            End Set
            Get
                Dim cPinX As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormPinX)
                Return cPinX.ResultIU
            End Get
        End Property

        Public Property PinY() As Double
            Set(ByVal value As Double)
                Dim cPinY As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormPinY)
                cPinY.ResultIUForce = value
            End Set
            Get
                Dim cPinY As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormPinY)
                Return cPinY.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' Pin position relative to the shape's own lower-left corner; for an unrotated shape the
        ''' left edge sits at PinX - LocPinX, so PinX 4 and LocPinX 1 put it at 3.
        ''' </summary>
        Public Property LocPinX() As Double
            Set(ByVal value As Double)
                Dim cLocPinX As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormLocPinX)
                cLocPinX.ResultIUForce = value
            End Set
            Get
                Dim cLocPinX As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormLocPinX)
                Return cLocPinX.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' Vertical counterpart of LocPinX: when unrotated, the bottom edge is at PinY - LocPinY.
        ''' </summary>
        Public Property LocPinY() As Double
            Set(ByVal value As Double)
                Dim cLocPinY As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormLocPinY)
                cLocPinY.ResultIUForce = value
            End Set
            Get
                Dim cLocPinY As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormLocPinY)
                Return cLocPinY.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' Width in internal units; ResultIUForce replaces any formula in the cell with the
        ''' constant value.
        ''' </summary>
        Public Property Width() As Double
            Set(ByVal value As Double)
                Dim cWidth As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormWidth)
                cWidth.ResultIUForce = value
            End Set
            Get
                Dim cWidth As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormWidth)
                Return cWidth.ResultIU
            End Get
        End Property

        Public Property Height() As Double
            Set(ByVal value As Double)
                Dim cHeight As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormHeight)
                cHeight.ResultIUForce = value
            End Set
            Get
                Dim cHeight As Visio.Cell = mShape.CellsSRC( _
                        Visio.VisSectionIndices.visSectionObject, _
                        Visio.VisRowIndices.visRowXFormOut, _
                        Visio.VisCellIndices.visXFormHeight)
                Return cHeight.ResultIU
            End Get
        End Property

#End Region

    End Class
End Namespace
