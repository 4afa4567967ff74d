' Converts the geometry of Visio shapes inside a group into circle, line, polygon and rectangle
' objects and adds them to a caller-supplied ShapeGroup. Each point goes from page inches to whole
' millimetres, measured right from x0_inch and down from y0_inch. The ellipse, circle and
' rectangle converters hand rotated or degenerate geometry to the line or polygon converter. The
' line converter hands closed, filled outlines to the polygon converter, and the divide-line
' converter splits one geometry into segments collected in a nested group. Every converter shares
' the outOfFrame flag, which it only ever sets to True when a checked point lies outside
' 0..dpiWidth or 0..dpiHeight.
Imports EXCreatePackage.Parts
Imports Microsoft.Office.Interop
Imports Digital.NorbeLio.ShapeWrapper
Imports Digital.NorbeLio.GlobalizationWrapper

Namespace PageWrapper

    ''' <summary>
    ''' Every converter returns False only when the shape is skipped as invisible or has no paths.
    ''' When it delegates, it returns the delegate's result, so a caller cannot tell which converter
    ''' drew the shape. The fields x0_inch, y0_inch, dpiWidth, dpiHeight, outOfFrame and log are
    ''' read or set here but are not declared in this class.
    ''' </summary>
    Friend Class GroupShapeMG
        Inherits PageAbstract

        ''' <summary>
        ''' Passes the page and resource straight to the base constructor; this class keeps no state
        ''' of its own.
        ''' </summary>
        Public Sub New(ByVal page As Visio.Page, ByVal resource As LoadXML)
            MyBase.New(page, resource)
        End Sub

        ''' --------------------------------------------------------------------
        ''' <summary>
        '''     Ellipse描画処理(Group):Circle[138]
        ''' </summary>
        ''' <param name="obj">ShapeGroupオブジェクト</param>
        ''' <param name="shape">Ellipse図形を示すVisioオブジェクト</param>
        ''' <param name="angle">Groupした図形の角度</param>
        ''' <param name="geometryNumber">図形のInv
        '''     Section番号</param>
        ''' <param name="pathCount">Group図形要素のCount数</param>
        ''' <returns>True:Eexcel Ellipse描画成功 False:Eexcel Ellipse描画出来ない</returns>
        ''' --------------------------------------------------------------------
        Public Function EllipseShapeMGGroup(ByVal obj As ShapeGroup, _
                                            ByVal shape As Visio.Shape, _
                                            ByVal angle As Double, _
                                            ByVal geometryNumber As Integer, _
                                            ByVal pathCount As Integer) As Boolean

            ' Style and geometry values for section geometryNumber of shape are read through
            ' ellipseShape for every decision below.
            Dim ellipseShape As EllipseShape = New EllipseShape(shape, geometryNumber)
            Dim parentShape As Visio.Shape
            Dim ellipse As ShapeCircle

            ' An ellipse whose line and fill are both invisible produces nothing and is only
            ' logged.
            If ellipseShape.IsAllTransparent() Then
                LogNone()
                Return False
            End If

            If ellipseShape.invalidGeometry() Then
                ' A fill value of NoneColor selects the line converter over the polygon converter,
                ' both here and in the rotation check below.
                If ellipseShape.FillColor = Constants.NoneColor Then
                    Return LineShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
                Else
                    Return PolygonShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
                End If
            End If

            ' The group angle and the ellipse's own angle are added before the check, so a shape
            ' is rotated only in total. For example, 30 + 15 = 45 and 45 Mod 90 = 45: an unfilled
            ' ellipse goes to the line converter and a filled one goes to the polygon converter.
            ' For 60 + 30 = 90, the Mod gives 0 and the ellipse is drawn here as an upright
            ' ShapeCircle. VB's And evaluates both sides.
            If (angle + ellipseShape.Angle) Mod 90 <> 0 And ellipseShape.FillColor = Constants.NoneColor Then
                Return LineShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
            Else
                If (angle + ellipseShape.Angle) Mod 90 <> 0 Then
                    Return PolygonShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
                End If
            End If

            ' This check comes after the delegations, so the line and polygon converters apply
            ' their own path checks to the shapes they receive.
            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            parentShape = shape.Parent

            ' Only path 1 is read here, whatever pathCount says. GetSquarePath reduces the
            ' page-inch points so that paths(0..1) and paths(2..3) serve as the two opposite
            ' corners of the bounding box.
            Dim paths As ArrayList = ellipseShape.GetSquarePath(ShapeAbstract.ConvertPathsToXYtoPage(parentShape, ShapeAbstract.GetShapePaths(shape, 1)))

            ' For Excel, Get Left, Top at 1 path point and Get Width, Height 2nd path point.
            Dim columnTopLeft As Integer = ((CDbl(paths(0)) - x0_inch) * 25.4)
            ' Visio's page y grows upward, so y is subtracted from y0_inch to measure downward.
            ' For example, with y0_inch = 10 and y = 8, 2 in × 25.4 = 50.8, which the Integer
            ' conversion rounds to 51.
            Dim rowTopLeft As Integer = ((y0_inch - CDbl(paths(1))) * 25.4)
            Dim columnRightBottom As Integer = ((CDbl(paths(2)) - x0_inch) * 25.4)
            Dim rowRightBottom As Integer = ((y0_inch - CDbl(paths(3))) * 25.4)

            ' Width and height are not computed here; ShapeCircle receives the two corners as they
            ' are.
            ellipse = New ShapeCircle(columnTopLeft, rowTopLeft, columnRightBottom, rowRightBottom)

            ellipse.SetFgColor(ellipseShape.LineColor)
            ellipse.SetLinePattern(ellipseShape.LinePatternProEX, ellipseShape.LineWeightProEX)
            ' Fill foreground and background colours are always passed on, but a fill pattern is
            ' set only when FillPatternProEX is positive.
            ellipse.SetFillFgColor(ellipseShape.FillColor)
            ellipse.SetFillBgColor(ellipseShape.FillPatternColor)

            If ellipseShape.FillPatternProEX > 0 Then
                ellipse.SetFillPattern(ellipseShape.FillPatternProEX)
            End If

            ' The circle is added before the frame check, so a shape that lies partly off the
            ' frame is still drawn and only flagged.
            obj.AddObject(ellipse)
            log.logging("Circle")
            log.loggingEnd()

            ' Both corners are tested against the frame. For example, a corner at x0_inch − 0.1
            ' gives −2.54, which rounds to −3 and sets outOfFrame. Nothing in this class resets
            ' the flag.
            If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or _
                rowTopLeft < 0 Or dpiHeight < rowTopLeft Or _
                columnRightBottom < 0 Or dpiWidth < columnRightBottom Or _
                rowRightBottom < 0 Or dpiHeight < rowRightBottom Then
                outOfFrame = True
            End If

            Return True
        End Function


        ''' --------------------------------------------------------------------
        ''' <summary>
        '''     Line描画処理(Group):Line[139]
        ''' </summary>
        ''' <param name="obj">ShapeGroupオブジェクト</param>
        ''' <param name="shape">Line図形を示すVisioオブジェクト</param>
        ''' <returns>True:Eexcel Line描画成功 False:Eexcel Line描画出来ない</returns>
        '''--------------------------------------------------------------------
        Public Function LineShapeMGGroup(ByVal obj As ShapeGroup, _
                                         ByVal shape As Visio.Shape, _
                                         ByVal angle As Double, _
                                         ByVal geometryNumber As Integer, _
                                         ByVal pathCount As Integer) As Boolean

            ' Draws an open polyline from x, y pairs in page inches. A closed outline whose fill
            ' value is not NoneColor goes to PolygonShapeMGGroup instead.
            Dim lineShape As LineShape = New LineShape(shape, geometryNumber)
            Dim parentShape As Visio.Shape
            Dim paths As ArrayList

            'Line[139] Table
            'Trans=100 and pattern = 0           -> Excel No Display
            'Trans!=100 and pattern != 0         -> Excel Line
            If ((lineShape.LineTransparent = 100) Or (lineShape.LinePattern = 0)) And _
                lineShape.FillColor = Constants.NoneColor Then
                ' A line that is fully transparent, or that has pattern 0, still continues when
                ' its fill value is not NoneColor, because the closed-path check below can turn it
                ' into a filled polygon.
                LogNone()
                Return False
            End If

            ' An empty Paths collection would make the index reads below fail, so the shape is
            ' logged and skipped instead.
            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If


            parentShape = shape.Parent
            ' paths is a flat list x0, y0, x1, y1, … for path number pathCount, so index 2k is an
            ' x value and 2k+1 is the matching y value.
            paths = ShapeAbstract.ConvertPathsToXYtoPage(parentShape, ShapeAbstract.GetShapePaths(shape, pathCount))

            ' A closed path with a fill value other than NoneColor is drawn as a polygon, and the
            ' line branch is skipped.
            If ShapeAbstract.StartEndPointMatch(shape, geometryNumber) And lineShape.FillColor <> Constants.NoneColor Then
                'Polygon
                Return PolygonShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
            Else
                'Line
                Dim columnTopLeft As Integer = ((CDbl(paths(0)) - x0_inch) * 25.4)
                ' The first two points go into the constructor, so at least four values must be
                ' present.
                Dim rowTopLeft As Integer = ((y0_inch - CDbl(paths(1))) * 25.4)
                Dim columnRightBottom As Integer = ((CDbl(paths(2)) - x0_inch) * 25.4)
                Dim rowRightBottom As Integer = ((y0_inch - CDbl(paths(3))) * 25.4)
                Dim line As ShapeLine = New ShapeLine(columnTopLeft, rowTopLeft, columnRightBottom, rowRightBottom)

                ' The first point is checked here, before the loop below reuses columnTopLeft and
                ' rowTopLeft.
                If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or rowTopLeft < 0 Or dpiHeight < rowTopLeft Then outOfFrame = True
                ' Example: with 8 values, the constructor takes points (0,1) and (2,3). The loop
                ' then runs m = 4 and m = 6, adding (4,5) and (6,7). When it ends, columnTopLeft
                ' and rowTopLeft hold the last point, and the final frame check tests that point
                ' together with the second one.
                If paths.Count > 4 Then
                    Dim m As Integer
                    For m = 4 To paths.Count - 1 Step 2
                        columnTopLeft = ((CDbl(paths(m)) - x0_inch) * 25.4)
                        rowTopLeft = ((y0_inch - CDbl(paths(m + 1))) * 25.4)
                        'Add point
                        line.AddPosition(columnTopLeft, rowTopLeft)
                    Next
                End If

                line.SetFgColor(lineShape.LineColor)
                line.SetLinePattern(lineShape.LinePatternProEX, lineShape.LineWeightProEX)
                ' Arrowheads are applied only by the line converters; the polygon, circle and
                ' rectangle objects never receive them.
                line.SetArrowType(lineShape.LineBeginEndArrowProEX, lineShape.LineArrowTypeProEX)

                obj.AddObject(line)
                log.logging("Line")
                log.loggingEnd()

                ' columnTopLeft and rowTopLeft now hold the last point added, or the first point
                ' when there were only four values.
                If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or _
                    rowTopLeft < 0 Or dpiHeight < rowTopLeft Or _
                    columnRightBottom < 0 Or dpiWidth < columnRightBottom Or _
                    rowRightBottom < 0 Or dpiHeight < rowRightBottom Then
                    outOfFrame = True
                End If
                Return True
            End If
        End Function
        ''' --------------------------------------------------------------------
        ''' <summary>
        '''     DivideLine描画処理(Group):Line[139]
        ''' </summary>
        ''' <param name="obj">ShapeGroupオブジェクト</param>
        ''' <param name="shape">Line図形を示すVisioオブジェクト</param>
        ''' <returns>True:Eexcel Line描画成功 False:Eexcel Line描画出来ない</returns>
        '''--------------------------------------------------------------------
        Public Function DivideLineShapeMGGroup(ByVal obj As ShapeGroup, _
                                                ByVal shape As Visio.Shape, _
                                                ByVal angle As Double, _
                                                ByVal geometryNumber As Integer, _
                                                ByVal pathCount As Integer) As Boolean

            Dim paths As ArrayList
            Dim geomeTypes As ArrayList
            Dim lineShape As LineShape
            Dim parentShape As Visio.Shape
            Dim divPaths As ArrayList
            ' Every segment, whether drawn as a line or as a polygon, goes into this nested group,
            ' and the group is added to obj as a single object.
            Dim groupDivLine As ShapeGroup = New ShapeGroup()
            Dim columnTopLeft As Integer
            Dim rowTopLeft As Integer
            Dim columnRightBottom As Integer
            Dim rowRightBottom As Integer

            lineShape = New LineShape(shape, geometryNumber)
            ' The geometry row types are read before the visibility check because
            ' GetGeometryDivTypeList needs them to find the segment boundaries.
            geomeTypes = ShapeAbstract.GetGeometryTypeList(shape, geometryNumber)

            'Line[139] Table
            'Trans=100 and pattern = 0           -> Excel No Display
            'Trans!=100 and pattern != 0         -> Excel Line (Remove DivideLineProEX)
            If ((lineShape.LineTransparent = 100) Or (lineShape.LinePattern = 0)) And _
                lineShape.FillColor = Constants.NoneColor Then
                LogNone()
                Return False
            End If

            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If


            parentShape = shape.Parent
            ' Every segment indexes into this one flat page-inch list, so the indices read from
            ' divPaths are absolute positions in it.
            paths = ShapeAbstract.ConvertPathsToXYtoPage(parentShape, ShapeAbstract.GetShapePaths(shape, pathCount))
            ' Each divPaths entry describes one segment of the geometry, and the loop handles them
            ' independently and in order.
            divPaths = ShapeAbstract.GetGeometryDivTypeList(geomeTypes)

            For i As Integer = 0 To divPaths.Count - 1

                ' The text after "=" is split at ","; the first number is the x index of the
                ' segment's first point in paths, and the second is the x index of its last point.
                Dim mmPosition() As String = Split(CStr(divPaths(i)), "=", -1)
                Dim pathPosition() As String = Split(mmPosition(1), ",", -1)

                ' A segment is sent to the polygon converter only when its own endpoints meet and
                ' the fill value is not NoneColor. Its return value is not checked.
                If ShapeAbstract.DivideStartEndPointMatch(pathPosition, paths) And lineShape.FillColor <> Constants.NoneColor Then
                    ' The polygon goes into groupDivLine, not obj, so it stays inside the nested
                    ' group along with the segment's lines.
                    DividePolygonShapeMGGroup(groupDivLine, shape, angle, geometryNumber, pathCount, pathPosition, paths)
                Else
                    ' Each index must be even to land on an x value. The first two points of the
                    ' segment come from the four values starting at pathPosition(0).
                    columnTopLeft = ((CDbl(paths(CInt(pathPosition(0)))) - x0_inch) * 25.4)
                    rowTopLeft = ((y0_inch - CDbl(paths(CInt(pathPosition(0)) + 1))) * 25.4)
                    columnRightBottom = ((CDbl(paths(CInt(pathPosition(0)) + 2)) - x0_inch) * 25.4)
                    rowRightBottom = ((y0_inch - CDbl(paths(CInt(pathPosition(0)) + 3))) * 25.4)

                    Dim divideLine As ShapeLine = New ShapeLine(columnTopLeft, rowTopLeft, columnRightBottom, rowRightBottom)

                    ' The first point is checked here, before the loop below reuses columnTopLeft and
                    ' rowTopLeft.
                    If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or rowTopLeft < 0 Or dpiHeight < rowTopLeft Then outOfFrame = True
                    ' Example: for "0,6", 0 + 4 < 6, so the loop runs m = 4 and m = 6 and adds
                    ' points (4,5) and (6,7), giving four points. The last point read is at
                    ' pathPosition(1) and pathPosition(1) + 1.
                    If CInt(pathPosition(0)) + 4 < CInt(pathPosition(1)) Then
                        For m As Integer = CInt(pathPosition(0)) + 4 To CInt(pathPosition(1)) Step 2
                            columnTopLeft = ((CDbl(paths(m)) - x0_inch) * 25.4)
                            rowTopLeft = ((y0_inch - CDbl(paths(m + 1))) * 25.4)
                            divideLine.AddPosition(columnTopLeft, rowTopLeft)
                        Next
                    End If
                    ' Then its second point and its last point, so that every segment is checked.
                    If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or _
                        rowTopLeft < 0 Or dpiHeight < rowTopLeft Or _
                        columnRightBottom < 0 Or dpiWidth < columnRightBottom Or _
                        rowRightBottom < 0 Or dpiHeight < rowRightBottom Then outOfFrame = True

                    ' Every segment takes its colour, pattern, weight and arrows from the same
                    ' lineShape, so all segments of one shape look alike.
                    divideLine.SetFgColor(lineShape.LineColor)
                    divideLine.SetLinePattern(lineShape.LinePatternProEX, lineShape.LineWeightProEX)
                    divideLine.SetArrowType(lineShape.LineBeginEndArrowProEX, lineShape.LineArrowTypeProEX)

                    groupDivLine.AddObject(divideLine)
                End If
            Next
            ' The nested group is added even if the loop produced no objects, and True is returned
            ' in that case as well.
            obj.AddObject(groupDivLine)
            ' The whole split shape is logged once as "Line", however many segments or polygons it
            ' contains.
            log.logging("Line")
            log.loggingEnd()
            Return True

        End Function
        ''' --------------------------------------------------------------------
        ''' <summary>
        '''     Divide Polygon描画処理(Group):Line[139]
        ''' </summary>
        ''' <param name="obj">ShapeGroupオブジェクト</param>
        ''' <param name="shape">Line図形を示すVisioオブジェクト</param>
        ''' <returns>True:Eexcel Line描画成功 False:Eexcel Line描画出来ない</returns>
        '''--------------------------------------------------------------------
        Public Function DividePolygonShapeMGGroup(ByVal obj As ShapeGroup, _
                                          ByVal shape As Visio.Shape, _
                                          ByVal angle As Double, _
                                          ByVal geometryNumber As Integer, _
                                          ByVal pathCount As Integer, _
                                             ByVal pathNum() As String, _
                                             ByVal linepaths As ArrayList) As Boolean

            ' The points come from linepaths, which the caller has already converted to page
            ' inches, starting at the x index pathNum(0). The first three points go into the
            ' constructor, so the segment must hold at least six values from that index.
            Dim polygonShape As PolygonShape = New PolygonShape(shape, geometryNumber)
            Dim columnTopLeft As Integer = ((CDbl(linepaths(CInt(pathNum(0)))) - x0_inch) * 25.4)
            Dim rowTopLeft As Integer = ((y0_inch - CDbl(linepaths(CInt(pathNum(0)) + 1))) * 25.4)
            Dim columnRightBottom As Integer = ((CDbl(linepaths(CInt(pathNum(0)) + 2)) - x0_inch) * 25.4)
            Dim rowRightBottom As Integer = ((y0_inch - CDbl(linepaths(CInt(pathNum(0)) + 3))) * 25.4)

            ' The third point is held separately because the loop below overwrites columnTopLeft
            ' and rowTopLeft, and the final check needs all three opening points.
            Dim columnLeftTop2 As Integer = ((CDbl(linepaths(CInt(pathNum(0)) + 4)) - x0_inch) * 25.4)
            Dim rowLeftTop2 As Integer = ((y0_inch - CDbl(linepaths(CInt(pathNum(0)) + 5))) * 25.4)
            Dim polygon As ShapePolygon = New ShapePolygon(columnTopLeft, rowTopLeft, _
                                                           columnRightBottom, rowRightBottom, _
                                                           columnLeftTop2, rowLeftTop2)

            ' The first point is checked here, before the loop below reuses columnTopLeft and
            ' rowTopLeft.
            If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or rowTopLeft < 0 Or dpiHeight < rowTopLeft Then outOfFrame = True
            ' Example: for "0,10", 0 + 6 < 10, so m = 6, 8 and 10 add three more points, six in
            ' all. The last point is at indices 10 and 11.
            If CInt(pathNum(0)) + 6 < CInt(pathNum(1)) Then
                For m As Integer = CInt(pathNum(0)) + 6 To CInt(pathNum(1)) Step 2
                    columnTopLeft = ((CDbl(linepaths(m)) - x0_inch) * 25.4)
                    rowTopLeft = ((y0_inch - CDbl(linepaths(m + 1))) * 25.4)
                    'Add point
                    polygon.AddPosition(columnTopLeft, rowTopLeft)
                Next
            End If

            polygon.SetFgColor(polygonShape.LineColor)
            polygon.SetLinePattern(polygonShape.LinePatternProEX, polygonShape.LineWeightProEX)
            polygon.SetFillFgColor(polygonShape.FillColor)
            polygon.SetFillBgColor(polygonShape.FillPatternColor)

            ' As with the other filled shapes, a fill pattern is set only when FillPatternProEX is
            ' positive; the two fill colours are set regardless.
            If polygonShape.FillPatternProEX > 0 Then
                polygon.SetFillPattern(polygonShape.FillPatternProEX)
            End If

            ' obj here is the nested group passed in by DivideLineShapeMGGroup, not the page-level
            ' group.
            obj.AddObject(polygon)
            log.logging("Polygon")
            log.loggingEnd()

            ' The first point was checked before the loop, so the two checks together cover the
            ' first three points and the last point of the polygon.
            If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or _
                rowTopLeft < 0 Or dpiHeight < rowTopLeft Or _
                columnRightBottom < 0 Or dpiWidth < columnRightBottom Or _
                rowRightBottom < 0 Or dpiHeight < rowRightBottom Or _
                columnLeftTop2 < 0 Or dpiWidth < columnLeftTop2 Or _
                rowLeftTop2 < 0 Or dpiHeight < rowLeftTop2 Then
                outOfFrame = True
            End If

            Return True
        End Function

        ''' --------------------------------------------------------------------
        ''' <summary>
        '''     Circle描画処理(Group):Circle[138]
        ''' </summary>
        ''' <param name="obj">ShapeGroupオブジェクト</param>
        ''' <param name="shape">Circle図形を示すVisioオブジェクト</param>
        ''' <returns>True:Eexcel Circle描画成功 False:Eexcel Circle描画出来ない</returns>
        '''--------------------------------------------------------------------
        Public Function CircleShapeMGGroup(ByVal obj As ShapeGroup, _
                                           ByVal shape As Visio.Shape, _
                                           ByVal angle As Double, _
                                           ByVal geometryNumber As Integer, _
                                           ByVal pathCount As Integer) As Boolean

            ' Unlike the ellipse converter, no rotation check is made, and the path read is
            ' pathCount rather than 1.
            Dim circleShape As CircleShape = New CircleShape(shape, geometryNumber)
            Dim parentShape As Visio.Shape
            Dim ellipseCirle As ShapeCircle

            If circleShape.IsAllTransparent() Then
                LogNone()
                Return False
            End If

            'GroupShape内の CircleShape図形の内部geometry値が  "0,0,  0,0,  0,0"の場合
            If circleShape.invalidGeometry() Then
                ' Degenerate geometry is routed the same way as for the ellipse: an unfilled shape
                ' goes to the line converter and a filled one to the polygon converter.
                If circleShape.FillColor = Constants.NoneColor Then
                    Return LineShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
                Else
                    Return PolygonShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
                End If
            End If

            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            parentShape = shape.Parent

            ' GetSquarePath reduces the converted points so that the first four values give
            ' opposite corners, as in the ellipse converter.
            Dim paths As ArrayList = circleShape.GetSquarePath(ShapeAbstract.ConvertPathsToXYtoPage(parentShape, ShapeAbstract.GetShapePaths(shape, pathCount)))

            ' For Excel, Get Left, Top at 1 path point and Get Width, Height 2nd path point.
            Dim columnTopLeft As Integer = ((CDbl(paths(0)) - x0_inch) * 25.4)
            Dim rowTopLeft As Integer = ((y0_inch - CDbl(paths(1))) * 25.4)
            Dim columnRightBottom As Integer = ((CDbl(paths(2)) - x0_inch) * 25.4)
            Dim rowRightBottom As Integer = ((y0_inch - CDbl(paths(3))) * 25.4)

            ellipseCirle = New ShapeCircle(columnTopLeft, rowTopLeft, _
                                           columnRightBottom, rowRightBottom)

            ' The circle takes the same line and fill settings as the ellipse, so both produce
            ' identically styled ShapeCircle objects.
            ellipseCirle.SetFgColor(circleShape.LineColor)
            ellipseCirle.SetLinePattern(circleShape.LinePatternProEX, circleShape.LineWeightProEX)
            ellipseCirle.SetFillFgColor(circleShape.FillColor)
            ellipseCirle.SetFillBgColor(circleShape.FillPatternColor)

            If circleShape.FillPatternProEX > 0 Then
                ellipseCirle.SetFillPattern(circleShape.FillPatternProEX)
            End If

            obj.AddObject(ellipseCirle)
            log.logging("Circle")
            log.loggingEnd()

            ' As elsewhere, the object is already in obj when outOfFrame is set.
            If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or _
                rowTopLeft < 0 Or dpiHeight < rowTopLeft Or _
                columnRightBottom < 0 Or dpiWidth < columnRightBottom Or _
                rowRightBottom < 0 Or dpiHeight < rowRightBottom Then
                outOfFrame = True
            End If

            Return True
        End Function


        ''' --------------------------------------------------------------------
        ''' <summary>
        '''     Polygon描画処理(Group):Circle[138]
        ''' </summary>
        ''' <param name="obj">ShapeGroupオブジェクト</param>
        ''' <param name="shape">Polygon図形を示すVisioオブジェクト</param>
        ''' <returns>True:Eexcel Polygon描画成功 False:Eexcel Polygon描画出来ない</returns>
        '''--------------------------------------------------------------------
        Public Function PolygonShapeMGGroup(ByVal obj As ShapeGroup, _
                                            ByVal shape As Visio.Shape, _
                                            ByVal angle As Double, _
                                            ByVal geometryNumber As Integer, _
                                            ByVal pathCount As Integer) As Boolean


            ' inv and geomeTypes are filled once and reused in the point loop below, which must
            ' convert each point the same way paths was filled.
            Dim polygonShape As PolygonShape = New PolygonShape(shape, geometryNumber)
            Dim columnTopLeft As Integer
            Dim rowTopLeft As Integer
            Dim columnRightBottom As Integer
            Dim rowRightBottom As Integer
            Dim columnLeftTop2 As Integer
            Dim rowLeftTop2 As Integer
            Dim parentShape As Visio.Shape
            Dim inv(1) As Double
            Dim paths As ArrayList


            If polygonShape.IsAllTransparent() Then
                LogNone()
                Return False
            End If

            parentShape = shape.Parent
            Dim geomeTypes As ArrayList = ShapeAbstract.GetGeometryTypeList(shape, geometryNumber)

            ' A rounded, unrotated geometry that starts with a MoveTo row is read straight from
            ' its geometry cells in local inches instead of through the shape's path points. Any
            ' other case uses the path points in page inches.
            If (polygonShape.LineRounding > 0) And angle + polygonShape.Angle = 0 And CInt(geomeTypes(0)) = Visio.VisRowTags.visTagMoveTo Then

                paths = New ArrayList()

                ' XYToPage on the parent converts the pin from parent coordinates to page inches.
                ' Subtracting LocPinX and x0_inch gives the shape's left edge. inv(1) is the
                ' distance from y0_inch down to the shape's top edge, since the pin minus LocPinY
                ' plus Height is the top in page y.
                parentShape.XYToPage(polygonShape.PinX, polygonShape.PinY, inv(0), inv(1))
                inv(0) = inv(0) - polygonShape.LocPinX - x0_inch
                inv(1) = y0_inch - (inv(1) - polygonShape.LocPinY + polygonShape.Height)

                ' Geometry sections follow visSectionFirstComponent in order, so adding
                ' geometryNumber selects this shape's geometry section.
                Dim section As Short = Visio.VisSectionIndices.visSectionFirstComponent + geometryNumber
                Dim countPaths As Integer = shape.RowCount(section)

                ' Row 0 of a geometry section is the component row, so the loop reads rows 1
                ' through countPaths − 1, one x and one y per vertex, in internal inches. For
                ' example, RowCount 6 gives j = 0..4 and 10 values.
                For j As Integer = 0 To countPaths - 2
                    paths.Add(shape.CellsSRC(section, j + 1, Visio.VisCellIndices.visX).ResultIU)
                    paths.Add(shape.CellsSRC(section, j + 1, Visio.VisCellIndices.visY).ResultIU)
                Next

                ' Local y is measured from the shape's bottom, so Height − y + inv(1) is the
                ' distance below y0_inch. Example: pin page (3, 4), LocPin (1, 0.5), Height 1, x0
                ' = 0, y0 = 10 give inv = (2, 5.5). Local point (1, 1) then maps to 76.2 → 76 and
                ' 139.7 → 140.
                columnTopLeft = (CDbl(paths(0)) + inv(0)) * 25.4
                rowTopLeft = (polygonShape.Height - (CDbl(paths(1)) - inv(1))) * 25.4
                columnRightBottom = (CDbl(paths(2)) + inv(0)) * 25.4
                rowRightBottom = (polygonShape.Height - (CDbl(paths(3)) - inv(1))) * 25.4
                columnLeftTop2 = (CDbl(paths(4)) + inv(0)) * 25.4
                rowLeftTop2 = (polygonShape.Height - (CDbl(paths(5)) - inv(1))) * 25.4

            Else
                ' The empty-paths check guards only this branch; the rounded branch reads cells
                ' and does not use shape.Paths.
                If shape.Paths.Count < 1 Then
                    LogNoneInvalidPath()
                    Return False
                End If

                ' Three points are read unconditionally below, so this path must hold at least six
                ' values.
                paths = ShapeAbstract.ConvertPathsToXYtoPage(parentShape, ShapeAbstract.GetShapePaths(shape, pathCount))
                columnTopLeft = ((CDbl(paths(0))) - x0_inch) * 25.4
                rowTopLeft = ((y0_inch - CDbl(paths(1))) * 25.4)
                columnRightBottom = ((CDbl(paths(2))) - x0_inch) * 25.4
                rowRightBottom = ((y0_inch - CDbl(paths(3))) * 25.4)
                columnLeftTop2 = ((CDbl(paths(4))) - x0_inch) * 25.4
                rowLeftTop2 = ((y0_inch - CDbl(paths(5))) * 25.4)
            End If

            Dim polygon As ShapePolygon = New ShapePolygon(columnTopLeft, rowTopLeft, _
                                                           columnRightBottom, rowRightBottom, _
                                                           columnLeftTop2, rowLeftTop2)

            ' The first point is checked here, before the loop below reuses columnTopLeft and
            ' rowTopLeft.
            If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or rowTopLeft < 0 Or dpiHeight < rowTopLeft Then outOfFrame = True
            ' The loop repeats the branch condition so that each extra point is converted in the
            ' same space, local or page, that paths was filled in. If one of the two places
            ' changes without the other, local and page inches get mixed. The bound paths.Count −
            ' 2 keeps j + 1 inside the list.
            If paths.Count > 6 Then
                Dim j As Integer
                For j = 6 To paths.Count - 2 Step 2
                    If (polygonShape.LineRounding > 0) And angle + polygonShape.Angle = 0 And CInt(geomeTypes(0)) = Visio.VisRowTags.visTagMoveTo Then
                        columnTopLeft = (CDbl(paths(j)) + inv(0)) * 25.4
                        rowTopLeft = (polygonShape.Height - (CDbl(paths(j + 1)) - inv(1))) * 25.4
                    Else
                        columnTopLeft = ((CDbl(paths(j)) - x0_inch) * 25.4)
                        rowTopLeft = ((y0_inch - CDbl(paths(j + 1))) * 25.4)
                    End If

                    'Add point
                    polygon.AddPosition(columnTopLeft, rowTopLeft)
                Next
            End If

            ' The line and fill settings are taken from polygonShape the same way for both
            ' branches, so only the point conversion differs between them.
            polygon.SetFgColor(polygonShape.LineColor)
            polygon.SetLinePattern(polygonShape.LinePatternProEX, polygonShape.LineWeightProEX)
            polygon.SetFillFgColor(polygonShape.FillColor)
            polygon.SetFillBgColor(polygonShape.FillPatternColor)

            If polygonShape.FillPatternProEX > 0 Then
                polygon.SetFillPattern(polygonShape.FillPatternProEX)
            End If

            obj.AddObject(polygon)
            log.logging("Polygon")
            log.loggingEnd()

            ' columnTopLeft and rowTopLeft hold the last point here, so the final check covers the
            ' second, third and last points.
            If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or _
                rowTopLeft < 0 Or dpiHeight < rowTopLeft Or _
                columnRightBottom < 0 Or dpiWidth < columnRightBottom Or _
                rowRightBottom < 0 Or dpiHeight < rowRightBottom Or _
                columnLeftTop2 < 0 Or dpiWidth < columnLeftTop2 Or _
                rowLeftTop2 < 0 Or dpiHeight < rowLeftTop2 Then
                outOfFrame = True
            End If

            Return True
        End Function

        ''' --------------------------------------------------------------------
        ''' <summary>
        '''     Rect描画処理(Group)
        ''' </summary>
        ''' <param name="obj">ShapeGroupオブジェクト</param>
        ''' <param name="shape">Line図形を示すVisioオブジェクト</param>
        ''' <returns>True:Eexcel Line描画成功 False:Eexcel Line描画出来ない</returns>
        '''--------------------------------------------------------------------
        Public Function RectShapeMGGroup(ByVal obj As ShapeGroup, _
                                         ByVal shape As Visio.Shape, _
                                         ByVal angle As Double, _
                                         ByVal geometryNumber As Integer, _
                                         ByVal pathCount As Integer) As Boolean

            Dim rectShape As RectShape = New RectShape(shape, geometryNumber)
            Dim parentShape As Visio.Shape

            ' Only the total rotation matters. For example, 0 + 45 sends the rectangle to the line
            ' converter whatever its fill, and that converter may in turn pass a closed, filled
            ' outline to the polygon converter. A total of 0 or 90 stays here.
            If rectShape.IsAllTransparent() Then
                LogNone()
                Return False
            Else
                If angle + rectShape.Angle <> 0 Then
                    If (angle + rectShape.Angle) Mod 90 <> 0 Then
                        Return LineShapeMGGroup(obj, shape, angle, geometryNumber, pathCount)
                    End If
                End If
            End If

            ' Unlike the ellipse converter, this check runs only for rectangles that were not
            ' delegated.
            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            parentShape = shape.Parent

            ' pathCount selects the path, and GetSquarePath reduces it to two opposite corners, so
            ' a rectangle at 90 degrees is still drawn axis-aligned.
            Dim paths As ArrayList = rectShape.GetSquarePath(ShapeAbstract.ConvertPathsToXYtoPage(parentShape, ShapeAbstract.GetShapePaths(shape, pathCount)))

            ' For Excel, Get Left, Top at 1 path point and Get Width, Height 2nd path point.
            Dim columnTopLeft As Integer = ((CDbl(paths(0)) - x0_inch) * 25.4)
            Dim rowTopLeft As Integer = ((y0_inch - CDbl(paths(1))) * 25.4)
            Dim columnRightBottom As Integer = ((CDbl(paths(2)) - x0_inch) * 25.4)
            Dim rowRightBottom As Integer = ((y0_inch - CDbl(paths(3))) * 25.4)

            Dim rect As ShapeRect = New ShapeRect(columnTopLeft, rowTopLeft, _
                                                  columnRightBottom, rowRightBottom)

            rect.SetFgColor(rectShape.LineColor)
            rect.SetLinePattern(rectShape.LinePatternProEX, rectShape.LineWeightProEX)
            rect.SetFillFgColor(rectShape.FillColor)
            rect.SetFillBgColor(rectShape.FillPatternColor)

            If rectShape.FillPatternProEX > 0 Then
                rect.SetFillPattern(rectShape.FillPatternProEX)
            End If

            ' Every rectangle gets round type 1, and its corner size comes from LineRoundingProEX,
            ' so even an unrounded rectangle receives both settings.
            rect.SetRoundType(1)
            rect.SetRoundSize(rectShape.LineRoundingProEX)

            obj.AddObject(rect)
            log.logging("Rect")
            log.loggingEnd()

            ' Both corners are checked after the rectangle has been added, so a rectangle that
            ' lies partly off the frame is still drawn and only flagged.
            If columnTopLeft < 0 Or dpiWidth < columnTopLeft Or _
                rowTopLeft < 0 Or dpiHeight < rowTopLeft Or _
                columnRightBottom < 0 Or dpiWidth < columnRightBottom Or _
                rowRightBottom < 0 Or dpiHeight < rowRightBottom Then
                outOfFrame = True
            End If

            Return True
        End Function
    End Class

End Namespace
