' Shared base for rectangle and polygon wrappers, giving them the same line, background and
' combined transparency tests over properties inherited from ShapeAbstract.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend MustInherit Class RectPolygonAbstract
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
            If Me.LineTransparent = 100 Or Me.LinePattern < 1 Or Me.LineColor = Constants.NoneColor Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function IsBackgroundTransparent() As Boolean
            ' The background counts as transparent when both fill transparencies are 100, or when
            ' the fill color alone equals NoneColor, whatever the transparencies are.
            If (Me.FillBackGroundTrans = 100 And Me.FillForeGroundTrans = 100) Or Me.FillColor = Constants.NoneColor Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
End Namespace
