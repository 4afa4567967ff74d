' Wraps one Visio shape and converts what it holds into the integer codes used by the ProEX
' mappings. Shared helpers read the rows of a geometry section and classify the shape, or one of
' its sections, as a ShapeKind. Instance properties read the line, fill and transform cells and
' turn them into codes, colour values, millimetres and degrees. GetShapeKind drives
' classification: it takes aligned row-type and vertex lists from GetGeometryTypeList and
' GetGeometryListXY, then tests them with StartEndPointMatch and CheckTetragon. The instance state
' is the wrapped shape and a section offset, both set in the constructor; the offset decides whose
' NoShow, NoFill and NoLine flags hide colours.
Imports Visio = Microsoft.Office.Interop.Visio

Namespace ShapeWrapper
    ''' <summary>
    ''' MustInherit, so only derived classes are created. The Shared helpers need no instance, while
    ''' GetSquarePath and all the properties do.
    ''' </summary>
    Friend MustInherit Class ShapeAbstract
        Protected mShape As Visio.Shape
        ''' <summary>
        ''' Zero-based offset from visSectionFirstComponent. It picks which geometry section's
        ''' NoShow, NoFill and NoLine flags gate the colour and transparency properties; the default
        ''' 0 is replaced by the constructor.
        ''' </summary>
        Protected Geometry As Integer = 0
        ''' <summary>
        ''' Stores the shape without any check. Every instance property reads mShape, so it must
        ''' refer to a real shape before any property is used.
        ''' </summary>
        Sub New(ByVal shape As Visio.Shape, ByVal geometry As Integer)
            mShape = shape
            Me.Geometry = geometry
        End Sub

        ReadOnly Property Shape() As Visio.Shape
            Get
                Return mShape
            End Get
        End Property

        ''' <summary>
        ''' NA (-1) means nothing drawable was found. NA_Point (0) is also the enum's default value,
        ''' which matters when GetShapeKind ends without a Return.
        ''' </summary>
        Enum ShapeKind
            NA = -1
            NA_Point = 0
            DPIShape = 1
            LineShape = 2
            RectShape = 3
            PolygonShape = 4
            CircleShape = 5
            EllipseShape = 6
            ImageShape = 7
            GroupShape = 8
            TextShape = 9
            DivideLineShape = 10
        End Enum

        ''' <summary>
        ''' Setting this after construction changes which section's flags the colour and
        ''' transparency properties test. The Shared helpers ignore it and take a section number as
        ''' an argument instead.
        ''' </summary>
        Public Property GeometryNumber() As Integer
            Get
                Return Geometry
            End Get
            Set(ByVal value As Integer)
                Geometry = value
            End Set
        End Property

