' Converts single Visio shapes into drawing parts (lines, polygons, circles, rectangles, text and
' images) and adds them to a package object. Each public method returns True when it added a part.
' Each method wraps the shape in a reader for its colours, patterns and geometry, and skips hidden
' or pathless shapes with a log entry. Page inches are mapped to output units by subtracting the
' inherited origin x0_inch and y0_inch, flipping Y and multiplying by 25.4. Circles, ellipses and
' rotated rectangles fall back on LineShape or PolygonShape, and LineShape passes closed filled
' paths to PolygonShape. Geometric parts set the shared outOfFrame flag when a checked point lies
' outside 0..dpiWidth or 0..dpiHeight; nothing here clears it.
Imports Digital.NorbeLio.ShapeWrapper
Imports Digital.NorbeLio.GlobalizationWrapper
Imports Visio = Microsoft.Office.Interop.Visio

Namespace PageWrapper
    ''' <summary>
    ''' Holds one converter method per shape kind, all using the origin, frame size, log and
    ''' outOfFrame flag inherited from GroupShape.
    ''' </summary>
    Friend Class NormalShape
        Inherits GroupShape

        ''' <summary>
        ''' Passes page and resource straight to GroupShape and keeps no state of its own.
        ''' </summary>
        Public Sub New(ByVal page As Visio.Page, ByVal resource As LoadXML)
            MyBase.New(page, resource)
        End Sub

        ''' <summary>
        ''' 線
        ''' </summary>
        ''' <param name="obj">反映先</param>
        ''' <param name="shape">線のシェイプ</param>
        Public Function LineShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean

            ' In the polygon branch the result is PolygonShape's.
            Dim sLine As New LineShape(shape, 0)

            ' A shape is skipped only when the line is hidden (100 % transparent or pattern 0) and
            ' the fill equals NoneColor, i.e. there is no fill.
            If (sLine.LineTransparent = 100 Or sLine.LinePattern = 0) And sLine.FillColor = Constants.NoneColor Then
                ' Logs the shape as having nothing to draw and reports False, so the caller knows
                ' that no part was added.
                LogNone()
                Return False
            ElseIf shape.Paths.Count < 1 Then
                ' This test runs after the visibility test, so a hidden shape without a path is
                ' logged as hidden rather than as an invalid path.
                LogNoneInvalidPath()
                Return False
            End If

            'パスを取得
            Dim lines As ArrayList = ShapeAbstract.GetShapePaths(shape, 1)

            '始点終点が一致する場合はポリゴンとして処理 
            If ShapeAbstract.StartEndPointMatch(shape, 0) And Not sLine.FillColor = Constants.NoneColor Then
                '塗りの色が透過でない場合はポリゴンとして処理 
                Return PolygonShape(obj, shape)
            Else

                ' The converted coordinates are stored as Integers, so each Double is rounded to
                ' the nearest whole number, with halves going to the even neighbour.
                Dim x1 As Integer
                Dim y1 As Integer
                Dim x2 As Integer
                Dim y2 As Integer
                Dim objLine As EXCreatePackage.Parts.ShapeLine

                ' GetShapePaths returns a flat list x, y, x, y in page inches. With x0_inch 0.5,
                ' y0_inch 11 and a first point of (2.5, 1.0), x1 = 2.0 * 25.4 = 50.8, stored as
                ' 51, and y1 = 10 * 25.4 = 254, so Y grows downward from the origin. The list
                ' needs at least four entries.
                x1 = ((CType(lines(0), Double) - x0_inch) * 25.4)
                y1 = ((y0_inch - CType(lines(1), Double)) * 25.4)
                x2 = ((CType(lines(2), Double) - x0_inch) * 25.4)
                y2 = ((y0_inch - CType(lines(3), Double)) * 25.4)

                ' The first two points form the line, and any further points are appended, which
                ' makes it a polyline.
                objLine = New EXCreatePackage.Parts.ShapeLine(x1, y1, x2, y2)

                ' The first point is checked here, before the loop below reuses x1 and y1.
                If x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight Then outOfFrame = True
                ' Starts at index 4 and steps by 2, so each pass reads one (x, y) pair; the list
                ' must hold whole pairs because i + 1 is read on every pass.
                If lines.Count > 4 Then
                    For i As Integer = 4 To lines.Count - 1 Step 2
                        x1 = ((CType(lines(i), Double) - x0_inch) * 25.4)
                        y1 = ((y0_inch - CType(lines(i + 1), Double)) * 25.4)

                        objLine.AddPosition(x1, y1)
                    Next
                End If

                ' The colour, pattern, weight and arrows all come from the same LineShape reader
                ' that made the visibility decision.
                objLine.SetFgColor(sLine.LineColor)

                ' Pattern and weight are narrowed to Byte, and CType throws an OverflowException
                ' outside 0..255, so the reader's values must stay in that range.
                objLine.SetLinePattern(CType(sLine.LinePatternProEX, Byte), CType(sLine.LineWeightProEX, Byte))
                objLine.SetArrowType(sLine.LineBeginEndArrowProEX, sLine.LineArrowTypeProEX)


                ' The part is added before the frame test, so a line that runs off the frame is
                ' still exported and is only flagged.
                obj.AddObject(objLine)

                log.logging("Line")
                log.loggingEnd()

                ' The loop has overwritten x1 and y1, so this test sees the second point and the
                ' last point; the first was checked before the loop.
                If (x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight) Or _
                    (x2 < 0 Or x2 > dpiWidth Or y2 < 0 Or y2 > dpiHeight) Then
                    outOfFrame = True
                End If

                Return True

            End If

        End Function

        ''' <summary>
        ''' 線
        ''' </summary>
        ''' <param name="obj">反映先</param>
        ''' <param name="shape">線のシェイプ</param>
        Public Function DivideLineShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean

            ' Every part of the shape goes into this one group, and the group is added to obj
            ' once, after the loop.
            Dim objLineGroup As New EXCreatePackage.Parts.ShapeGroup
            Dim sLine As New LineShape(shape, 0)
            Dim cellsGeomType As ArrayList = ShapeAbstract.GetGeometryTypeList(shape, 0)

            ' Here the path check comes before the visibility check, which is the reverse of the
            ' order in LineShape.
            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            'パスを取得
            Dim lines As ArrayList = ShapeAbstract.GetShapePaths(shape, 1)

            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim objLine As EXCreatePackage.Parts.ShapeLine

            If (sLine.LineTransparent = 100 Or sLine.LinePattern = 0) And sLine.FillColor = Constants.NoneColor Then
                LogNone()
                Return False
            Else
                ' Each entry is split at "=" and then at ",". The two numbers after "=" are the
                ' start index and end index of that part's coordinates within lines.
                Dim eachGeomType As ArrayList = ShapeAbstract.GetGeometryDivTypeList(cellsGeomType)

                For i As Integer = 0 To eachGeomType.Count - 1
                    Dim devide() As String = Split(CType(eachGeomType(i), String), "=")
                    Dim devidePaths() As String = Split(devide(1), ",")

                    'パーツごとに始点終点の一致を見る 
                    If ShapeAbstract.DivideStartEndPointMatch(devidePaths, lines) And Not sLine.FillColor = Constants.NoneColor Then
                        '塗りの色が透過でない場合はポリゴンとして処理
                        DividePolygonShape(objLineGroup, shape, devidePaths, lines)
                    Else
                        ' For a part that starts at index 8, the first point comes from lines(8)
                        ' and lines(9) and the second from lines(10) and lines(11). Both use the
                        ' same inch-to-unit conversion as LineShape.
                        x1 = ((CType(lines(CType(devidePaths(0), Integer)), Double) - x0_inch) * 25.4)
                        y1 = ((y0_inch - CType(lines(CType(devidePaths(0), Integer) + 1), Double)) * 25.4)
                        x2 = ((CType(lines(CType(devidePaths(0), Integer) + 2), Double) - x0_inch) * 25.4)
                        y2 = ((y0_inch - CType(lines(CType(devidePaths(0), Integer) + 3), Double)) * 25.4)

                        objLine = New EXCreatePackage.Parts.ShapeLine(x1, y1, x2, y2)

                        ' Each part's first point is checked before the loop below reuses x1 and y1.
                        If x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight Then outOfFrame = True
                        ' Extra points start four entries after the start and run up to the end
                        ' index inclusive. With start 8 and end 14 the loop visits 12 and 14 and
                        ' reads the pairs (12, 13) and (14, 15). When the end is not beyond start
                        ' + 4, no extra points are added.
                        If CType(devidePaths(0), Integer) + 4 < CType(devidePaths(1), Integer) Then
                            For n As Integer = CType(devidePaths(0), Integer) + 4 To CType(devidePaths(1), Integer) Step 2
                                x1 = ((CType(lines(n), Double) - x0_inch) * 25.4)
                                y1 = ((y0_inch - CType(lines(n + 1), Double)) * 25.4)

                                objLine.AddPosition(x1, y1)
                            Next
                        End If
                        ' Then its second point and its last point, so that every part is checked.
                        If (x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight) Or _
                            (x2 < 0 Or x2 > dpiWidth Or y2 < 0 Or y2 > dpiHeight) Then outOfFrame = True

                        objLine.SetFgColor(sLine.LineColor)

                        objLine.SetLinePattern(CType(sLine.LinePatternProEX, Byte), CType(sLine.LineWeightProEX, Byte))
                        objLine.SetArrowType(sLine.LineBeginEndArrowProEX, sLine.LineArrowTypeProEX)

                        ' Open parts are added to the group, not to obj, so they stay together
                        ' with any polygon parts of the same shape.
                        objLineGroup.AddObject(objLine)

                    End If

                Next
            End If

            ' The group is added even when the geometry list was empty and no part was created.
            obj.AddObject(objLineGroup)

            log.logging("Line")
            log.loggingEnd()

            ' Returns True whatever the number of parts drawn, and ignores the results of
            ' DividePolygonShape.
            Return True

        End Function

        ''' <summary>
        ''' ポリゴン
        ''' </summary>
        ''' <param name="obj">格納先</param>
        ''' <param name="shape">ポリゴンのシェイプ</param>
        Public Function DividePolygonShape(ByVal obj As EXCreatePackage.Parts.ShapeGroup, ByVal shape As Visio.Shape, ByVal pathNum() As String, ByVal linepaths As ArrayList) As Boolean


            ' The style comes from a fresh reader over the whole shape, so all polygon parts of
            ' one shape share the same colours and pattern. No visibility test is made here,
            ' because DivideLineShape has already made one.
            Dim sPoly As New PolygonShape(shape, 0)

            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim x3 As Integer
            Dim y3 As Integer
            Dim objPoly As EXCreatePackage.Parts.ShapePolygon


            ' The first three points of the part seed the polygon, so a part needs at least six
            ' coordinate entries from its start index.
            x1 = ((CType(linepaths(CType(pathNum(0), Integer)), Double) - x0_inch) * 25.4)
            y1 = ((y0_inch - CType(linepaths(CType(pathNum(0), Integer) + 1), Double)) * 25.4)
            x2 = ((CType(linepaths(CType(pathNum(0), Integer) + 2), Double) - x0_inch) * 25.4)
            y2 = ((y0_inch - CType(linepaths(CType(pathNum(0), Integer) + 3), Double)) * 25.4)
            x3 = ((CType(linepaths(CType(pathNum(0), Integer) + 4), Double) - x0_inch) * 25.4)
            y3 = ((y0_inch - CType(linepaths(CType(pathNum(0), Integer) + 5), Double)) * 25.4)

            objPoly = New EXCreatePackage.Parts.ShapePolygon(x1, y1, x2, y2, x3, y3)

            ' The first point is checked here, before the loop below reuses x1 and y1.
            If x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight Then outOfFrame = True
            ' The remaining points start six entries after the start and run to the end index
            ' inclusive. For example, start 0 and end 10 visits 6, 8 and 10.
            If CType(pathNum(0), Integer) + 6 < CType(pathNum(1), Integer) Then
                For n As Integer = CType(pathNum(0), Integer) + 6 To CType(pathNum(1), Integer) Step 2
                    x1 = ((CType(linepaths(n), Double) - x0_inch) * 25.4)
                    y1 = ((y0_inch - CType(linepaths(n + 1), Double)) * 25.4)

                    objPoly.AddPosition(x1, y1)
                Next
            End If

            objPoly.SetFgColor(sPoly.LineColor)

            objPoly.SetLinePattern(CType(sPoly.LinePatternProEX, Byte), CType(sPoly.LineWeightProEX, Byte))
            objPoly.SetFillFgColor(sPoly.FillColor)
            objPoly.SetFillBgColor(sPoly.FillPatternColor)
            ' A fill pattern is set only when it is positive; for zero or less, no pattern call is
            ' made.
            If (sPoly.FillPatternProEX > 0) Then
                objPoly.SetFillPattern(CType(sPoly.FillPatternProEX, UInteger))
            End If

            ' The polygon goes into the caller's group, not directly into the package.
            obj.AddObject(objPoly)

            log.logging("Polygon")
            log.loggingEnd()

            ' As in LineShape, x1 and y1 hold the last appended point here; the first was checked
            ' before the loop.
            If (x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight) Or _
                (x2 < 0 Or x2 > dpiWidth Or y2 < 0 Or y2 > dpiHeight) Or _
                (x3 < 0 Or x3 > dpiWidth Or y3 < 0 Or y3 > dpiHeight) Then
                outOfFrame = True
            End If
            Return True

        End Function


        ''' <summary>
        ''' 楕円
        ''' </summary>
        ''' <param name="obj">反映先</param>
        ''' <param name="shape">楕円のシェイプ</param>
        Public Function CircleShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean
            ' This reader supplies the transparency test, the geometry validity test, the bounding
            ' box and the style.
            Dim sCircle As New CircleShape(shape, 0)

            If sCircle.IsAllTransparent() Then
                LogNone()
                Return False

            ElseIf sCircle.invalidGeometry() Then
                ' Geometry that the circle reader rejects is redrawn from its path: as a line when
                ' it has no fill, and as a polygon when it has fill. Since the fill is NoneColor
                ' on the line branch, LineShape will not pass the shape on to PolygonShape.
                If sCircle.FillColor() = Constants.NoneColor Then
                    Return LineShape(obj, shape)
                Else
                    Return PolygonShape(obj, shape)
                End If

            ElseIf shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            'パスを取得
            Dim rect As ArrayList = sCircle.GetSquarePath(ShapeAbstract.GetShapePaths(shape, 1))

            ' GetSquarePath reduces the path to two corners, (rect(0), rect(1)) and (rect(2),
            ' rect(3)), and the circle is defined by that box.
            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim objCircle As EXCreatePackage.Parts.ShapeCircle

            x1 = ((CType(rect(0), Double) - x0_inch) * 25.4)
            y1 = ((y0_inch - CType(rect(1), Double)) * 25.4)
            x2 = ((CType(rect(2), Double) - x0_inch) * 25.4)
            y2 = ((y0_inch - CType(rect(3), Double)) * 25.4)

            objCircle = New EXCreatePackage.Parts.ShapeCircle(x1, y1, x2, y2)

            objCircle.SetFgColor(sCircle.LineColor)

            objCircle.SetLinePattern(CType(sCircle.LinePatternProEX, Byte), CType(sCircle.LineWeightProEX, Byte))
            objCircle.SetFillFgColor(sCircle.FillColor)
            objCircle.SetFillBgColor(sCircle.FillPatternColor)
            ' The fill pattern is applied only when positive, as for polygons and rectangles.
            If (sCircle.FillPatternProEX > 0) Then
                objCircle.SetFillPattern(CType(sCircle.FillPatternProEX, UInteger))
            End If

            obj.AddObject(objCircle)
            log.logging("Circle")
            log.loggingEnd()

            ' Both corners of the box are checked, which covers the whole circle because it lies
            ' inside them.
            If (x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight) Or _
                    (x2 < 0 Or x2 > dpiWidth Or y2 < 0 Or y2 > dpiHeight) Then
                outOfFrame = True
            End If

            Return True


        End Function

        ''' <summary>
        ''' 楕円
        ''' </summary>
        ''' <param name="obj">反映先</param>
        ''' <param name="shape">楕円のシェイプ</param>
        Public Function EllipseShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean

            ' This reader supplies the ellipse angle, which decides below whether a bounding box
            ' can describe the shape.
            Dim sEllipse As New EllipseShape(shape, 0)

            If sEllipse.IsAllTransparent() Then
                LogNone()
                Return False

            ElseIf sEllipse.invalidGeometry() Then

                ' Invalid geometry falls back in the same way as in CircleShape: to a line when
                ' there is no fill, and to a polygon otherwise.
                If sEllipse.FillColor() = Constants.NoneColor Then
                    Return LineShape(obj, shape)
                Else
                    Return PolygonShape(obj, shape)
                End If

            ElseIf Not sEllipse.Angle() Mod 90 = 0 And sEllipse.FillColor() = Constants.NoneColor Then
                '楕円で、回転あり、塗りの色が透過の場合は線として処理する。
                Return LineShape(obj, shape)
            ElseIf Not sEllipse.Angle() Mod 90 = 0 Then
                '楕円で、回転あり、塗りの色が透過でない場合はポリゴンとして処理する。
                Return PolygonShape(obj, shape)
            ElseIf shape.Paths.Count < 1 Then
                ' This test is reached only when the angle is a multiple of 90. Not binds more
                ' loosely than Mod and =, so the tests above read Not ((Angle Mod 90) = 0). An
                ' angle of 45 takes a fallback, while 180 gives 0 and is drawn from its box.
                LogNoneInvalidPath()
                Return False
            End If

            'パスを取得
            Dim ellipse As ArrayList = sEllipse.GetSquarePath(ShapeAbstract.GetShapePaths(shape, 1))

            ' The two corners of the bounding box are converted exactly as in CircleShape.
            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim objCircle As EXCreatePackage.Parts.ShapeCircle

            x1 = ((CType(ellipse(0), Double) - x0_inch) * 25.4)
            y1 = ((y0_inch - CType(ellipse(1), Double)) * 25.4)
            x2 = ((CType(ellipse(2), Double) - x0_inch) * 25.4)
            y2 = ((y0_inch - CType(ellipse(3), Double)) * 25.4)

            ' An ellipse is exported as a ShapeCircle that spans its box, so the width and height
            ' of the part can differ.
            objCircle = New EXCreatePackage.Parts.ShapeCircle(x1, y1, x2, y2)

            objCircle.SetFgColor(sEllipse.LineColor)

            objCircle.SetLinePattern(CType(sEllipse.LinePatternProEX, Byte), CType(sEllipse.LineWeightProEX, Byte))
            objCircle.SetFillFgColor(sEllipse.FillColor)
            objCircle.SetFillBgColor(sEllipse.FillPatternColor)
            If (sEllipse.FillPatternProEX > 0) Then
                objCircle.SetFillPattern(CType(sEllipse.FillPatternProEX, UInteger))
            End If

            obj.AddObject(objCircle)
            ' The log names the part "Circle" because that is the part type created.
            log.logging("Circle")
            log.loggingEnd()

            If (x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight) Or _
                    (x2 < 0 Or x2 > dpiWidth Or y2 < 0 Or y2 > dpiHeight) Then
                outOfFrame = True
            End If

            Return True

        End Function


        ''' <summary>
        ''' 四角
        ''' </summary>
        ''' <param name="obj">反映先</param>
        ''' <param name="shape">四角のシェイプ</param>
        Public Function RectShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean
            ' This reader supplies the rotation, the bounding box, the style and the corner
            ' rounding.
            Dim sRect As New RectShape(shape, 0)

            If sRect.IsAllTransparent() Then
                LogNone()
                Return False
            ElseIf sRect.Angle() <> 0 AndAlso sRect.Angle() Mod 90 <> 0 Then
                ' An angle that is not a multiple of 90 sends the shape to LineShape, which draws
                ' it as a polygon when its path is closed and filled. An angle of 30 goes there,
                ' while 90 or 180 stays here.
                Return LineShape(obj, shape)
            ElseIf shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            'パスを取得
            Dim rect As ArrayList = sRect.GetSquarePath(ShapeAbstract.GetShapePaths(shape, 1))

            ' An axis-aligned rectangle is fully described by the two corners that GetSquarePath
            ' returns.
            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim objRect As EXCreatePackage.Parts.ShapeRect

            x1 = ((CType(rect(0), Double) - x0_inch) * 25.4)
            y1 = ((y0_inch - CType(rect(1), Double)) * 25.4)
            x2 = ((CType(rect(2), Double) - x0_inch) * 25.4)
            y2 = ((y0_inch - CType(rect(3), Double)) * 25.4)

            objRect = New EXCreatePackage.Parts.ShapeRect(x1, y1, x2, y2)

            objRect.SetFgColor(sRect.LineColor)

            objRect.SetLinePattern(CType(sRect.LinePatternProEX, Byte), CType(sRect.LineWeightProEX, Byte))
            objRect.SetFillFgColor(sRect.FillColor)
            objRect.SetFillBgColor(sRect.FillPatternColor)
            If (sRect.FillPatternProEX > 0) Then
                objRect.SetFillPattern(CType(sRect.FillPatternProEX, UInteger))
            End If
            ' The round type is always set to 1. The corner size comes from LineRoundingProEX
            ' converted to Short, which throws an OverflowException outside the Short range.
            objRect.SetRoundType(1)
            objRect.SetRoundSize(CType(sRect.LineRoundingProEX, Short))

            obj.AddObject(objRect)
            log.logging("Rect")
            log.loggingEnd()

            ' Checking both corners covers the whole rectangle, because it is axis-aligned.
            If (x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight) Or _
                (x2 < 0 Or x2 > dpiWidth Or y2 < 0 Or y2 > dpiHeight) Then
                outOfFrame = True
            End If

            Return True

        End Function

        ''' <summary>
        ''' ポリゴン
        ''' </summary>
        ''' <param name="obj">格納先</param>
        ''' <param name="shape">ポリゴンのシェイプ</param>
        Public Function PolygonShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean

            ' PolygonShape makes its own visibility test, so shapes that arrive from other methods
            ' are checked again with the polygon reader.
            Dim sPoly As New PolygonShape(shape, 0)

            If sPoly.IsAllTransparent() Then
                LogNone()
                Return False
            End If

            '形状タイプを取得
            Dim cellsGeomType As ArrayList = ShapeAbstract.GetGeometryTypeList(shape, 0)
            ' These stay in inches from the origin as Doubles until they are scaled to Integers
            ' below.
            Dim x1 As Double
            Dim x2 As Double
            Dim xi As Double
            Dim y1 As Double
            Dim y2 As Double
            Dim yi As Double

            ' px0 and py0 are set only on the rounded branch; the path branch never reads them.
            Dim px0 As Double
            Dim py0 As Double
            Dim px1 As Integer
            Dim py1 As Integer
            Dim px2 As Integer
            Dim py2 As Integer
            Dim pxi As Integer
            Dim pyi As Integer
            Dim objPoly As EXCreatePackage.Parts.ShapePolygon

            'シェイプ固有のパスデータを取得
            Dim polyPaths As ArrayList
            ' For a shape with rounding, no rotation and a first geometry row tagged MoveTo, the
            ' vertices are read from the geometry cells instead of the computed path. The
            ' Paths.Count check is not made on this branch.
            If sPoly.LineRounding() > 0 And sPoly.Angle() = 0 And CType(cellsGeomType(0), Integer) = Visio.VisRowTags.visTagMoveTo Then
                polyPaths = New ArrayList
                ' px0 is the shape's left edge measured from the origin, and py0 is the origin
                ' minus the shape's top edge.
                px0 = sPoly.PinX() - sPoly.LocPinX() - x0_inch
                py0 = y0_inch - (sPoly.PinY() - sPoly.LocPinY() + sPoly.Height())

                Dim rowCnt As Integer
                Dim i As Integer

                rowCnt = shape.RowCount(Visio.VisSectionIndices.visSectionFirstComponent)

                ' Row 0 is skipped, and rows 1 to rowCnt - 1 each give one local X and one local Y
                ' in inches. With 6 rows this reads rows 1..5 and gives 10 entries.
                For i = 0 To rowCnt - 2
                    polyPaths.Add(shape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent, i + 1, Visio.VisCellIndices.visX).ResultIU())
                    polyPaths.Add(shape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent, i + 1, Visio.VisCellIndices.visY).ResultIU())
                Next

                ' Adding px0 to a local X gives the page X measured from the origin.
                x1 = (CType(polyPaths(0), Double) + px0)
                ' Height - (localY - py0) expands to y0_inch - (PinY - LocPinY + localY), the same
                ' form as the path branch. For example, with y0_inch 11, PinY 5, LocPinY 1 and
                ' localY 0.5, the result is 6.5.
                y1 = (sPoly.Height() - (CType(polyPaths(1), Double) - py0))
                x2 = (CType(polyPaths(2), Double) + px0)
                y2 = (sPoly.Height() - (CType(polyPaths(3), Double) - py0))
                xi = (CType(polyPaths(4), Double) + px0)
                yi = (sPoly.Height() - (CType(polyPaths(5), Double) - py0))
            Else
                If shape.Paths.Count < 1 Then
                    LogNoneInvalidPath()
                    Return False
                End If

                polyPaths = ShapeAbstract.GetShapePaths(shape, 1)

                x1 = (CType(polyPaths(0), Double) - x0_inch)
                y1 = (y0_inch - CType(polyPaths(1), Double))
                x2 = (CType(polyPaths(2), Double) - x0_inch)
                y2 = (y0_inch - CType(polyPaths(3), Double))
                xi = (CType(polyPaths(4), Double) - x0_inch)
                yi = (y0_inch - CType(polyPaths(5), Double))

            End If

            ' Either branch needs at least three vertices (six entries), and the scaling here
            ' rounds each value to an Integer.
            px1 = (x1 * 25.4)
            py1 = (y1 * 25.4)
            px2 = (x2 * 25.4)
            py2 = (y2 * 25.4)
            pxi = (xi * 25.4)
            pyi = (yi * 25.4)

            objPoly = New EXCreatePackage.Parts.ShapePolygon(px1, py1, px2, py2, pxi, pyi)

            ' The first vertex is checked here, before the loop below reuses px1 and py1.
            If px1 < 0 Or px1 > dpiWidth Or py1 < 0 Or py1 > dpiHeight Then outOfFrame = True
            'パスデータの数だけループする 
            If polyPaths.Count > 6 Then
                For n As Integer = 6 To polyPaths.Count - 1 Step 2
                    ' The same condition is tested again for every vertex, so each later vertex
                    ' uses the coordinate system chosen for the first three.
                    If sPoly.LineRounding() > 0 And sPoly.Angle() = 0 And CType(cellsGeomType(0), Integer) = Visio.VisRowTags.visTagMoveTo Then
                        px1 = ((CType(polyPaths(n), Double) + px0) * 25.4)
                        py1 = ((sPoly.Height() - (CType(polyPaths(n + 1), Double) - py0)) * 25.4)
                    Else
                        px1 = ((CType(polyPaths(n), Double) - x0_inch) * 25.4)
                        py1 = ((y0_inch - CType(polyPaths(n + 1), Double)) * 25.4)
                    End If

                    objPoly.AddPosition(px1, py1)
                Next
            End If

            objPoly.SetFgColor(sPoly.LineColor)

            objPoly.SetLinePattern(CType(sPoly.LinePatternProEX, Byte), CType(sPoly.LineWeightProEX, Byte))
            objPoly.SetFillFgColor(sPoly.FillColor)
            objPoly.SetFillBgColor(sPoly.FillPatternColor)

            If (sPoly.FillPatternProEX > 0) Then
                objPoly.SetFillPattern(CType(sPoly.FillPatternProEX, UInteger))
            End If


            ' The polygon is added before the frame test, so a shape that runs off the frame is
            ' still exported.
            obj.AddObject(objPoly)

            log.logging("Polygon")
            log.loggingEnd()

            ' By this point px1 and py1 hold the last appended vertex; the first was checked
            ' before the loop.
            If (px1 < 0 Or px1 > dpiWidth Or py1 < 0 Or py1 > dpiHeight) Or _
                (px2 < 0 Or px2 > dpiWidth Or py2 < 0 Or py2 > dpiHeight) Or _
                (pxi < 0 Or pxi > dpiWidth Or pyi < 0 Or pyi > dpiHeight) Then
                outOfFrame = True
            End If

            Return True

        End Function

        ''' <summary>
        ''' テキスト
        ''' </summary>
        ''' <param name="obj">反映先</param>
        ''' <param name="shape">テキスト　シェイプ</param>
        Public Function TextShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean

            ' This reader supplies the text content, font, size, language, colours, styling and
            ' the pin-based position.
            Dim sText As New textShape(shape)

            ' Shapes without text return False with no log entry. Shapes that pass get their name
            ' logged before the remaining checks.
            If Not ShapeAbstract.IsText(shape) Then
                Return False
            End If
            log.logging(shape.Name + " " + "Text" + " -> ")

            ' Fully transparent text is logged as having nothing to draw.
            If (sText.TextTransparent = 100) Then
                LogNone()
                Return False
            End If

            Dim x1 As Integer
            Dim y1 As Integer
            Dim objText As EXCreatePackage.Parts.ShapeText

            ' A shape without geometry is placed from its pin, with left edge PinX - LocPinX and
            ' top edge PinY - LocPinY + Height. With PinX 3, LocPinX 1 and x0_inch 0.5, the left
            ' edge gives 1.5 * 25.4 = 38.1, stored as 38.
            If shape.GeometryCount < 1 Then
                x1 = (((sText.PinX - sText.LocPinX) - x0_inch) * 25.4)
                y1 = ((y0_inch - (sText.PinY - sText.LocPinY + sText.Height)) * 25.4)
            Else
                If shape.Paths.Count < 1 Then
                    LogNoneInvalidPath()
                    Return False
                End If

                ' Only the first corner of the box is used as the text's anchor point.
                Dim text As ArrayList = sText.GetSquarePath(ShapeAbstract.GetShapePaths(shape, 1))

                x1 = ((CType(text(0), Double) - x0_inch) * 25.4)
                y1 = ((y0_inch - CType(text(1), Double)) * 25.4)
            End If
            objText = New EXCreatePackage.Parts.ShapeText(x1, y1, sText.TextProEX, sText.TextFont, sText.TextPointsProEX, sText.TextLangID)

            objText.SetFgColor(sText.TextColor)
            objText.SetBgColor(sText.TextFillColor)

            objText.SetBold(sText.TextBold)
            objText.SetItalic(sText.TextItalic)
            objText.SetAlign(sText.TextHAlign)

            ' Text is never tested against the frame, so a text part does not set outOfFrame.
            obj.AddObject(objText)

            log.logging("Text")
            log.loggingEnd()

            Return True

        End Function

        ''' <summary>
        ''' 画像
        ''' </summary>
        ''' <param name="obj">反映先</param>
        ''' <param name="shape">画像のシェイプ</param>
        Public Function ImageShape(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean

            ' This reader decides transparency and turns the shape's path into a bounding box.
            Dim imageParse As New ImageShape(shape)

            If imageParse.IsFullTransparent() Then
                LogNone()
                Return False
            ElseIf shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            'オブジェクト
            Dim objImage As EXCreatePackage.Parts.ShapeImage

            Dim imageFile As String
            ' The bitmap goes into a temp folder under the application folder with a generated
            ' name ending in bmp. The folder is created before Export writes into it, and Visio's
            ' Export picks the image format from the extension.
            imageFile = _Shared.GetAppFolderPath & Constants.tempDirName & "\" & _Shared.GetTemporaryFileName("bmp")
            _Shared.CreateDirectory(_Shared.GetAppFolderPath & Constants.tempDirName)

            'エクスポートイメージファイルを取得
            shape.Export(imageFile)

            'パスを取得
            Dim rect As ArrayList = imageParse.GetSquarePath(ShapeAbstract.GetShapePaths(shape, 1))

            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer

            x1 = ((CType(rect(0), Double) - x0_inch) * 25.4)
            y1 = ((y0_inch - CType(rect(1), Double)) * 25.4)
            x2 = ((CType(rect(2), Double) - x0_inch) * 25.4)
            y2 = ((y0_inch - CType(rect(3), Double)) * 25.4)

            ' The part gets only the file path and the box; the exported file is left on disk by
            ' this method.
            objImage = New EXCreatePackage.Parts.ShapeImage(x1, y1, x2, y2, imageFile)

            obj.AddObject(objImage)

            log.logging("Image")
            log.loggingEnd()

            ' Both corners of the image box are checked against the frame.
            If (x1 < 0 Or x1 > dpiWidth Or y1 < 0 Or y1 > dpiHeight) Or _
                    (x2 < 0 Or x2 > dpiWidth Or y2 < 0 Or y2 > dpiHeight) Then
                outOfFrame = True
            End If

            Return True

        End Function

    End Class

End Namespace
