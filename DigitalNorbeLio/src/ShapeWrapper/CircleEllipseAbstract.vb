' Shared base for circle and ellipse wrappers. It adds transparency tests and a check of the
' geometry row formulas against a fixed ellipse layout. IsAllTransparent combines the line and
' background tests, which read line and fill properties inherited from ShapeAbstract.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend MustInherit Class CircleEllipseAbstract
        Inherits ShapeAbstract

        Sub New(ByVal shape As Visio.Shape, Optional ByVal geometry As Integer = 0)
            MyBase.New(shape, geometry)
        End Sub

        Public Function IsAllTransparent() As Boolean
            If Me.IsLineTransparent And Me.IsBackgroundTransparent Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function IsLineTransparent() As Boolean
            ' VB's Or does not short-circuit, so all three properties are read on every call; any
            ' one of them alone makes the line count as transparent.
            If Me.LineTransparent = 100 Or Me.LinePattern < 1 Or Me.LineColor = Constants.NoneColor Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function IsBackgroundTransparent() As Boolean
            ' Both fill transparencies must be 100, or the fill color alone must equal NoneColor.
            If (Me.FillBackGroundTrans = 100 And Me.FillForeGroundTrans = 100) Or Me.FillColor = Constants.NoneColor Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True when the formulas of the geometry section's rows after row 0, read cell by
        ''' cell in order, differ as text from the six expected strings; an empty section returns
        ''' False.
        ''' </summary>
        Public Function invalidGeometry() As Boolean
            Dim sl As New ArrayList
            Dim i As Integer
            Dim section As Short
            Dim rowCnt As Integer
            Dim j As Integer
            Dim s() As String = {"Width*0.5", "Height*0.5", "Width*1", "Height*0.5", "Width*0.5", "Height*1"}
            Dim al As New ArrayList(s)
            section = Visio.VisSectionIndices.visSectionFirstComponent + Me.Geometry
            rowCnt = mShape.RowCount(section)
            For i = 1 To rowCnt - 1
                Dim rowCellCnt As Integer
                rowCellCnt = mShape.RowsCellCount(section, CShort(i))
                For j = 0 To rowCellCnt - 1
                    Dim f As String
                    f = mShape.CellsSRC(section, CShort(i), j).Formula()
                    sl.Add(f)
                Next
            Next i
            For j = 0 To sl.Count() - 1
                ' The comparison is exact string equality, so an equivalent formula such as
                ' "Width/2" still counts as a mismatch.
                If CType(sl(j), String) <> CType(al(j), String) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
End Namespace
