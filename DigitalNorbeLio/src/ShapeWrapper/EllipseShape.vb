' Ellipse wrapper adding nothing to CircleEllipseAbstract; it forwards the shape and the geometry
' index, default 0.
Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    Friend Class EllipseShape
        Inherits CircleEllipseAbstract

        Sub New(ByVal shape As Visio.Shape, Optional ByVal geometry As Integer = 0)
            MyBase.New(shape, geometry)

        End Sub

    End Class
End Namespace