#Region "ShapeKind Check"
        ''' <summary>
        ''' Checks run in a fixed order and the first match wins: first a User.ShapeKind cell equal
        ''' to the DPI string, then sub-shapes (skipped when NotGroupCheck is True), then a
        ''' foreign-image cell, then the rows of section GeometryNumber. PathCount picks which entry
        ''' of shape.Paths is read. PathCheck True drops the second NA_Point condition, so a short
        ''' path is not reported as a point. GetReverseGeometryPairsHash calls this once per section
        ''' with NotGroupCheck and PathCheck both True.
        ''' </summary>
        Overloads Public Shared Function GetShapeKind(ByVal shape As Visio.Shape, Optional ByVal GeometryNumber As Integer = 0, Optional ByVal NotGroupCheck As Boolean = False, Optional ByVal PathCount As Integer = 1, Optional ByVal PathCheck As Boolean = False) As ShapeKind

            '図形がDPIプロパティをもつ場合 - 初期設定にてDPIが設定されている可能性が高い
            If shape.CellExists("User.ShapeKind", 0) = Visio.VisBoolean.visTrue Then
                If shape.Cells("User.ShapeKind").ResultStr(0) = Constants.ShapeKindString.DPI Then
                    Return ShapeKind.DPIShape
                End If
            End If

            'グループ図形の場合
            If shape.Shapes.Count > 0 And NotGroupCheck = False Then
                Return ShapeKind.GroupShape
            End If

            '辺要素を持たない図形の場合 - 辺の線間からは子図形、親図形判断でのグルーピング無し
            If shape.CellsSRCExists(Visio.VisSectionIndices.visSectionObject, Visio.VisRowIndices.visRowForeign, Visio.VisCellIndices.visFrgnImgWidth, 0) = Visio.VisBoolean.visTrue Then
                Return ShapeKind.ImageShape
            End If


            '線と多角形の判断 - 図形ルートの最終がbeginかendを持つ
            Dim geometryTypes As ArrayList = GetGeometryTypeList(shape, GeometryNumber)
            ' A section with no rows after its component row has no outline. Shape text alone
            ' makes it TextShape; without text it is NA.
            If geometryTypes.Count < 1 And shape.Text.Length > 0 Then
                Return ShapeKind.TextShape
            ElseIf geometryTypes.Count < 1 Then
                Return ShapeKind.NA
            End If

            ' Only the first row's tag picks the branch; the later rows matter only inside the
            ' MoveTo branch.
            Select Case CInt(geometryTypes(0))
                Case Visio.VisRowTags.visTagMoveTo
                    ' Vertices are read only in this branch. Their values are in inches, in the
                    ' shape's local coordinates.
                    Dim geometryPoints As ArrayList = GetGeometryListXY(shape, GeometryNumber)
                    Dim geometryPointCounter As Integer = 0

                    ' Assigning a Double to an Integer rounds, so coordinates are compared in
                    ' whole millimetres. For example, 1.00 in gives 25.4, stored as 25, and 1.02
                    ' in gives 25.908, stored as 26.
                    Dim PointX As Integer = CDbl(geometryPoints(0)) * 25.4
                    Dim PointY As Integer = CDbl(geometryPoints(1)) * 25.4


                    ' The loop stops at the first vertex that lands on a different millimetre
                    ' point. If none does, VB leaves the counter one step past the end, equal to
                    ' the list count. With six values the counter runs 2, 4 and ends at 6, so
                    ' counter - 1 equals Count - 1. A single-row section skips the loop with the
                    ' counter at 2, which also matches a count of 2.
                    For geometryPointCounter = 2 To geometryPoints.Count - 1 Step 2
                        If PointX <> CInt(CDbl(geometryPoints(geometryPointCounter)) * 25.4) Or PointY <> CInt(CDbl(geometryPoints(geometryPointCounter + 1)) * 25.4) Then

                            Exit For
                        End If

                        PointX = CDbl(geometryPoints(geometryPointCounter)) * 25.4
                        PointY = CDbl(geometryPoints(geometryPointCounter + 1)) * 25.4
                    Next

                    ' A section made only of 138/139 rows whose vertices all collapse to one point
                    ' is reported as NA_Point. This happens either when the shape's geometry and
                    ' path counts differ, or, with PathCheck off, when the chosen path has fewer
                    ' than two entries. AndAlso keeps Paths.Item from being read on a shape whose
                    ' geometry does not show, and so has no paths.
                    If CheckGeometryTypesMoveToLineToExcept(geometryTypes) = False Then
                        If ((geometryPointCounter - 1 = geometryPoints.Count - 1 And Not shape.GeometryCount = shape.Paths.Count) OrElse _
                         (geometryPointCounter - 1 = geometryPoints.Count - 1 AndAlso shape.Paths.Item(PathCount).Count < 2 And PathCheck = False)) Then
                            Return ShapeKind.NA_Point
                        End If
                    End If

                    ' divFlg marks a section that contains a second MoveTo and whose path at
                    ' PathCount has exactly one entry fewer than the section has rows. The
                    ' Paths.Count guard keeps Paths.Item from being read on a shape with no paths.
                    Dim divFlg As Boolean = False
                    For roop As Integer = 1 To geometryTypes.Count - 1
                        If CInt(geometryTypes(roop)) = Visio.VisRowTags.visTagMoveTo AndAlso shape.Paths.Count > 0 Then
                            If shape.Paths.Item(PathCount).Count = geometryTypes.Count - 1 Then
                                divFlg = True

                                Exit For
                            End If

                        End If
                    Next

                    ' In such a split section, any row other than MoveTo or LineTo makes it
                    ' LineShape. A section built only of MoveTo and LineTo rows becomes
                    ' DivideLineShape.
                    If divFlg = True Then
                        If CheckGeometryTypesMoveToLineToExcept(geometryTypes) Then
                            Return ShapeKind.LineShape
                        Else
                            Return ShapeKind.DivideLineShape
                        End If

                    End If

                    ' An open outline, whose last vertex differs from its first at the nanometre
                    ' scale of StartEndPointMatch, is a line. A closed outline with exactly five
                    ' rows that passes CheckTetragon is a rectangle. Every other closed outline is
                    ' a polygon, including a five-row quadrilateral with slanted sides.
                    If StartEndPointMatch(shape, GeometryNumber) = False Then
                        Return ShapeKind.LineShape
                    ElseIf geometryTypes.Count = 5 AndAlso CheckTetragon(shape, GeometryNumber) Then
                        Return ShapeKind.RectShape
                    Else
                        Return ShapeKind.PolygonShape
                    End If

                ' The circle test uses the shape's overall transform width and height, not the
                ' cells of the ellipse row itself.
                Case Visio.VisRowTags.visTagEllipse
                    ' Width and height are compared in whole millimetres, the unit of the parts.
                    ' For example, 2.3 in and 2.4 in give 58 and 61, so the shape is an ellipse.
                    If CInt(shape.CellsSRC(Visio.VisSectionIndices.visSectionObject, Visio.VisRowIndices.visRowXFormOut, Visio.VisCellIndices.visXFormWidth).ResultIU * 25.4) = CInt(shape.CellsSRC(Visio.VisSectionIndices.visSectionObject, Visio.VisRowIndices.visRowXFormOut, Visio.VisCellIndices.visXFormHeight).ResultIU * 25.4) Then
                        Return ShapeKind.CircleShape
                    Else
                        Return ShapeKind.EllipseShape
                    End If

                ' A first row whose tag is not listed in this Select leaves it without a Return.
                ' The function then yields ShapeKind's default value 0, which is NA_Point.
                Case 141
                    Return ShapeKind.LineShape
            End Select

        End Function

        ''' <summary>
        ''' Reads the text of the whole Characters range. Any non-empty text counts, even a single
        ''' space.
        ''' </summary>
        Overloads Public Shared Function IsText(ByVal shape As Visio.Shape) As Boolean

            If shape.Characters.Text.ToString <> "" Then
                Return True
            End If
            Return False

        End Function

        ''' <summary>
        ''' Compares the first and last vertex of section GeometryNumber as listed by
        ''' GetGeometryListXY. The section needs at least one row after the component row, because
        ''' index 0 of the list is read. With exactly one row, first and last are the same vertex
        ''' and the result is True.
        ''' </summary>
        Overloads Public Shared Function StartEndPointMatch(ByVal shape As Visio.Shape, Optional ByVal GeometryNumber As Integer = 0) As Boolean
            Dim geomPoints As ArrayList = ShapeAbstract.GetGeometryListXY(shape, GeometryNumber)

            ' Each inch value is scaled by 25,400,000 (millimetres times a million) and floored
            ' with Int, so two points match only when they fall in the same nanometre step. For
            ' example, 1.0 in becomes 25400000, while 1.0000001 in becomes 25400002.
            If Int(CDbl(geomPoints(0)) * 25400000) = Int(CDbl(geomPoints(geomPoints.Count - 2)) * 25400000) And _
                Int(CDbl(geomPoints(1)) * 25400000) = Int(CDbl(geomPoints(geomPoints.Count - 1)) * 25400000) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' pathNum(0) and pathNum(1) are indexes into the flat x, y list linepaths: the first x and
        ''' the last y of one subpath. This is the same form as the range after '=' in the entries
        ''' of GetGeometryDivTypeList. A range whose ends differ by less than 6, such as 0 to 5 for
        ''' three points, returns False before any coordinate is read.
        ''' </summary>
        Overloads Public Shared Function DivideStartEndPointMatch(ByVal pathNum() As String, ByVal linepaths As ArrayList) As Boolean
            If CInt(pathNum(1)) - CInt(pathNum(0)) < 6 Then
                Return False
            End If

            ' The subpath's first point (x at pathNum(0), y right after it) is compared with its
            ' last point (x just before pathNum(1), y at pathNum(1)). It uses the same nanometre
            ' flooring as StartEndPointMatch. For example, range 6 to 13 compares values 6 and 7
            ' against 12 and 13.
            If Int(CDbl(linepaths(CInt(pathNum(0)))) * 25400000) = Int(CDbl(linepaths(CInt(pathNum(1)) - 1)) * 25400000) And _
                Int(CDbl(linepaths(CInt(pathNum(0)) + 1)) * 25400000) = Int(CDbl(linepaths(CInt(pathNum(1)))) * 25400000) Then
                Return True

            End If

            Return False
        End Function

        ''' <summary>
        ''' Tests the first four vertices of section GeometryNumber for an axis-aligned rectangle
        ''' traced starting with a horizontal edge. Vertices 0 and 1 must share y, 1 and 2 share x,
        ''' 2 and 3 share y, and 3 and 0 share x. The section needs at least four rows after the
        ''' component row. A rectangle traced from a vertical edge first fails these tests, and
        ''' GetShapeKind then classes it as a polygon.
        ''' </summary>
        Overloads Public Shared Function CheckTetragon(ByVal shape As Visio.Shape, Optional ByVal GeometryNumber As Integer = 0) As Boolean
            Dim geomPoints As ArrayList = ShapeAbstract.GetGeometryListXY(shape, GeometryNumber)

            ' The scale 254000 gives ten thousand steps per millimetre, coarser than
            ' StartEndPointMatch. For example, 2.0 in and 2.000001 in both floor to 508000.
            If Int(CDbl(geomPoints(0)) * 254000) = Int(CDbl(geomPoints(6)) * 254000) And _
            Int(CDbl(geomPoints(2)) * 254000) = Int(CDbl(geomPoints(4)) * 254000) And _
            Int(CDbl(geomPoints(1)) * 254000) = Int(CDbl(geomPoints(3)) * 254000) And _
            Int(CDbl(geomPoints(5)) * 254000) = Int(CDbl(geomPoints(7)) * 254000) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Returns a flat list x1, y1, x2, y2, ... of each row's X and Y cells for section
        ''' GeometryNumber, counted from zero. Values are in internal units (inches) and in the
        ''' shape's local coordinates. Row 0 is skipped because it is the component row, which holds
        ''' the flags IsNoFill reads; a section with no further rows gives an empty list.
        ''' </summary>
        Overloads Public Shared Function GetGeometryListXY(ByVal shape As Visio.Shape, Optional ByVal GeometryNumber As Integer = 0) As ArrayList

            Dim GeometryList As New ArrayList
            Dim projectGeomCount As Short = Visio.VisSectionIndices.visSectionFirstComponent + GeometryNumber
            Dim geomCounter As Integer
            Dim geomCount As Integer = shape.RowCount(projectGeomCount)

            ' RowCount includes the component row, so rows 1 through RowCount - 1 are read. A
            ' count of 5 gives four vertices and eight values.
            For geomCounter = 0 To geomCount - 2
                GeometryList.Add(shape.CellsSRC(projectGeomCount, 1 + geomCounter, Visio.VisCellIndices.visX).ResultIU)
                GeometryList.Add(shape.CellsSRC(projectGeomCount, 1 + geomCounter, Visio.VisCellIndices.visY).ResultIU)
            Next

            Return GeometryList
        End Function

        ''' <summary>
        ''' The flat x, y list of path pathNumber (1-based, one path per geometry section that
        ''' shows) in the coordinates of the shape's parent, as Visio's Path.Points gives it: one
        ''' point per row, an ellipse as a polyline within a hundredth of an inch.
        ''' </summary>
        Overloads Public Shared Function GetShapePaths(ByVal shape As Visio.Shape, ByVal pathNumber As Integer) As ArrayList
            Dim xy() As Double = Nothing
            shape.Paths.Item(pathNumber).Points(0.01, xy)
            Return New ArrayList(xy)
        End Function

        ''' <summary>
        ''' Returns the tag of each row after the component row, in the same order and count as
        ''' GetGeometryListXY. Index i here therefore pairs with values 2i and 2i+1 there.
        ''' </summary>
        Overloads Public Shared Function GetGeometryTypeList(ByVal shape As Visio.Shape, Optional ByVal GeometryNumber As Integer = 0) As ArrayList
            Dim GeometryList As New ArrayList
            Dim projectGeomCount As Short = Visio.VisSectionIndices.visSectionFirstComponent + GeometryNumber
            Dim geomCounter As Integer
            Dim geomCount As Integer = shape.RowCount(projectGeomCount)

            For geomCounter = 0 To geomCount - 2
                GeometryList.Add(shape.RowType(projectGeomCount, 1 + geomCounter))
            Next

            Return GeometryList
        End Function

        ''' <summary>
        ''' Splits a row-type list into subpaths at each MoveTo after the first row. Each entry
        ''' reads 'row=first,last': the row where the subpath starts, then the first and last
        ''' indexes of its values in a flat x, y list. For MoveTo, LineTo, LineTo, MoveTo, LineTo
        ''' the result is '0=0,5' and '3=6,9'. The list must not be empty, since its last entry is
        ''' read.
        ''' </summary>
        Overloads Public Shared Function GetGeometryDivTypeList(ByVal geometryTypes As ArrayList) As ArrayList
            Dim divStart As Integer = 0
            Dim divAfter As Integer = 0
            Dim divBefor As Integer = 0
            Dim geometryDivTypeList As New ArrayList

            For geomRows As Integer = 0 To geometryTypes.Count - 1
                ' At this check divAfter equals twice the current row index, so divAfter - 1 is
                ' the y index of the previous row. That is the last value of the subpath being
                ' closed.
                If divAfter > 0 AndAlso CInt(geometryTypes(geomRows)) = Visio.VisRowTags.visTagMoveTo Then

                    geometryDivTypeList.Add(divStart & "=" & divBefor & "," & divAfter - 1)
                    divBefor = divAfter
                    divStart = geomRows
                End If
                divAfter += 2

            Next

            ' The last subpath is added after the loop, but only when the final row is not a
            ' MoveTo; a trailing lone MoveTo produces no entry.
            If CInt(geometryTypes(geometryTypes.Count - 1)) <> Visio.VisRowTags.visTagMoveTo Then
                geometryDivTypeList.Add(divStart & "=" & divBefor & "," & divAfter - 1)
            End If

            Return geometryDivTypeList
        End Function

        ''' <summary>
        ''' True when section geometryNumber (zero-based) has its NoFill flag set in the component
        ''' row.
        ''' </summary>
        Overloads Public Shared Function IsNoFill(ByVal shape As Visio.Shape, Optional ByVal geometryNumber As Integer = 0) As Boolean
            ' Math.Abs turns visTrue (-1) into 1, the positive number compared against the cell's
            ' ResultIU.
            If shape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + geometryNumber, Visio.VisRowIndices.visRowComponent, Visio.VisCellIndices.visCompNoFill).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns True as soon as a row after the first is neither MoveTo nor LineTo. A list of
        ''' one entry, or one made only of MoveTo and LineTo rows, gives False.
        ''' </summary>
        Overloads Public Shared Function CheckGeometryTypesMoveToLineToExcept(ByVal geometryTypes As ArrayList) As Boolean
            ' Index 0 is skipped because the first row's tag has already chosen the branch in
            ' GetShapeKind.
            For rowNum As Integer = 1 To geometryTypes.Count - 1

                If Not CInt(geometryTypes(rowNum)) = Visio.VisRowTags.visTagMoveTo AndAlso Not CInt(geometryTypes(rowNum)) = Visio.VisRowTags.visTagLineTo Then
                    Return True
                End If

            Next
            Return False
        End Function

        ''' <summary>
        ''' Classifies every geometry section of the shape and keeps those that are neither NA nor
        ''' NA_Point. For each kept section, GeometryList maps its number, as a string, to its
        ''' 1-based position among kept sections in section order. The returned list holds the
        ''' filled sections sorted with DiscendingComparer, followed by the no-fill sections sorted
        ''' the same way. Example: section 0 filled, 1 no-fill and 2 filled give GeometryList
        ''' {"0":1, "1":2, "2":3} and return 0 and 2 in comparer order, then 1.
        ''' </summary>
        Public Shared Function GetReverseGeometryPairsHash(ByVal shape As Visio.Shape, ByRef GeometryList As Hashtable) As ArrayList
            Dim forwardGeometryCount As Integer = 1

            Const NoFillOn As Boolean = True

            Dim descComparer As New DiscendingComparer
            Dim geometryPairs As New ArrayList
            Dim geometryLeft As New ArrayList
            Dim geometryRight As New ArrayList

            Dim geometryNumber As Integer
            Dim geometryKind As ShapeKind

            For geometryNumber = 0 To shape.GeometryCount - 1
                ' A no-fill section is handled in the ElseIf branch and skips to the next section.
                ' A filled section passes through the empty If branch to the code after it. Both
                ' paths use the same classification and the same running counter.
                Dim noFillCheck As Boolean = IsNoFill(shape, geometryNumber)

                If noFillCheck = False Then
                ElseIf noFillCheck = NoFillOn Then

                    ' NotGroupCheck True lets a group's own sections be classified instead of
                    ' stopping at GroupShape. PathCheck True drops the short-path NA_Point test.
                    geometryKind = GetShapeKind(shape, geometryNumber, True, 1, True)
                    If geometryKind <> ShapeKind.NA And geometryKind <> ShapeKind.NA_Point Then
                        ' Hashtable.Add throws on a duplicate key, so the table passed in must not
                        ' already hold any of this shape's section numbers.
                        GeometryList.Add(CStr(geometryNumber), forwardGeometryCount)
                        geometryPairs.Add(geometryNumber)
                        forwardGeometryCount += 1

                    End If
                    Continue For
                End If

                geometryKind = GetShapeKind(shape, geometryNumber, True, 1, True)

                If geometryKind <> ShapeKind.NA And geometryKind <> ShapeKind.NA_Point Then
                    GeometryList.Add(CStr(geometryNumber), forwardGeometryCount)
                    geometryLeft.Add(geometryNumber)
                    forwardGeometryCount += 1
                End If

            Next

            ' Sorting happens only after all sections have been seen. The counter values in
            ' GeometryList therefore keep section order, while the returned list follows the
            ' comparer.
            geometryLeft.Sort(descComparer)
            geometryPairs.Sort(descComparer)

            ' Filled sections are copied first and no-fill sections after them, so every filled
            ' section comes before every no-fill one.
            For reverseCounter As Integer = 0 To geometryLeft.Count - 1
                geometryRight.Add(geometryLeft(reverseCounter))
            Next

            For geometryCounter As Integer = 0 To geometryPairs.Count - 1
                geometryRight.Add(geometryPairs(geometryCounter))
            Next

            Return geometryRight
        End Function

        ''' <summary>
        ''' Converts a flat x, y list from parentShape's local coordinates to page coordinates with
        ''' XYToPage, one pair at a time, keeping the flat layout.
        ''' </summary>
        Overloads Public Shared Function ConvertPathsToXYtoPage(ByVal parentShape As Visio.Shape, ByVal linePaths As ArrayList) As ArrayList
            Dim xyToPageCount As Integer = 0
            Dim xyPage As New ArrayList

            ' The loop needs both values of a pair, so an odd trailing value is dropped. An empty
            ' list gives an empty result.
            Do While xyToPageCount < linePaths.Count - 1

                Dim xPage As Double
                Dim yPage As Double

                parentShape.XYToPage(linePaths(xyToPageCount), linePaths(xyToPageCount + 1), xPage, yPage)

                xyPage.Add(xPage)
                xyPage.Add(yPage)

                xyToPageCount += 2
            Loop

            Return xyPage
        End Function

        ''' <summary>
        ''' Returns the bounding box of a flat x, y list as four values: smallest x, largest y,
        ''' largest x, smallest y. The list needs at least one point. For example, (1,5), (3,2),
        ''' (0,4) gives 0, 5, 3, 2.
        ''' </summary>
        Function GetSquarePath(ByVal paths As ArrayList) As ArrayList
            Dim startPointX As Double
            Dim startPointY As Double
            Dim endPointX As Double
            Dim endPointY As Double
            Dim divPaths As New ArrayList

            startPointX = paths(0)
            startPointY = paths(1)
            endPointX = startPointX
            endPointY = startPointY

            ' Both bounds start at the first point, so a value lying between them changes neither.
            ' The ElseIf never lets one value move both bounds of the same axis.
            For pathNum As Integer = 2 To paths.Count - 1 Step 2

                Dim checkEndPointX As Double = paths(pathNum)
                Dim checkEndPointY As Double = paths(pathNum + 1)

                If checkEndPointX >= endPointX Then
                    endPointX = checkEndPointX
                ElseIf checkEndPointX <= startPointX Then
                    startPointX = checkEndPointX
                End If

                If checkEndPointY <= endPointY Then
                    endPointY = checkEndPointY
                ElseIf checkEndPointY >= startPointY Then
                    startPointY = checkEndPointY
                End If

            Next

            ' In a y-up coordinate system, startX, startY is the top-left corner and endX, endY
            ' the bottom-right.
            divPaths.Add(startPointX)
            divPaths.Add(startPointY)
            divPaths.Add(endPointX)
            divPaths.Add(endPointY)

            Return divPaths
        End Function

