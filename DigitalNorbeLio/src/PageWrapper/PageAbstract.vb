' Base wrapper for one Visio page that reads and writes page-level ShapeSheet cells of that page
' through typed properties. Every getter and setter looks its cell up again through
' PageSheet.CellsSRC, so no value is cached and each read reflects the sheet at that moment.
' Lengths are in Visio internal units (inches), and setters use the Force variants, which write
' even to guarded cells. Derived classes share the page, the resource loader, the anchor and size
' fields and the logger, and must assign log before either logging helper runs.
Imports Microsoft.Office.Interop


Namespace PageWrapper
    Friend MustInherit Class PageAbstract
        'デフォルト値
        Protected mPage As Visio.Page
        Protected mResource As GlobalizationWrapper.LoadXML
        'shapeのアンカーの左上の座標がinch単位で入る
        Protected x0_inch As Double
        Protected y0_inch As Double
        'shapeのサイズがドット単位で入る
        Protected dpiWidth As Integer
        Protected dpiHeight As Integer
        'アンカーがフレーム外か
        Protected outOfFrame As Boolean = False
        ''' <summary>
        ''' Never assigned in this class; a derived class must set it before LogNone or
        ''' LogNoneInvalidPath runs, otherwise those calls throw NullReferenceException.
        ''' </summary>
        Protected log As Logger

        ''' <summary>
        ''' Only stores the page and the resource; log stays Nothing, the anchor and size fields
        ''' stay 0 and outOfFrame stays False until a derived class fills them.
        ''' </summary>
        Sub New(ByVal page As Visio.Page, ByVal resource As GlobalizationWrapper.LoadXML)
            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化
            mPage = page
            mResource = resource
        End Sub

        ''' <summary>
        ''' Writes the fixed text "None" and then calls loggingEnd; LogNoneInvalidPath does the same
        ''' with a different text, so the two differ only in the message written.
        ''' </summary>
        Sub LogNone()
            log.logging("None")
            log.loggingEnd()
        End Sub

        Sub LogNoneInvalidPath()
            log.logging("None(Invalid Path)")
            log.loggingEnd()
        End Sub

#Region "public"

        ''' <summary>
        ''' Page width in internal units, read with ResultIU and written with ResultIUForce; for
        ''' example, an A4 portrait page reads about 8.27, since 210 mm divided by 25.4 is 8.267.
        ''' </summary>
        Public Property PageWidth() As Double
            Set(ByVal value As Double)
                Dim cPageWidth As Visio.Cell = mPage.PageSheet.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowPage, _
                            Visio.VisCellIndices.visPageWidth)
                cPageWidth.ResultIUForce = value
            End Set
            Get
                Dim cPageWidth As Visio.Cell = mPage.PageSheet.CellsSRC( _
                            Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowPage, _
                            Visio.VisCellIndices.visPageWidth)
                Return cPageWidth.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as PageWidth on the PageHeight cell; an A4 portrait page reads about 11.69
        ''' (297 / 25.4).
        ''' </summary>
        Public Property PageHeight() As Double
            Set(ByVal value As Double)
                Dim cPageHeight As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowPage, _
                                    Visio.VisCellIndices.visPageHeight)
                cPageHeight.ResultIUForce = value
            End Set
            Get
                Dim cPageHeight As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowPage, _
                                    Visio.VisCellIndices.visPageHeight)
                Return cPageHeight.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' Ruler origin and grid origin are separate cells in the RulerGrid row, so setting
        ''' XRulerOrigin leaves XGridOrigin unchanged, and both must be set to keep ruler and grid
        ''' aligned.
        ''' </summary>
        Public Property XRulerOrigin() As Double
            Set(ByVal value As Double)
                Dim cXRulerOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowRulerGrid, _
                                    Visio.VisCellIndices.visXRulerOrigin)
                cXRulerOrigin.ResultIUForce = value
            End Set
            Get
                Dim cXRulerOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                   Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowRulerGrid, _
                                   Visio.VisCellIndices.visXRulerOrigin)
                Return cXRulerOrigin.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' Grid origin along X in internal units; like every property here, it fetches its cell
        ''' again on each access.
        ''' </summary>
        Public Property XGridOrigin() As Double
            Set(ByVal value As Double)
                Dim cXGridOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowRulerGrid, _
                                    Visio.VisCellIndices.visXGridOrigin)
                cXGridOrigin.ResultIUForce = value
            End Set
            Get
                Dim cXGridOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowRulerGrid, _
                                    Visio.VisCellIndices.visXGridOrigin)
                Return cXGridOrigin.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' Vertical counterpart of XRulerOrigin, independent of YGridOrigin.
        ''' </summary>
        Public Property YRulerOrigin() As Double
            Set(ByVal value As Double)
                Dim cYRulerOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowRulerGrid, _
                                    Visio.VisCellIndices.visYRulerOrigin)
                cYRulerOrigin.ResultIUForce = value
            End Set
            Get
                Dim cYRulerOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowRulerGrid, _
                                    Visio.VisCellIndices.visYRulerOrigin)
                Return cYRulerOrigin.ResultIU

            End Get
        End Property

        ''' <summary>
        ''' Vertical grid origin in internal units, independent of YRulerOrigin.
        ''' </summary>
        Public Property YGridOrigin() As Double
            Set(ByVal value As Double)
                Dim cYGridOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowRulerGrid, _
                                    Visio.VisCellIndices.visYGridOrigin)
                cYGridOrigin.ResultIUForce = value

            End Set
            Get
                Dim cYGridOrigin As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowRulerGrid, _
                                    Visio.VisCellIndices.visYGridOrigin)
                Return cYGridOrigin.ResultIU
            End Get
        End Property

        ''' <summary>
        ''' The setter writes a formula rather than a result: Boolean.ToString yields "True" or
        ''' "False", which Visio evaluates as a logical formula. The getter treats any nonzero
        ''' result as True, so results of 1 and -1 both read as True and only 0 reads as False.
        ''' </summary>
        Public Property OnPage() As Boolean
            Set(ByVal value As Boolean)
                Dim cOnPage As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowPrintProperties, _
                                    Visio.VisCellIndices.visPrintPropertiesOnPage)
                cOnPage.FormulaForce = value.ToString()
            End Set
            Get
                Dim cOnPage As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowPrintProperties, _
                                    Visio.VisCellIndices.visPrintPropertiesOnPage)
                '標準フレームはTrueでない場合がある
                Return Not (cOnPage.ResultIU = 0)
            End Get
        End Property

        ''' <summary>
        ''' The getter converts the numeric ResultIU to the VisCellVals enum implicitly, and the
        ''' setter writes the enum's numeric value back with ResultIUForce, so the cell round-trips
        ''' as a plain number.
        ''' </summary>
        Public Property PrintPageOrientation() As Visio.VisCellVals
            Set(ByVal value As Visio.VisCellVals)
                Dim cPageOrientation As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowPrintProperties, _
                                    Visio.VisCellIndices.visPrintPropertiesPageOrientation)
                cPageOrientation.ResultIUForce = value
            End Set
            Get
                Dim cPageOrientation As Visio.Cell = mPage.PageSheet.CellsSRC( _
                                    Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowPrintProperties, _
                                    Visio.VisCellIndices.visPrintPropertiesPageOrientation)
                Return cPageOrientation.ResultIU
            End Get
        End Property

#End Region

    End Class
End Namespace
