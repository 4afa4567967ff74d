' Converts the members of a Visio group into drawing parts of EXCreatePackage. Each public
' function takes one Visio shape and reads its style through a Digital.NorbeLio.ShapeWrapper
' object. It turns the shape's points into integer positions and adds a line, polygon, circle,
' rectangle, text or image part to the ShapeGroup it is given. A function returns True when it
' added something and False when it skipped the shape. Positions are page inches offset by x0_inch
' and y0_inch, with Y flipped, times 25.4. A point outside 0..dpiWidth or 0..dpiHeight sets
' outOfFrame, which this class only ever sets to True.
Imports Microsoft.Office.Interop.Visio
Imports System.Math
Namespace PageWrapper
    ''' <summary>
    ''' The origin, frame size, outOfFrame flag, log and LogNone helpers used by every function are
    ''' not declared in this class; they are reached through NormalShapeMG.
    ''' </summary>
    Class GroupShape
        Inherits NormalShapeMG
        Public Sub New( _
        ByVal page As Microsoft.Office.Interop.Visio.Page, _
        ByVal resource As Digital.NorbeLio.GlobalizationWrapper.LoadXML _
        )

            ' The page and resource go straight to NormalShapeMG; this class declares no fields of
            ' its own, so all per-page values live in the base.
            MyBase.New(page, resource)
        End Sub


        '-------------------------
        Public Function LineShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Builds one ShapeLine from the shape's first path. The first two points form the line
            ' and each further point is appended with AddPosition, so a multi-segment path stays
            ' one polyline. The angle argument is only forwarded to PolygonShapeGroup; the line's
            ' own points come from the path.
            Dim lineShapeTmp As New Digital.NorbeLio.ShapeWrapper.LineShape(shape, 0)

            '線色なし
            If (lineShapeTmp.LineTransparent = 100 Or lineShapeTmp.LinePattern = 0) _
                    And lineShapeTmp.FillColor = Constants.NoneColor Then
                ' This is reached when the line is hidden (transparency 100 or pattern 0) and the
                ' fill equals NoneColor. No object is added and the caller receives False.
                LogNone()

                Return False

            End If

            ' The path check follows the visibility test, so an invisible shape is reported
            ' through LogNone rather than LogNoneInvalidPath.
            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            ' ConvertPathsToXYtoPage maps the path points through the parent. The result is a flat
            ' list x0, y0, x1, y1, …, so even indices are X and odd indices are Y throughout this
            ' class.
            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape = shape.Parent()

            Dim posPoint As ArrayList = Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1))

            '直線カウントと。始終点一致が一致した場合、ポリゴンとする
            Dim matchF As Boolean
            ' Not binds looser than =, so this reads "fill is not NoneColor". A closed path with
            ' such a fill goes to PolygonShapeGroup instead of becoming a line.
            If Digital.NorbeLio.ShapeWrapper.ShapeAbstract.StartEndPointMatch(shape, 0) And Not lineShapeTmp.FillColor = Constants.NoneColor Then
                matchF = True
            End If

            If matchF = True Then
                ' This branch returns the polygon's result.
                Return PolygonShapeGroup(obj, shape, angle)
            Else
                Dim posMoveX As Integer
                Dim posMoveY As Integer
                Dim posOutX As Integer
                Dim posOutY As Integer
                Dim lineObj As EXCreatePackage.Parts.ShapeLine
                ' X is offset by x0_inch and Y is measured down from y0_inch, then both are scaled
                ' by 25.4 and rounded on assignment to Integer, to the even value on a tie. With
                ' x0_inch = 1, y0_inch = 10 and a point (2, 7.5): X = 1 × 25.4 = 25.4 → 25, Y =
                ' 2.5 × 25.4 = 63.5 → 64.
                posMoveX = (CType(posPoint(0), Double) - x0_inch) * 25.4
                posMoveY = (y0_inch - CType(posPoint(1), Double)) * 25.4
                posOutX = (CType(posPoint(2), Double) - x0_inch) * 25.4
                posOutY = (y0_inch - CType(posPoint(3), Double)) * 25.4

                ' The constructor takes the first two points; a two-point path adds nothing more.
                lineObj = New EXCreatePackage.Parts.ShapeLine(posMoveX, posMoveY, posOutX, posOutY)

                ' The first point is checked here, before the loop below reuses posMoveX and posMoveY.
                If posMoveX < 0 Or dpiWidth < posMoveX Or posMoveY < 0 Or dpiHeight < posMoveY Then outOfFrame = True
                ' Values from index 4 onward are the third and later vertices. The loop steps by 2
                ' and reads loopCnt and loopCnt + 1 as one X/Y pair; for six values (three points)
                ' it runs once, at index 4.
                If posPoint.Count > 4 Then
                    For loopCnt As Integer = 4 To posPoint.Count - 1 Step 2
                        posMoveX = (CType(posPoint(loopCnt), Double) - x0_inch) * 25.4
                        posMoveY = (y0_inch - CType(posPoint(loopCnt + 1), Double)) * 25.4

                        '移動量
                        lineObj.AddPosition(posMoveX, posMoveY)
                    Next
                End If


                '色
                lineObj.SetFgColor(lineShapeTmp.LineColor)

                '線種
                lineObj.SetLinePattern( _
                CType(lineShapeTmp.LinePatternProEX, Byte), _
                CType(lineShapeTmp.LineWeightProEX, Byte) _
                )

                '矢印
                lineObj.SetArrowType(lineShapeTmp.LineBeginEndArrowProEX, lineShapeTmp.LineArrowTypeProEX)

                ' The part is added before the frame check, so a line outside the frame is still
                ' emitted and only outOfFrame records it; the other functions follow the same
                ' order.
                obj.AddObject(lineObj)

                'postionCheck
                log.logging("Line")
                ' Each successful conversion ends by logging the part kind and calling loggingEnd;
                ' skipped shapes go through LogNone or LogNoneInvalidPath instead.
                log.loggingEnd()
                ' posMoveX and posMoveY were overwritten by the loop, so this checks the second
                ' point and the last point; the first was checked before the loop. The check is
                ' inclusive, so a value equal to dpiWidth or dpiHeight still counts as inside.
                If posMoveX < 0 Or dpiWidth < posMoveX Or _
                   posMoveY < 0 Or dpiHeight < posMoveY Or _
                   posOutX < 0 Or dpiWidth < posOutX Or _
                   posOutY < 0 Or dpiHeight < posOutY Then
                    outOfFrame = True
                End If

                Return True
            End If

        End Function
        '-------------------------
        Public Function DivideLineShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Handles a shape whose geometry is split into sections. Each section becomes its own
            ' line or polygon inside a new nested ShapeGroup, and that group is added to obj as
            ' one object. All sections share one point list, the shape's first path, and select
            ' their points through a start and end index.
            Dim geotypes As ArrayList
            Dim lineGroupObj As EXCreatePackage.Parts.ShapeGroup
            Dim lineShapeTmp As Digital.NorbeLio.ShapeWrapper.LineShape
            Dim linetypes As ArrayList
            Dim posPoint As ArrayList

            ' The nested group exists from the start and is added to obj even if no section yields
            ' a part, so an empty linetypes list still gives an empty group and True.
            lineGroupObj = New EXCreatePackage.Parts.ShapeGroup

            lineShapeTmp = New Digital.NorbeLio.ShapeWrapper.LineShape(shape, 0)

            geotypes = Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetGeometryTypeList(shape, 0)

            '線色なし
            If (lineShapeTmp.LineTransparent = 100 Or lineShapeTmp.LinePattern = 0) _
                    And lineShapeTmp.FillColor = Constants.NoneColor Then
                LogNone()

                Return False

            End If

            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If


            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape = shape.Parent()

            posPoint = Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1))

            ' Each linetypes entry is read as text. Its second =-separated field is split on
            ' commas, and the first two values are used as indices into posPoint.
            linetypes = Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetGeometryDivTypeList(geotypes)

            Dim strTmp() As String
            Dim strPathTmp() As String
            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim posOutX As Integer
            Dim posOutY As Integer
            Dim lineObj As EXCreatePackage.Parts.ShapeLine
            For loopCnt As Integer = 0 To linetypes.Count - 1
                strTmp = Split(CStr(linetypes(loopCnt)), "=")
                ' strPathTmp(0) is the index of the section's first X. strPathTmp(1) is the index
                ' of its last X, because the loop below includes it and reads the Y after it. For
                ' a field "0,8" the line runs from the points at 0 and 2, and the points at 4, 6
                ' and 8 are added.
                strPathTmp = Split(strTmp(1), ",")
                '直線カウントと。始終点一致が一致した場合、ポリゴンとする

                If Digital.NorbeLio.ShapeWrapper.ShapeAbstract.DivideStartEndPointMatch(strPathTmp, posPoint) _
                  And Not lineShapeTmp.FillColor = Constants.NoneColor Then
                    ' Closed sections with a fill other than NoneColor go into the same nested
                    ' group as the lines.
                    DividePolygonShapeGroup(lineGroupObj, shape, angle, strPathTmp, posPoint)
                Else

                    ' Same inch-to-integer conversion as LineShapeGroup, shifted by the section's
                    ' start index.
                    posMoveX = (CType(posPoint(CInt(strPathTmp(0))), Double) - x0_inch) * 25.4
                    posMoveY = (y0_inch - CType(posPoint(CInt(strPathTmp(0)) + 1), Double)) * 25.4
                    posOutX = (CType(posPoint(CInt(strPathTmp(0)) + 2), Double) - x0_inch) * 25.4
                    posOutY = (y0_inch - CType(posPoint(CInt(strPathTmp(0)) + 3), Double)) * 25.4

                    lineObj = New EXCreatePackage.Parts.ShapeLine(posMoveX, posMoveY, posOutX, posOutY)

                    ' Each section's first point is checked before the loop below reuses posMoveX and
                    ' posMoveY.
                    If posMoveX < 0 Or dpiWidth < posMoveX Or posMoveY < 0 Or dpiHeight < posMoveY Then outOfFrame = True
                    ' The loop runs only when the end index is greater than start + 4; otherwise
                    ' the line keeps just its two constructor points.
                    If CInt(strPathTmp(0)) + 4 < CInt(strPathTmp(1)) Then
                        For loopCnt2 As Integer = CInt(strPathTmp(0)) + 4 To CInt(strPathTmp(1)) Step 2
                            posMoveX = (CType(posPoint(loopCnt2), Double) - x0_inch) * 25.4
                            posMoveY = (y0_inch - CType(posPoint(loopCnt2 + 1), Double)) * 25.4

                            '移動量
                            lineObj.AddPosition(posMoveX, posMoveY)
                        Next
                    End If
                    ' Then its second point and its last point, so that every section is checked.
                    If posMoveX < 0 Or dpiWidth < posMoveX Or _
                       posMoveY < 0 Or dpiHeight < posMoveY Or _
                       posOutX < 0 Or dpiWidth < posOutX Or _
                       posOutY < 0 Or dpiHeight < posOutY Then outOfFrame = True


                    '色
                    lineObj.SetFgColor(lineShapeTmp.LineColor)

                    '線種
                    lineObj.SetLinePattern( _
                    CType(lineShapeTmp.LinePatternProEX, Byte), _
                    CType(lineShapeTmp.LineWeightProEX, Byte) _
                    )

                    '矢印
                    lineObj.SetArrowType(lineShapeTmp.LineBeginEndArrowProEX, lineShapeTmp.LineArrowTypeProEX)

                    ' Lines go into the nested group, not obj, in the order of their sections.
                    lineGroupObj.AddObject(lineObj)

                End If
            Next
            ' The nested group is added once, after every section is processed, so obj receives
            ' the divided shape as a single object.
            obj.AddObject(lineGroupObj)

            'postionCheck
            log.logging("Line")
            log.loggingEnd()

            Return True


        End Function
        '-------------------------
        Public Function DividePolygonShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double, _
            ByVal pathNum As String(), _
            ByVal linepaths As ArrayList _
            ) As Boolean

            ' Builds one ShapePolygon for a single section of a divided shape, reading linepaths
            ' between the two indices in pathNum that DivideLineShapeGroup parsed. It makes no
            ' visibility or path checks of its own and always returns True. Its caller performs
            ' those checks once for the whole shape before calling it.
            Dim polygonShapeTmp As New Digital.NorbeLio.ShapeWrapper.PolygonShape(shape, 0)

            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim posOutX As Integer
            Dim posOutY As Integer
            Dim posStartX As Double
            Dim posStartY As Double
            Dim posEndX As Double
            Dim posEndY As Double
            Dim polygonObj As EXCreatePackage.Parts.ShapePolygon

            ' The first three points from the start index seed the polygon, so a section needs at
            ' least six values from pathNum(0) onward. Offsets are applied in inches here, and the
            ' 25.4 scaling comes after.
            posStartX = CType(linepaths(CInt(pathNum(0))), Double) - x0_inch
            posStartY = y0_inch - CType(linepaths(CInt(pathNum(0)) + 1), Double)

            posEndX = CType(linepaths(CInt(pathNum(0)) + 2), Double) - x0_inch
            posEndY = y0_inch - CType(linepaths(CInt(pathNum(0)) + 3), Double)

            Dim posOut2X As Integer
            Dim posOut2Y As Integer
            Dim posEnd2X As Double
            Dim posEnd2Y As Double
            posEnd2X = CType(linepaths(CInt(pathNum(0)) + 4), Double) - x0_inch
            posEnd2Y = y0_inch - CType(linepaths(CInt(pathNum(0)) + 5), Double)

            posMoveX = posStartX * 25.4
            posMoveY = posStartY * 25.4
            posOutX = posEndX * 25.4
            posOutY = posEndY * 25.4
            posOut2X = posEnd2X * 25.4
            posOut2Y = posEnd2Y * 25.4

            polygonObj = New EXCreatePackage.Parts.ShapePolygon( _
                posMoveX, _
                posMoveY, _
                posOutX, _
                posOutY, _
                posOut2X, _
                posOut2Y _
                )

            ' The first point is checked here, before the loop below reuses posMoveX and posMoveY.
            If posMoveX < 0 Or dpiWidth < posMoveX Or posMoveY < 0 Or dpiHeight < posMoveY Then outOfFrame = True
            ' Vertices from start + 6 through the end index are appended; the end index is
            ' included and the Y after it is read.
            If CInt(pathNum(0)) + 6 < CInt(pathNum(1)) Then
                For loopCnt2 As Integer = CInt(pathNum(0)) + 6 To CInt(pathNum(1)) Step 2
                    posMoveX = (CType(linepaths(loopCnt2), Double) - x0_inch) * 25.4
                    posMoveY = (y0_inch - CType(linepaths(loopCnt2 + 1), Double)) * 25.4

                    '移動量

                    polygonObj.AddPosition(posMoveX, posMoveY)

                Next
            End If

            '色
            polygonObj.SetFgColor(polygonShapeTmp.LineColor)

            '線種
            polygonObj.SetLinePattern( _
            CType(polygonShapeTmp.LinePatternProEX, Byte), _
            CType(polygonShapeTmp.LineWeightProEX, Byte) _
            )

            '塗りつぶし
            polygonObj.SetFillFgColor(polygonShapeTmp.FillColor)
            polygonObj.SetFillBgColor(polygonShapeTmp.FillPatternColor)
            ' A fill pattern is passed only when FillPatternProEX is positive; for zero or less,
            ' no pattern call is made.
            If polygonShapeTmp.FillPatternProEX > 0 Then
                polygonObj.SetFillPattern(CType(polygonShapeTmp.FillPatternProEX, UInt32))
            End If

            ' Here obj is the nested group created by DivideLineShapeGroup, so the polygon sits
            ' beside that section's lines.
            obj.AddObject(polygonObj)

            'postionCheck
            log.logging("Polygon")
            log.loggingEnd()
            ' As in PolygonShapeGroup, posMoveX and posMoveY hold the last added point here; the
            ' first was checked before the loop.
            If posMoveX < 0 Or dpiWidth < posMoveX Or _
               posMoveY < 0 Or dpiHeight < posMoveY Or _
               posOutX < 0 Or dpiWidth < posOutX Or _
               posOutY < 0 Or dpiHeight < posOutY Or _
               posOut2X < 0 Or dpiWidth < posOut2X Or _
               posOut2Y < 0 Or dpiHeight < posOut2Y Then
                outOfFrame = True
            End If

            Return True


        End Function
        '-------------------------
        Public Function CircleShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Emits a ShapeCircle from the first two points of the list GetSquarePath returns. The
            ' checks run in a fixed order: a fully transparent shape is dropped, invalid geometry
            ' falls back to a path-based part, and only then are paths required.
            Dim circleShapeTmp As New Digital.NorbeLio.ShapeWrapper.CircleShape(shape, 0)

            '全色なし
            If circleShapeTmp.IsAllTransparent Then
                LogNone()

                Return False
            End If

            ' When the wrapper reports invalid geometry, the shape is drawn from its path instead.
            ' It becomes a line when the fill equals NoneColor and a polygon otherwise.
            If circleShapeTmp.invalidGeometry Then
                If circleShapeTmp.FillColor = Constants.NoneColor Then
                    Return LineShapeGroup(obj, shape, angle)
                Else
                    Return PolygonShapeGroup(obj, shape, angle)
                End If
            End If

            ' This check comes after the fallbacks, so a shape with invalid geometry and no paths
            ' is reported by LineShapeGroup or PolygonShapeGroup, not here.
            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If


            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape = shape.Parent()

            Dim posPoint As ArrayList
            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim posOutX As Integer
            Dim posOutY As Integer
            Dim circleObj As EXCreatePackage.Parts.ShapeCircle

            ' Only the first four values of the GetSquarePath result are used, as two points; any
            ' further values are ignored here.
            posPoint = circleShapeTmp.GetSquarePath( _
                Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                    parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1)))

            posMoveX = (CType(posPoint(0), Double) - x0_inch) * 25.4
            posMoveY = (y0_inch - CType(posPoint(1), Double)) * 25.4
            posOutX = (CType(posPoint(2), Double) - x0_inch) * 25.4
            posOutY = (y0_inch - CType(posPoint(3), Double)) * 25.4

            circleObj = New EXCreatePackage.Parts.ShapeCircle(posMoveX, posMoveY, posOutX, posOutY)

            '色
            circleObj.SetFgColor(circleShapeTmp.LineColor)

            '線種
            circleObj.SetLinePattern( _
            CType(circleShapeTmp.LinePatternProEX, Byte), _
            CType(circleShapeTmp.LineWeightProEX, Byte) _
            )

            '塗りつぶし
            circleObj.SetFillFgColor(circleShapeTmp.FillColor)
            circleObj.SetFillBgColor(circleShapeTmp.FillPatternColor)
            If circleShapeTmp.FillPatternProEX > 0 Then
                circleObj.SetFillPattern(CType(circleShapeTmp.FillPatternProEX, UInt32))
            End If

            obj.AddObject(circleObj)

            'postionCheck
            log.logging("Circle")
            log.loggingEnd()
            If posMoveX < 0 Or dpiWidth < posMoveX Or _
               posMoveY < 0 Or dpiHeight < posMoveY Or _
               posOutX < 0 Or dpiWidth < posOutX Or _
               posOutY < 0 Or dpiHeight < posOutY Then
                outOfFrame = True
            End If

            Return True
        End Function

        Public Function EllipseShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Ellipses become ShapeCircle parts from the same two-point box as circles. That part
            ' takes no rotation, so the rotation tests below send any other ellipse to a
            ' path-based line or polygon.
            Dim ellipseShapeTmp As New Digital.NorbeLio.ShapeWrapper.EllipseShape(shape, 0)

            '全色なし
            If ellipseShapeTmp.IsAllTransparent Then
                LogNone()

                Return False
            End If

            If ellipseShapeTmp.invalidGeometry Then
                If ellipseShapeTmp.FillColor = Constants.NoneColor Then
                    Return LineShapeGroup(obj, shape, angle)
                Else
                    Return PolygonShapeGroup(obj, shape, angle)
                End If
            End If

            ' The group's angle and the ellipse's own angle are added, and Mod 90 on Doubles keeps
            ' any fractional remainder. 30 + 60 = 90 gives 0 and keeps the ellipse. 30 + 15 = 45
            ' gives 45 and makes it a line when the fill is NoneColor.
            If (angle + ellipseShapeTmp.Angle) Mod 90 <> 0 And ellipseShapeTmp.FillColor = Constants.NoneColor Then
                Return LineShapeGroup(obj, shape, angle)
            End If

            ' Reached only when the fill is not NoneColor, so a rotated filled ellipse becomes a
            ' polygon built from its path.
            If (angle + ellipseShapeTmp.Angle) Mod 90 <> 0 Then
                Return PolygonShapeGroup(obj, shape, angle)
            End If

            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape = shape.Parent()

            Dim posPoint As ArrayList
            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim posOutX As Integer
            Dim posOutY As Integer
            Dim circleObj As EXCreatePackage.Parts.ShapeCircle

            posPoint = ellipseShapeTmp.GetSquarePath( _
                Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                    parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1)))

            posMoveX = (CType(posPoint(0), Double) - x0_inch) * 25.4
            posMoveY = (y0_inch - CType(posPoint(1), Double)) * 25.4
            posOutX = (CType(posPoint(2), Double) - x0_inch) * 25.4
            posOutY = (y0_inch - CType(posPoint(3), Double)) * 25.4

            circleObj = New EXCreatePackage.Parts.ShapeCircle(posMoveX, posMoveY, posOutX, posOutY)

            '色
            circleObj.SetFgColor(ellipseShapeTmp.LineColor)

            '線種
            circleObj.SetLinePattern( _
            CType(ellipseShapeTmp.LinePatternProEX, Byte), _
            CType(ellipseShapeTmp.LineWeightProEX, Byte) _
            )

            '塗りつぶし
            circleObj.SetFillFgColor(ellipseShapeTmp.FillColor)
            circleObj.SetFillBgColor(ellipseShapeTmp.FillPatternColor)
            If ellipseShapeTmp.FillPatternProEX > 0 Then
                circleObj.SetFillPattern(CType(ellipseShapeTmp.FillPatternProEX, UInt32))
            End If


            obj.AddObject(circleObj)

            'postionCheck
            log.logging("Circle")
            log.loggingEnd()
            If posMoveX < 0 Or dpiWidth < posMoveX Or _
               posMoveY < 0 Or dpiHeight < posMoveY Or _
               posOutX < 0 Or dpiWidth < posOutX Or _
               posOutY < 0 Or dpiHeight < posOutY Then
                outOfFrame = True
            End If

            Return True

        End Function
        '-------------------------
        Public Function RectShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Emits a ShapeRect with line, fill and corner settings from two points of the shape's
            ' box, unless the shape is invisible or its combined rotation is off the axes.
            Dim rectShapeTmp As New Digital.NorbeLio.ShapeWrapper.RectShape(shape, 0)

            '全色なし
            If rectShapeTmp.IsAllTransparent Then
                LogNone()

                Return False
            End If

            '斜めの場合、ラインに変換
            If angle + rectShapeTmp.Angle <> 0 AndAlso (angle + rectShapeTmp.Angle) Mod 90 <> 0 Then
                ' A combined rotation that is a nonzero multiple of 90 still produces a rectangle.
                ' Any other rotation goes to LineShapeGroup, which may still turn the shape into a
                ' polygon when the path is closed and the fill is not NoneColor.
                Return LineShapeGroup(obj, shape, angle)
            End If

            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If


            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape = shape.Parent()

            Dim posPoint As ArrayList
            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim posOutX As Integer
            Dim posOutY As Integer

            posPoint = rectShapeTmp.GetSquarePath( _
                Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                    parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1)))

            posMoveX = (CType(posPoint(0), Double) - x0_inch) * 25.4
            posMoveY = (y0_inch - CType(posPoint(1), Double)) * 25.4
            posOutX = (CType(posPoint(2), Double) - x0_inch) * 25.4
            posOutY = (y0_inch - CType(posPoint(3), Double)) * 25.4

            Dim rectObj As EXCreatePackage.Parts.ShapeRect
            rectObj = New EXCreatePackage.Parts.ShapeRect(posMoveX, posMoveY, posOutX, posOutY)

            '色
            rectObj.SetFgColor(rectShapeTmp.LineColor)

            '線種
            rectObj.SetLinePattern( _
            CType(rectShapeTmp.LinePatternProEX, Byte), _
            CType(rectShapeTmp.LineWeightProEX, Byte) _
            )

            '塗りつぶし
            rectObj.SetFillFgColor(rectShapeTmp.FillColor)
            rectObj.SetFillBgColor(rectShapeTmp.FillPatternColor)
            If rectShapeTmp.FillPatternProEX > 0 Then
                rectObj.SetFillPattern(CType(rectShapeTmp.FillPatternProEX, UInt32))
            End If

            rectObj.SetRoundType(1) '0:角丸, 1:面取り
            ' LineRoundingProEX is narrowed to Short; a value outside the Short range makes CType
            ' throw an OverflowException.
            rectObj.SetRoundSize(CType(rectShapeTmp.LineRoundingProEX, Short))

            obj.AddObject(rectObj)

            'postionCheck
            log.logging("Rect")
            log.loggingEnd()
            If posMoveX < 0 Or dpiWidth < posMoveX Or _
               posMoveY < 0 Or dpiHeight < posMoveY Or _
               posOutX < 0 Or dpiWidth < posOutX Or _
               posOutY < 0 Or dpiHeight < posOutY Then
                outOfFrame = True
            End If

            Return True

        End Function
        '-------------------------
        Public Function PolygonShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Emits one ShapePolygon from one of two point sources. Rounded corners with zero
            ' combined rotation and a MoveTo first row read vertices from the geometry cells,
            ' placed by the pin. Otherwise the vertices come from the converted path, as in the
            ' other functions. The vertex loop tests this condition again, so both tests must stay
            ' identical.
            Dim polygonShapeTmp As New Digital.NorbeLio.ShapeWrapper.PolygonShape(shape, 0)

            '全色なし
            If polygonShapeTmp.IsAllTransparent Then
                LogNone()

                Return False
            End If

            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape = shape.Parent()
            Dim linetypes As ArrayList
            Dim posPoint As ArrayList

            ' Only the first tag is compared with visTagMoveTo. Because And does not
            ' short-circuit, linetypes(0) is read whenever the condition is evaluated, so the list
            ' needs at least one entry.
            linetypes = Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetGeometryTypeList(shape, 0)

            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim posOutX As Integer
            Dim posOutY As Integer
            Dim posOut2X As Integer
            Dim posOut2Y As Integer
            Dim posStartX As Double
            Dim posStartY As Double
            Dim posEndX As Double
            Dim posEndY As Double
            Dim posEnd2X As Double
            Dim posEnd2Y As Double
            Dim pin_x As Double
            Dim pin_y As Double
            Dim polygonObj As EXCreatePackage.Parts.ShapePolygon
            Dim i As Integer
            Dim rowCount As Integer
            Dim section As Short
            '角丸ポリゴン
            If polygonShapeTmp.LineRounding > 0 And angle + polygonShapeTmp.Angle = 0 And CType(linetypes(0), Integer) = VisRowTags.visTagMoveTo Then
                posPoint = New ArrayList

                ' XYToPage maps the pin from the parent's coordinates to the page. Subtracting
                ' LocPinX moves from the pin to the shape's left edge, and both offsets are taken
                ' relative to the page origin, in inches.
                parentTmp.XYToPage(polygonShapeTmp.PinX, polygonShapeTmp.PinY, pin_x, pin_y)
                '原点の移動量
                pin_x = pin_x - polygonShapeTmp.LocPinX - x0_inch
                pin_y = y0_inch - (pin_y + polygonShapeTmp.LocPinY)

                '座標取得
                section = VisSectionIndices.visSectionFirstComponent
                ' Rows 1 to rowCount − 1 of the first geometry section are read; row 0 of a Visio
                ' geometry section holds the section's own settings, not a vertex. ResultIU gives
                ' inches in the shape's local coordinates.
                rowCount = shape.RowCount(section)
                For i = 0 To rowCount - 2
                    posPoint.Add(shape.CellsSRC(section, CType(i + 1, Short), VisCellIndices.visX).ResultIU)
                    posPoint.Add(shape.CellsSRC(section, CType(i + 1, Short), VisCellIndices.visY).ResultIU)
                Next


                posStartX = CType(posPoint(0), Double) + pin_x
                ' Worked case: a page pin Y of 5, LocPinY 1 and y0_inch 10 give pin_y = 10 − (5 +
                ' 1) = 4. A vertex at local Y 0.5 on a shape of Height 2 then gives 2 − (0.5 − 4)
                ' = 5.5 inches, which is 139.7 scaled and 140 after rounding.
                posStartY = polygonShapeTmp.Height - (CType(posPoint(1), Double) - pin_y)
                posEndX = CType(posPoint(2), Double) + pin_x
                posEndY = polygonShapeTmp.Height - (CType(posPoint(3), Double) - pin_y)
                posEnd2X = CType(posPoint(4), Double) + pin_x
                posEnd2Y = polygonShapeTmp.Height - (CType(posPoint(5), Double) - pin_y)
            Else
                ' The path check applies only to this branch; the rounded branch reads cells
                ' directly and never touches Paths.
                If shape.Paths.Count < 1 Then
                    LogNoneInvalidPath()
                    Return False
                End If
                posPoint = Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                    parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1))
                posStartX = CType(posPoint(0), Double) - x0_inch
                posStartY = y0_inch - CType(posPoint(1), Double)
                posEndX = CType(posPoint(2), Double) - x0_inch
                posEndY = y0_inch - CType(posPoint(3), Double)
                posEnd2X = CType(posPoint(4), Double) - x0_inch
                posEnd2Y = y0_inch - CType(posPoint(5), Double)

            End If

            ' Both branches share this scaling, so the posStart, posEnd and posEnd2 values must
            ' already be inches from the origin.
            posMoveX = posStartX * 25.4
            posMoveY = posStartY * 25.4
            posOutX = posEndX * 25.4
            posOutY = posEndY * 25.4
            posOut2X = posEnd2X * 25.4
            posOut2Y = posEnd2Y * 25.4
            polygonObj = New EXCreatePackage.Parts.ShapePolygon( _
                posMoveX, _
                posMoveY, _
                posOutX, _
                posOutY, _
                posOut2X, _
                posOut2Y _
            )


            ' The first point is checked here, before the loop below reuses posMoveX and posMoveY.
            If posMoveX < 0 Or dpiWidth < posMoveX Or posMoveY < 0 Or dpiHeight < posMoveY Then outOfFrame = True
            ' Extra vertices exist only beyond three points. The loop stops at Count − 2, so
            ' loopCnt + 1 stays in range even for an odd count: with 9 values it runs only at 6
            ' and reads 6 and 7.
            If posPoint.Count > 6 Then
                ' Add position points to the Polygon
                For loopCnt As Integer = 6 To posPoint.Count - 2 Step 2
                    ' posPoint holds local cell values in one case and converted path values in
                    ' the other. This test must match the branch above, or vertices would be
                    ' placed in the wrong coordinate system.
                    If polygonShapeTmp.LineRounding > 0 And angle + polygonShapeTmp.Angle = 0 And CType(linetypes(0), Integer) = VisRowTags.visTagMoveTo Then
                        posMoveX = (CType(posPoint(loopCnt), Double) + pin_x) * 25.4
                        posMoveY = (polygonShapeTmp.Height - (CType(posPoint(loopCnt + 1), Double) - pin_y)) * 25.4

                    Else
                        posMoveX = (CType(posPoint(loopCnt), Double) - x0_inch) * 25.4
                        posMoveY = (y0_inch - CType(posPoint(loopCnt + 1), Double)) * 25.4
                    End If

                    '移動量

                    polygonObj.AddPosition(posMoveX, posMoveY)

                Next
            End If

            '色
            polygonObj.SetFgColor(polygonShapeTmp.LineColor)

            '線種
            polygonObj.SetLinePattern( _
            CType(polygonShapeTmp.LinePatternProEX, Byte), _
            CType(polygonShapeTmp.LineWeightProEX, Byte) _
            )

            '塗りつぶし
            polygonObj.SetFillFgColor(polygonShapeTmp.FillColor)
            polygonObj.SetFillBgColor(polygonShapeTmp.FillPatternColor)
            If polygonShapeTmp.FillPatternProEX > 0 Then
                polygonObj.SetFillPattern(CType(polygonShapeTmp.FillPatternProEX, UInt32))
            End If

            obj.AddObject(polygonObj)

            'postionCheck
            log.logging("Polygon")
            log.loggingEnd()
            ' By this point posMoveX and posMoveY hold the last vertex added; the first was checked
            ' before the loop, and middle vertices are not range-checked.
            If posMoveX < 0 Or dpiWidth < posMoveX Or _
               posMoveY < 0 Or dpiHeight < posMoveY Or _
               posOutX < 0 Or dpiWidth < posOutX Or _
               posOutY < 0 Or dpiHeight < posOutY Or _
               posOut2X < 0 Or dpiWidth < posOut2X Or _
               posOut2Y < 0 Or dpiHeight < posOut2Y Then
                outOfFrame = True
            End If

            Return True

        End Function
        '-------------------------
        Public Function TextShapeGroup( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Creates a ShapeText placed by one point only. No width or height is passed, just the
            ' position, text, font, point size and language. The wrapper is built before IsText is
            ' checked, and a non-text shape returns False before anything is logged.
            Dim textShapeTmp As New Digital.NorbeLio.ShapeWrapper.textShape(shape)

            If Not Digital.NorbeLio.ShapeWrapper.ShapeAbstract.IsText(shape) Then
                Return False
            End If

            ' This opens the log entry that either LogNone or the "Text" logging below completes;
            ' the text functions write the shape name themselves.
            log.logging("(Group)" & shape.Name & " Text -> ")

            '全色なし
            If textShapeTmp.TextTransparent = 100 Then
                LogNone()

                Return False
            End If

            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape = shape.Parent()

            Dim posPoint As ArrayList
            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim reTextObj As EXCreatePackage.Parts.ShapeText
            Dim x_inch As Double
            Dim y_inch As Double

            'アイテムの高さを考慮し、テキストから計算(復帰値:テキスト1行として)
            If shape.GeometryCount() < 1 Then
                '描画データ無しテキスト
                parentTmp.XYToPage(textShapeTmp.PinX, textShapeTmp.PinY, x_inch, y_inch)

                ' Without geometry, the position comes from the pin: left = pin X − LocPinX and
                ' top = pin Y − LocPinY + Height, flipped against y0_inch. With page pin (4, 6),
                ' LocPin (1, 0.5), Height 1, x0_inch 0 and y0_inch 10: X = 3 × 25.4 = 76.2 → 76, Y
                ' = (10 − 6.5) × 25.4 = 88.9 → 89.
                posMoveX = CType((x_inch - textShapeTmp.LocPinX - x0_inch) * 25.4, Integer)
                posMoveY = CType((y0_inch - (y_inch - textShapeTmp.LocPinY + textShapeTmp.Height)) * 25.4, Integer)

            Else
                '描画データ有りテキスト
                If shape.Paths.Count < 1 Then
                    LogNoneInvalidPath()
                    Return False
                End If

                ' With geometry, only the first point of the GetSquarePath result is used as the
                ' text position.
                posPoint = textShapeTmp.GetSquarePath( _
                    Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                        parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1)))
                posMoveX = (CType(posPoint(0), Double) - x0_inch) * 25.4
                posMoveY = (y0_inch - CType(posPoint(1), Double)) * 25.4

            End If

            reTextObj = New EXCreatePackage.Parts.ShapeText( _
            posMoveX, _
            posMoveY, _
            textShapeTmp.TextProEX, _
            textShapeTmp.TextFont, _
            textShapeTmp.TextPointsProEX, _
            textShapeTmp.TextLangID _
            )

            ' Set the text color
            reTextObj.SetFgColor(textShapeTmp.TextColor)

            '背景色
            reTextObj.SetBgColor(textShapeTmp.TextFillColor)

            '文字修飾
            reTextObj.SetBold(textShapeTmp.TextBold)
            reTextObj.SetItalic(textShapeTmp.TextItalic)

            reTextObj.SetAlign(textShapeTmp.TextHAlign)
            ' The angle parameter is unused in both text functions; no rotation is passed to
            ' ShapeText.
            obj.AddObject(reTextObj)

            'postionCheck
            log.logging("Text")
            log.loggingEnd()

            Return True
        End Function

        'テキスト: 矩形座標から計算値
        Public Function TextShapeGroupTop( _
            ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
            ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
            ByVal angle As Double) As Boolean

            ' Gives the same output as TextShapeGroup but finds the position differently. Text
            ' without geometry whose parent is the page uses its pin directly. Text with geometry
            ' applies GetSquarePath to the paths without passing them through
            ' ConvertPathsToXYtoPage.
            Dim textShapeTmp As New Digital.NorbeLio.ShapeWrapper.textShape(shape)

            If Not Digital.NorbeLio.ShapeWrapper.ShapeAbstract.IsText(shape) Then
                Return False
            End If

            log.logging("(Group)" & shape.Name & " Text -> ")

            '全色なし
            If textShapeTmp.TextTransparent = 100 Then
                LogNone()

                Return False
            End If

            ' Declared as Object so it can hold either a page or a shape; type and XYToPage are
            ' resolved at run time through late binding.
            Dim parent_TopTmp As Object
            Dim posPoint As ArrayList
            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim reTextObj As EXCreatePackage.Parts.ShapeText

            Dim x_inch As Double
            Dim y_inch As Double
            'アイテムの高さを考慮し、テキストから計算(復帰値:テキスト1行として)
            If shape.GeometryCount() < 1 Then
                parent_TopTmp = shape.Parent
                If parent_TopTmp.type = VisShapeTypes.visTypePage Then
                    ' When the parent is the page, the pin needs no XYToPage mapping; apart from
                    ' that, the formula matches the grouped case below.
                    posMoveX = CType((textShapeTmp.PinX - textShapeTmp.LocPinX - x0_inch) * 25.4, Integer)
                    posMoveY = CType((y0_inch - (textShapeTmp.PinY - textShapeTmp.LocPinY + textShapeTmp.Height)) * 25.4, Integer)

                Else
                    parent_TopTmp.XYToPage(textShapeTmp.PinX, textShapeTmp.PinY, x_inch, y_inch)
                    posMoveX = CType((x_inch - textShapeTmp.LocPinX - x0_inch) * 25.4, Integer)
                    posMoveY = CType((y0_inch - (y_inch - textShapeTmp.LocPinY + textShapeTmp.Height)) * 25.4, Integer)
                End If
            Else
                If shape.Paths.Count < 1 Then
                    LogNoneInvalidPath()
                    Return False
                End If

                posPoint = textShapeTmp.GetSquarePath( _
                    Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1))
                posMoveX = (CType(posPoint(0), Double) - x0_inch) * 25.4
                posMoveY = (y0_inch - CType(posPoint(1), Double)) * 25.4
            End If

            reTextObj = New EXCreatePackage.Parts.ShapeText( _
            posMoveX, _
            posMoveY, _
            textShapeTmp.TextProEX, _
            textShapeTmp.TextFont, _
            textShapeTmp.TextPointsProEX, _
            textShapeTmp.TextLangID _
            )

            ' Set the text color
            reTextObj.SetFgColor(textShapeTmp.TextColor)

            '背景色
            reTextObj.SetBgColor(textShapeTmp.TextFillColor)

            '文字修飾
            reTextObj.SetBold(textShapeTmp.TextBold)
            reTextObj.SetItalic(textShapeTmp.TextItalic)

            reTextObj.SetAlign(textShapeTmp.TextHAlign)
            obj.AddObject(reTextObj)

            'postionCheck
            log.logging("Text")
            log.loggingEnd()

            Return True
        End Function
        '-------------------------
        Public Function ImageShapeGroup( _
                    ByVal obj As EXCreatePackage.Parts.ShapeGroup, _
                    ByVal shape As Microsoft.Office.Interop.Visio.Shape, _
                    ByVal angle As Double) As Boolean

            Dim reImageObj As EXCreatePackage.Parts.ShapeImage
            Dim parentTmp As Microsoft.Office.Interop.Visio.Shape
            ' Exports the shape to an image file and emits a ShapeImage that refers to that file
            ' by path, placed by two points from GetSquarePath.
            Dim imageShapeTmp As New Digital.NorbeLio.ShapeWrapper.ImageShape(shape)
            Dim imagePath As String

            '全色透過ならば、図を表示できません。と画面に表示
            If imageShapeTmp.IsFullTransparent Then
                LogNone()
                Return False
            End If


            If shape.Paths.Count < 1 Then
                LogNoneInvalidPath()
                Return False
            End If

            ' The folder is created before the export so that Export can write into it.
            ' Shape.Export picks the output format from the file name's extension, so the name
            ' from GetTemporaryFileName("bmp") sets the format.
            imagePath = _Shared.GetAppFolderPath() & Constants.tempDirName & "\" & _Shared.GetTemporaryFileName("bmp")
            _Shared.CreateDirectory(_Shared.GetAppFolderPath() & Constants.tempDirName)

            ' The file is written before the position is computed and is not removed here.
            ' ShapeImage receives only its path, so the file must still exist when that part is
            ' used.
            shape.Export(imagePath)

            parentTmp = shape.Parent()

            Dim posPoint As ArrayList
            Dim posMoveX As Integer
            Dim posMoveY As Integer
            Dim posOutX As Integer
            Dim posOutY As Integer
            posPoint = imageShapeTmp.GetSquarePath( _
                Digital.NorbeLio.ShapeWrapper.ShapeAbstract.ConvertPathsToXYtoPage( _
                    parentTmp, Digital.NorbeLio.ShapeWrapper.ShapeAbstract.GetShapePaths(shape, 1)))
            ' As in the shape functions, two points are converted and all four values are checked
            ' against the frame after the image is added.
            posMoveX = (CType(posPoint(0), Double) - x0_inch) * 25.4
            posMoveY = (y0_inch - CType(posPoint(1), Double)) * 25.4
            posOutX = (CType(posPoint(2), Double) - x0_inch) * 25.4
            posOutY = (y0_inch - CType(posPoint(3), Double)) * 25.4
            reImageObj = New EXCreatePackage.Parts.ShapeImage( _
            posMoveX, _
            posMoveY, _
            posOutX, _
            posOutY, _
            imagePath _
            )

            obj.AddObject(reImageObj)

            'postionCheck
            log.logging("Image")
            log.loggingEnd()
            If posMoveX < 0 Or dpiWidth < posMoveX Or _
               posMoveY < 0 Or dpiHeight < posMoveY Or _
               posOutX < 0 Or dpiWidth < posOutX Or _
               posOutY < 0 Or dpiHeight < posOutY Then
                outOfFrame = True
            End If

            Return True
        End Function

        '-------------------------
    End Class
End Namespace