#End Region

#Region "ProEX - Shape Property"

#Region "Line"
        ''' <summary>
        ''' Gives 0 when the line pattern cell is 0. Any other pattern goes through
        ''' visioLinePatternToProEX, which groups Visio pattern numbers into codes 0 to 4.
        ''' </summary>
        Public ReadOnly Property LinePatternProEX() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                Visio.VisRowIndices.visRowLine, _
                                Visio.VisCellIndices.visLinePattern).ResultIU = 0 Then


                    Return 0
                Else

                    Return visioLinePatternToProEX(LinePattern)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the pattern cell as a whole number, rounded by the Integer return type; 0 means
        ''' no line pattern.
        ''' </summary>
        Public ReadOnly Property LinePattern() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                  Visio.VisRowIndices.visRowLine, _
                  Visio.VisCellIndices.visLinePattern).ResultIU = 0 Then

                    Return 0

                Else

                    Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                           Visio.VisRowIndices.visRowLine, _
                                           Visio.VisCellIndices.visLinePattern).ResultIU
                End If

            End Get

        End Property

        ''' <summary>
        ''' Gives 0 when the weight cell is 0. Otherwise the weight in points goes to
        ''' visioLineWeightToProEX, whose result also depends on LinePattern.
        ''' </summary>
        Public ReadOnly Property LineWeightProEX() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                            Visio.VisRowIndices.visRowLine, _
                          Visio.VisCellIndices.visLineWeight).ResultIU = 0 Then

                    Return 0
                Else

                    Return visioLineWeightToProEX(LineWeight)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the line weight in points: the cell's internal value in inches times 72. For
        ''' example, 0.01 in becomes 0.72.
        ''' </summary>
        Public ReadOnly Property LineWeight() As Double
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineWeight).ResultIU = 0 Then


                    Return 0

                Else
                    '画面上プロパティで表示される「幅」
                    '単位はインチ 72ポイント/1インチ
                    Dim linewidth_inch As Double
                    linewidth_inch = mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                     Visio.VisRowIndices.visRowLine, _
                                                     Visio.VisCellIndices.visLineWeight).ResultIU

                    Return linewidth_inch * 72
                End If

            End Get
        End Property

        ''' <summary>
        ''' Combines the two arrow cells into one code. It gives 0 for no arrows; otherwise
        ''' visioBeginEndArrowTypeToProEX gives 1 for begin only, 2 for end only and 3 for both.
        ''' </summary>
        Public ReadOnly Property LineBeginEndArrowProEX() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineBeginArrow).ResultIU = 0 And _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineEndArrow).ResultIU = 0 Then

                    Return 0
                Else
                    Return visioBeginEndArrowTypeToProEX()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the begin arrow index from the line row, with 0 meaning no arrow. LineEndArrow
        ''' below does the same for the end of the line.
        ''' </summary>
        Public ReadOnly Property LineBeginArrow() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineBeginArrow).ResultIU = 0 Then

                    Return 0
                Else
                    Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineBeginArrow).ResultIU
                End If

            End Get
        End Property

        Public ReadOnly Property LineEndArrow() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineEndArrow).ResultIU = 0 Then

                    Return 0
                Else
                    Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineEndArrow).ResultIU

                End If

            End Get
        End Property

        ''' <summary>
        ''' Gives 0 when neither end has an arrow. Otherwise visioArrowTypeToProEX gives the style
        ''' code of one end's arrow.
        ''' </summary>
        Public ReadOnly Property LineArrowTypeProEX() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineBeginArrow).ResultIU = 0 And _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineEndArrow).ResultIU = 0 Then

                    Return 0
                Else
                    Return visioArrowTypeToProEX()
                End If
            End Get
        End Property

#Region "Visio To ProEX Property"

        ''' <summary>
        ''' LineRounding is already in whole millimetres; it is capped at 499 and then doubled. For
        ''' example, 0.5 in gives 12.7 mm, stored as 13, and so 26; anything from 499 mm up gives
        ''' 998.
        ''' </summary>
        Private Function visioLineRoundingProEX() As Integer
            Dim lineRounding As Integer = Me.LineRounding

            If lineRounding > 499 Then
                lineRounding = 499
            End If

            Return lineRounding * 2
        End Function

        ''' <summary>
        ''' Groups Visio line pattern numbers into codes 0 to 4. Pattern 1 and any number not listed
        ''' give 0.
        ''' </summary>
        Private Function visioLinePatternToProEX(ByVal linePattern As Integer) As Integer

            Select Case linePattern
                Case 1
                    Return 0
                Case 2, 9, 16
                    Return 2
                Case 3, 10, 17, 23
                    Return 1
                Case 4, 6, 7, 11, 13, 14, 18, 20, 21
                    Return 3
                Case 5, 8, 12, 15, 19, 22
                    Return 4
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' The weight is first rounded to two decimals, so 0.7249 pt gives 0.72. With pattern 1 it
        ''' falls into nine bands, from 0 below 0.25 up to 8 from 6.13. Each band edge differs by
        ''' 0.01, so a rounded value lands in exactly one band; for example, 1.0 pt is above 0.72
        ''' and below 1.21, giving 2. Any pattern above 1 gives 1 for weights over 0.24 and 0
        ''' otherwise, and pattern 0 gives 0.
        ''' </summary>
        Private Function visioLineWeightToProEX(ByVal lineWeight As Double) As Integer

            '少数第3位以下切り捨て
            lineWeight = Int((lineWeight + 0.005) * 100) / 100

            If LinePattern = 1 Then

                If lineWeight < 0.25 Then

                    Return 0

                ElseIf lineWeight > 0.24 And lineWeight < 0.73 Then

                    Return 1

                ElseIf lineWeight > 0.72 And lineWeight < 1.21 Then

                    Return 2

                ElseIf lineWeight > 1.2 And lineWeight < 2.17 Then

                    Return 3

                ElseIf lineWeight > 2.16 And lineWeight < 3.13 Then

                    Return 4

                ElseIf lineWeight > 3.12 And lineWeight < 4.09 Then

                    Return 5

                ElseIf lineWeight > 4.08 And lineWeight < 5.41 Then

                    Return 6

                ElseIf lineWeight > 5.4 And lineWeight < 6.13 Then

                    Return 7

                Else

                    Return 8
                End If

            ElseIf LinePattern > 1 And lineWeight > 0.24 Then

                Return 1

            ElseIf LinePattern > 1 Then

                Return 0

            Else
                Return 0
            End If


        End Function

        ''' <summary>
        ''' Reads LineBeginArrow and LineEndArrow, both whole-number indexes where 0 means none. It
        ''' is only reached when at least one end has an arrow.
        ''' </summary>
        Private Function visioBeginEndArrowTypeToProEX() As Integer

            If LineBeginArrow > 0 And LineEndArrow > 0 Then
                Return 3
            ElseIf LineBeginArrow < 1 And LineEndArrow > 0 Then
                Return 2
            ElseIf LineBeginArrow > 0 And LineEndArrow < 1 Then
                Return 1
            Else
                Return 0
            End If

        End Function

        ''' <summary>
        ''' When the end has an arrow (codes 2 and 3), the end arrow's index decides, even if the
        ''' begin also has one. Only a begin-only line (code 1) uses the begin arrow. Both ends
        ''' group the same index lists in the same way.
        ''' </summary>
        Private Function visioArrowTypeToProEX() As Integer

            '1 - 三角(実線黒塗り)
            '2 - 三角(実線)
            '3 - 逆三角(実線黒塗り)
            '4 - 線(実線)
            '5 - その他
            '0 - なし

            Select Case LineBeginEndArrowProEX
                Case 2, 3
                    Select Case LineEndArrow
                        Case 1, 3, 7, 12, 16
                            Return 1

                        Case 2, 4, 5, 6, 8, 13, 14, 15, 17, 18, 19
                            Return 2

                        Case 11, 21
                            Return 4

                        Case 9, 10, 20, 22 To 45
                            Return 5

                        Case Else
                            Return 0

                    End Select

                Case 1

                    Select Case LineBeginArrow
                        Case 1, 3, 7, 12, 16
                            Return 1

                        Case 2, 4, 5, 6, 8, 13, 14, 15, 17, 18, 19
                            Return 2

                        Case 11, 21
                            Return 4

                        Case 9, 10, 20, 22 To 45
                            Return 5
                        Case Else
                            Return 0
                    End Select

                Case Else
                    Return 0

            End Select

        End Function

#End Region

#End Region

#Region "Fill"
        ''' <summary>
        ''' Gives 0 for fill pattern 0. Any other pattern is mapped by visioFillPatternProEX to a
        ''' code from 0 to 8.
        ''' </summary>
        Public ReadOnly Property FillPatternProEX() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowFill, _
                                   Visio.VisCellIndices.visFillPattern).ResultIU = 0 Then

                    Return 0
                Else
                    Return visioFillPatternProEX()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the fill pattern number, rounded to Integer; 0 means no fill pattern.
        ''' </summary>
        Public ReadOnly Property FillPattern() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowFill, _
                                   Visio.VisCellIndices.visFillPattern).ResultIU = 0 Then

                    Return 0
                Else
                    Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                           Visio.VisRowIndices.visRowFill, _
                                           Visio.VisCellIndices.visFillPattern).ResultIU
                End If
            End Get
        End Property

        ''' <summary>
        ''' Pattern 1, the numbers 25 to 40 and any number not listed all give 0. The remaining
        ''' patterns are grouped into codes 1 to 8.
        ''' </summary>
        Private Function visioFillPatternProEX() As Integer

            Select Case FillPattern

                Case 1
                    Return 0
                Case 2, 16, 22
                    Return 6
                Case 3, 4
                    Return 8
                Case 5, 15, 21
                    Return 5
                Case 6, 13, 19
                    Return 4
                Case 7, 14, 20
                    Return 3
                Case 8, 9, 24
                    Return 2
                Case 10, 11, 12
                    Return 1
                Case 17, 18, 23
                    Return 7

                Case 25 To 40
                    Return 0

                Case Else
                    Return 0
            End Select

        End Function

#End Region

        ''' <summary>
        ''' Looks the index up in the document's colour table and packs the colour in the Windows
        ''' COLORREF layout: red in the low byte, then green, then blue. For example, red 255, green
        ''' 128 and blue 0 give 255 + 32768 = 33023.
        ''' </summary>
        Private Function visioColorToUInt(ByVal colorIndex As Integer) As UInteger
            Dim color As Visio.Color

            ' An index of Colors.Count or above is replaced by entry 1 of the table.
            If mShape.Document.Colors.Count - 1 < colorIndex Then
                color = mShape.Document.Colors(1)
            Else
                color = mShape.Document.Colors(colorIndex)
            End If

            Dim colorref As UInteger = color.Red + (color.Green * 256) + (color.Blue * 65536)

            Return colorref

        End Function

#End Region

#Region "Shape Property"
        ''' <summary>
        ''' Reads the NoShow and NoLine flags of the section selected by Geometry, but the pattern
        ''' and colour from the shape-wide line row. Every visible section of a shape therefore
        ''' reports the same line colour.
        ''' </summary>
        Public ReadOnly Property LineColor() As UInteger
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoShow).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Or _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoLine).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Then

                    ' NoneColor is returned whenever the line is hidden, switched off or has
                    ' pattern 0. It is above 16777215, the largest value visioColorToUInt can
                    ' produce, so it can be told apart from any colour.
                    Return Constants.NoneColor
                End If


                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLinePattern).ResultIU = 0 Then

                    Return Constants.NoneColor

                Else
                    Return visioColorToUInt(mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                            Visio.VisRowIndices.visRowLine, _
                                                            Visio.VisCellIndices.visLineColor).ResultIU)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Uses the same gating as LineColor, with NoFill in place of NoLine, followed by the fill
        ''' pattern cell.
        ''' </summary>
        Public ReadOnly Property FillColor() As UInteger
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoShow).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Or _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoFill).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Then

                    Return Constants.NoneColor
                End If

                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowFill, _
                                   Visio.VisCellIndices.visFillPattern).ResultIU = 0 Then

                    Return Constants.NoneColor
                Else

                    ' Pattern 1 reports the foreground colour, and any higher pattern reports the
                    ' background colour. FillPatternColor swaps these roles, so the pair always
                    ' gives the two fill colours in opposite roles.
                    If FillPattern > 1 Then
                        Return visioColorToUInt(mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                          Visio.VisRowIndices.visRowFill, _
                                                         Visio.VisCellIndices.visFillBkgnd).ResultIU)
                    Else
                        Return visioColorToUInt(mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                          Visio.VisRowIndices.visRowFill, _
                                                         Visio.VisCellIndices.visFillForegnd).ResultIU)
                    End If

                End If
            End Get
        End Property

        ''' <summary>
        ''' Mirrors FillColor: for pattern 1 it gives the background colour, and for higher patterns
        ''' the foreground colour.
        ''' </summary>
        Public ReadOnly Property FillPatternColor() As UInteger
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoShow).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Or _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoFill).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Then

                    Return Constants.NoneColor
                End If

                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowFill, _
                                   Visio.VisCellIndices.visFillPattern).ResultIU = 0 Then

                    Return Constants.NoneColor
                Else

                    If FillPattern > 1 Then
                        Return visioColorToUInt(mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                           Visio.VisRowIndices.visRowFill, _
                                                          Visio.VisCellIndices.visFillForegnd).ResultIU)
                    Else
                        Return visioColorToUInt(mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                           Visio.VisRowIndices.visRowFill, _
                                                          Visio.VisCellIndices.visFillBkgnd).ResultIU)
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' A hidden or unfilled section reports 100 here. FillBackGroundTrans below follows the
        ''' same rule.
        ''' </summary>
        Public ReadOnly Property FillForeGroundTrans() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoShow).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Or _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoFill).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Then

                    Return 100
                End If

                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowFill, _
                                   Visio.VisCellIndices.visFillForegndTrans).ResultIU = 0 Then

                    Return 0
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property FillBackGroundTrans() As Integer
            Get

                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoShow).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Or _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoFill).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Then

                    Return 100
                End If

                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowFill, _
                                   Visio.VisCellIndices.visFillBkgndTrans).ResultIU = 0 Then

                    Return 0
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' A hidden section, or one whose NoLine flag is set, reports 100.
        ''' </summary>
        Public ReadOnly Property LineTransparent() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoShow).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Or _
                    mShape.CellsSRC(Visio.VisSectionIndices.visSectionFirstComponent + Geometry, _
                                   Visio.VisRowIndices.visRowComponent, _
                                   Visio.VisCellIndices.visCompNoLine).ResultIU = Math.Abs(CShort(Visio.VisBoolean.visTrue)) Then

                    Return 100
                End If

                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineColorTrans).ResultIU = 0 Then

                    Return 0
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gives 0 when the rounding cell is 0; otherwise it returns the doubled and capped
        ''' millimetre value from visioLineRoundingProEX.
        ''' </summary>
        Public ReadOnly Property LineRoundingProEX() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineRounding).ResultIU = 0 Then

                    Return 0
                Else

                    Return visioLineRoundingProEX()

                End If
            End Get
        End Property

        ''' <summary>
        ''' The getter converts the rounding from inches to millimetres and rounds to a whole
        ''' number, so 0.25 in gives 6.35, returned as 6.
        ''' </summary>
        Public Property LineRounding() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowLine, _
                                   Visio.VisCellIndices.visLineRounding).ResultIU = 0 Then

                    Return 0
                Else
                    '単位Inch To mm
                    Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowLine, _
                                    Visio.VisCellIndices.visLineRounding).ResultIU * 25.4

                End If
            End Get
            Set(ByVal value As Integer)
                ' Writes a formula with an explicit mm unit, so Visio converts the value itself.
                ' FormulaForce sets it even when the cell is guarded.
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                      Visio.VisRowIndices.visRowLine, _
                      Visio.VisCellIndices.visLineRounding).FormulaForce = (value & " mm")
            End Set
        End Property

#Region "Position"

        ''' <summary>
        ''' The size and position properties read and write transform cells in internal units
        ''' (inches). ResultIUForce writes the value even into a guarded cell.
        ''' </summary>
        Public Property Width() As Double

            Get
                Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowXFormOut, _
                                   Visio.VisCellIndices.visXFormWidth).ResultIU

            End Get

            Set(ByVal value As Double)
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                 Visio.VisRowIndices.visRowXFormOut, _
                                 Visio.VisCellIndices.visXFormWidth).ResultIUForce() = value
            End Set
        End Property

        Public Property Height() As Double
            Get
                Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                    Visio.VisRowIndices.visRowXFormOut, _
                                    Visio.VisCellIndices.visXFormHeight).ResultIU
            End Get

            Set(ByVal value As Double)
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                             Visio.VisRowIndices.visRowXFormOut, _
                             Visio.VisCellIndices.visXFormHeight).ResultIUForce() = value
            End Set
        End Property

        ''' <summary>
        ''' PinX and PinY place the shape's pin in its parent's coordinates. LocPinX and LocPinY
        ''' place that same pin within the shape's own local box.
        ''' </summary>
        Public Property PinX() As Double
            Get
                Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                       Visio.VisRowIndices.visRowXFormOut, _
                                       Visio.VisCellIndices.visXFormPinX).ResultIU
            End Get
            Set(ByVal value As Double)
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                        Visio.VisRowIndices.visRowXFormOut, _
                                        Visio.VisCellIndices.visXFormPinX).ResultIUForce() = value
            End Set
        End Property

        Public Property PinY() As Double
            Get
                Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                     Visio.VisRowIndices.visRowXFormOut, _
                                     Visio.VisCellIndices.visXFormPinY).ResultIU
            End Get
            Set(ByVal value As Double)
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                        Visio.VisRowIndices.visRowXFormOut, _
                                        Visio.VisCellIndices.visXFormPinY).ResultIUForce() = value
            End Set
        End Property

        Public Property LocPinX() As Double
            Get
                Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                       Visio.VisRowIndices.visRowXFormOut, _
                                       Visio.VisCellIndices.visXFormLocPinX).ResultIU
            End Get
            Set(ByVal value As Double)
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                       Visio.VisRowIndices.visRowXFormOut, _
                                       Visio.VisCellIndices.visXFormLocPinX).ResultIUForce() = value
            End Set
        End Property

        Public Property LocPinY() As Double
            Get
                Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                     Visio.VisRowIndices.visRowXFormOut, _
                                     Visio.VisCellIndices.visXFormLocPinY).ResultIU
            End Get
            Set(ByVal value As Double)
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                       Visio.VisRowIndices.visRowXFormOut, _
                                       Visio.VisCellIndices.visXFormLocPinY).ResultIUForce() = value
            End Set
        End Property

        Public Property Angle() As Double
            Get
                Dim angleText As String = mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowXFormOut, _
                                   Visio.VisCellIndices.visXFormAngle).ResultStr("")

                ' ResultStr("") returns the angle with its unit text. The last four characters are
                ' cut off and the rest is rounded to a whole number, so "30 deg" gives 30. The
                ' setter takes degrees as well and writes them in internal units (radians)
                ' through ResultIUForce.
                Return CInt(Left(angleText, angleText.Length - 4))

            End Get

            Set(ByVal value As Double)
                mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                             Visio.VisRowIndices.visRowXFormOut, _
                                             Visio.VisCellIndices.visXFormAngle).ResultIUForce() = value * Math.PI / 180
            End Set
        End Property

#End Region

#End Region

    End Class

End Namespace
