' Converts the geometry of Visio shapes into drawing objects (lines, polygons, rectangles, circles
' and text) and adds them to a caller-supplied ShapeGroup. Each method wraps the shape in a style
' reader such as LineShape or RectShape and returns False without adding anything when the shape
' is invisible or has no paths. Otherwise it reads flat x,y point lists through ShapeAbstract,
' shifts them against x0_inch and y0_inch, scales them by 25.4 to integers, copies colours and
' patterns, adds the object and logs its kind. RectShapeMG, CircleShapeMG and EllipseShapeMG hand
' geometry they cannot express over to LineShapeMG or PolygonShapeMG, and LineShapeMG hands closed
' filled paths to PolygonShapeMG. Every method may set the shared outOfFrame flag to True when a
' checked coordinate leaves 0..dpiWidth or 0..dpiHeight; nothing here resets it.
Imports Digital.NorbeLio.ShapeWrapper
Imports EXCreatePackage.Parts
Imports EXCreatePackage
Imports Visio = Microsoft.Office.Interop.Visio
Namespace PageWrapper
  ''' <summary>
  ''' Relies on the base class for x0_inch, y0_inch, dpiWidth, dpiHeight, outOfFrame, log and the
  ''' LogNone helpers.
  ''' </summary>
  Friend Class NormalShapeMG : Inherits GroupShapeMG
    Public Sub New(ByVal page As Visio.Page, ByVal resource As GlobalizationWrapper.LoadXML)
      MyBase.New(page, resource)
    End Sub
    ''' <summary>
    ''' Returns True when a line is added or the path is handed to PolygonShapeMG, and False when
    ''' the shape is skipped.
    ''' </summary>
    Public Function LineShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape, ByVal geometryNumber As Integer, ByVal pathCount As Integer) As Boolean
      Dim ls As New LineShape(shape, geometryNumber)
      ' The shape is skipped only when the line is invisible (fully transparent or LinePattern 0)
      ' and FillColor also equals NoneColor. A shape with an invisible line but some other fill
      ' value still goes on.
      If (ls.LineTransparent = 100 Or ls.LinePattern = 0) And ls.FillColor = Constants.NoneColor Then
        LogNone()
        Return False
      End If
      ' This guard must run before GetShapePaths, because the indexing below needs at least the
      ' first two points.
      If shape.Paths.Count < 1 Then
        LogNoneInvalidPath()
        Return False
      End If
      ' lspath is a flat list x0,y0,x1,y1,...; indices 0-3 seed the line and later pairs extend
      ' it.
      Dim lspath As ArrayList = ShapeAbstract.GetShapePaths(shape, pathCount)
      ' A path whose start and end points match, and that has a FillColor other than NoneColor, is
      ' drawn as a polygon. Any other path stays an open polyline.
      If ShapeAbstract.StartEndPointMatch(shape, geometryNumber) And (Not ls.FillColor = Constants.NoneColor) Then
        Return PolygonShapeMG(obj, shape, geometryNumber, pathCount)
      Else
        ' Assigning the Double to an Integer rounds half to even, and Y is flipped against
        ' y0_inch. Example: lspath(0)=2.0 and x0_inch=0.5 give (1.5)*25.4=38.1, so 38;
        ' lspath(1)=1.0 and y0_inch=11 give 10*25.4=254.
        Dim posX As Integer = (CDbl(lspath(0)) - x0_inch) * 25.4
        Dim posY As Integer = (y0_inch - CDbl(lspath(1))) * 25.4
        Dim posX2 As Integer = (CDbl(lspath(2)) - x0_inch) * 25.4
        Dim posY2 As Integer = (y0_inch - CDbl(lspath(3))) * 25.4
        Dim line As New ShapeLine(posX, posY, posX2, posY2)

        ' The first point is checked here, before the loop below reuses posX and posY.
        If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) Then outOfFrame = True
        ' With six entries the loop runs once, for i=4, and appends the third point (indices 4 and
        ' 5).
        If lspath.Count > 4 Then
          For i As Integer = 4 To lspath.Count - 1 Step 2
            posX = (CDbl(lspath(i)) - x0_inch) * 25.4
            posY = (y0_inch - CDbl(lspath(i + 1))) * 25.4
            line.AddPosition(posX, posY)
          Next
        End If
        line.SetFgColor(ls.LineColor)
        line.SetLinePattern(CType(ls.LinePatternProEX, Byte), CType(ls.LineWeightProEX, Byte))
        line.SetArrowType(ls.LineBeginEndArrowProEX, ls.LineArrowTypeProEX)
        obj.AddObject(line)
        log.logging("Line")
        log.loggingEnd()
        ' After the loop posX and posY hold the last point, or still the first point when there
        ' were only two; posX2 and posY2 are the second point. Intermediate points are not
        ' checked.
        If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) _
           Or (posX2 < 0 Or dpiWidth < posX2) Or (posY2 < 0 Or dpiHeight < posY2) Then
          outOfFrame = True
        End If
        Return True
      End If
    End Function
#Region "DivideLineGroup"
    ''' <summary>
    ''' Splits one geometry into sub-paths and builds a line or polygon for each, collecting them in
    ''' a new group that is added to obj as a single object.
    ''' </summary>
    Public Function DivideLineShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape, ByVal geometryNumber As Integer, ByVal pathCount As Integer) As Boolean
      Dim dgroup As New ShapeGroup
      Dim dls As New LineShape(shape, geometryNumber)
      ' The type list is read before the path check, so this runs even for shapes that are then
      ' rejected.
      Dim lstypeList As ArrayList = ShapeAbstract.GetGeometryTypeList(shape, geometryNumber)
      ' Unlike LineShapeMG, the path count is tested before visibility, so a shape with no paths
      ' logs the invalid-path message even if it is also invisible.
      If shape.Paths.Count < 1 Then
        LogNoneInvalidPath()
        Return False
      End If
      Dim linepath As ArrayList = ShapeAbstract.GetShapePaths(shape, pathCount)
      If (dls.LineTransparent = 100 Or dls.LinePattern = 0) And dls.FillColor = Constants.NoneColor Then
        LogNone()
        Return False
      End If
      ' Each entry is a string of the form "name=start,end", where start and end are indices into
      ' linepath.
      Dim divlstypeList As ArrayList = ShapeAbstract.GetGeometryDivTypeList(lstypeList)
      Dim posX As Integer
      Dim posY As Integer
      Dim posX2 As Integer
      Dim posY2 As Integer
      For i As Integer = 0 To divlstypeList.Count - 1
        ' nts(1) is the "start,end" part. ints(0) is the index of the sub-path's first X, and
        ' ints(1) is used as the last X index to read.
        Dim nts() As String = Split(CType(divlstypeList(i), String), "=")
        Dim ints() As String = Split(nts(1), ",")
        If ShapeAbstract.DivideStartEndPointMatch(ints, linepath) And (Not dls.FillColor = Constants.NoneColor) Then
          DividePolygonShapeMG(dgroup, shape, geometryNumber, pathCount, ints, linepath)
        Else

          ' Same conversion as LineShapeMG, but offset by the sub-path's start index instead of 0.
          posX = (CDbl(linepath(CInt(ints(0)))) - x0_inch) * 25.4
          posY = (y0_inch - CDbl(linepath(CInt(ints(0)) + 1))) * 25.4
          posX2 = (CDbl(linepath(CInt(ints(0)) + 2)) - x0_inch) * 25.4
          posY2 = (y0_inch - CDbl(linepath(CInt(ints(0)) + 3))) * 25.4
          Dim line As New ShapeLine(posX, posY, posX2, posY2)

          ' The first point is checked here, before the loop below reuses posX and posY.
          If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) Then outOfFrame = True
          ' Example: ints = "0,8" builds the segment from indices 0-3, then the loop appends the
          ' pairs at 4, 6 and 8. The loop includes j = ints(1), so linepath(ints(1)+1) must exist.
          If CInt(ints(0)) + 4 < CInt(ints(1)) Then
            For j As Integer = CInt(ints(0)) + 4 To CInt(ints(1)) Step 2
              posX = (CDbl(linepath(j)) - x0_inch) * 25.4
              posY = (y0_inch - CDbl(linepath(j + 1))) * 25.4
              line.AddPosition(posX, posY)
            Next
          End If
          ' Then its second point and its last point, so that every segment is checked.
          If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) _
             Or (posX2 < 0 Or dpiWidth < posX2) Or (posY2 < 0 Or dpiHeight < posY2) Then outOfFrame = True
          line.SetFgColor(dls.LineColor)
          line.SetLinePattern(CType(dls.LinePatternProEX, Byte), CType(dls.LineWeightProEX, Byte))
          line.SetArrowType(dls.LineBeginEndArrowProEX, dls.LineArrowTypeProEX)
          dgroup.AddObject(line)

        End If
      Next
      ' The group is added, and "Line" is logged once, however many lines or polygons it holds,
      ' even when none were created.
      obj.AddObject(dgroup)
      log.logging("Line")
      log.loggingEnd()
      Return True
    End Function

    ''' <summary>
    ''' Builds one polygon from the slice of linepaths that begins at pathNum(0), using the same
    ''' index scheme as DivideLineShapeMG, and adds it to obj, which is the group built by that
    ''' caller.
    ''' </summary>
    Public Function DividePolygonShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape, ByVal geometryNumber As Integer, ByVal pathCount As Integer, ByVal pathNum() As String, ByVal linepaths As ArrayList) As Boolean
      Dim dps As New PolygonShape(shape, geometryNumber)

      ' A polygon needs three points, so indices start through start+5 are read before the extra
      ' vertices.
      Dim posX As Integer = (CDbl(linepaths(CInt(pathNum(0)))) - x0_inch) * 25.4
      Dim posY As Integer = (y0_inch - CDbl(linepaths(CInt(pathNum(0)) + 1))) * 25.4
      Dim posX2 As Integer = (CDbl(linepaths(CInt(pathNum(0)) + 2)) - x0_inch) * 25.4
      Dim posY2 As Integer = (y0_inch - CDbl(linepaths(CInt(pathNum(0)) + 3))) * 25.4
      Dim posX3 As Integer = (CDbl(linepaths(CInt(pathNum(0)) + 4)) - x0_inch) * 25.4
      Dim posY3 As Integer = (y0_inch - CDbl(linepaths(CInt(pathNum(0)) + 5))) * 25.4
      Dim polygon As New ShapePolygon(posX, posY, posX2, posY2, posX3, posY3)

      ' The first point is checked here, before the loop below reuses posX and posY.
      If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) Then outOfFrame = True
      ' Example: pathNum = "0,10" seeds vertices from 0-5, then adds the pairs at 6, 8 and 10.
      If CInt(pathNum(0)) + 6 < CInt(pathNum(1)) Then
        For i As Integer = CInt(pathNum(0)) + 6 To CInt(pathNum(1)) Step 2
          posX = (CDbl(linepaths(i)) - x0_inch) * 25.4
          posY = (y0_inch - CDbl(linepaths(i + 1))) * 25.4
          polygon.AddPosition(posX, posY)
        Next
      End If
      polygon.SetFgColor(dps.LineColor)
      polygon.SetLinePattern(CType(dps.LinePatternProEX, Byte), CType(dps.LineWeightProEX, Byte))
      polygon.SetFillFgColor(dps.FillColor)
      polygon.SetFillBgColor(dps.FillPatternColor)
      ' The fill pattern is applied only when FillPatternProEX is positive, so 0 or a negative
      ' value leaves ShapePolygon's default.
      If dps.FillPatternProEX > 0 Then
        polygon.SetFillPattern(CType(dps.FillPatternProEX, UInteger))
      End If
      obj.AddObject(polygon)
      log.logging("Polygon")
      log.loggingEnd()
      ' posX and posY are the last vertex here, and the second and third vertices are checked
      ' explicitly.
      If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) _
         Or (posX2 < 0 Or dpiWidth < posX2) Or (posY2 < 0 Or dpiHeight < posY2) _
         Or (posX3 < 0 Or dpiWidth < posX3) Or (posY3 < 0 Or dpiHeight < posY3) Then
        outOfFrame = True
      End If
      Return True
    End Function
#End Region
    ''' <summary>
    ''' Builds an axis-aligned rectangle from two corner points. Returns False when the shape is
    ''' fully transparent or has no paths.
    ''' </summary>
    Public Function RectShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape, ByVal geometryNumber As Integer, ByVal pathCount As Integer) As Boolean
      Dim rectS As New RectShape(shape, geometryNumber)
      If rectS.IsAllTransparent() Then
        LogNone()
        Return False
      End If
      ' Mod binds tighter than = and Not applies last, so this is true when Angle is not a
      ' multiple of 90. An Angle of 45 goes to LineShapeMG; 0, 90 and 180 stay rectangles.
      If (Not rectS.Angle = 0) AndAlso (Not rectS.Angle Mod 90 = 0) Then
        Return LineShapeMG(obj, shape, geometryNumber, pathCount)
      End If
      If shape.Paths.Count < 1 Then
        LogNoneInvalidPath()
        Return False
      End If
      ' GetSquarePath reduces the path to a list whose first four entries are treated as two
      ' corner points.
      Dim rtpath As ArrayList = rectS.GetSquarePath(ShapeAbstract.GetShapePaths(shape, pathCount))
      Dim posX As Integer = (CDbl(rtpath(0)) - x0_inch) * 25.4
      Dim posY As Integer = (y0_inch - CDbl(rtpath(1))) * 25.4
      Dim posX2 As Integer = (CDbl(rtpath(2)) - x0_inch) * 25.4
      Dim posY2 As Integer = (y0_inch - CDbl(rtpath(3))) * 25.4
      Dim rect As New ShapeRect(posX, posY, posX2, posY2)
      rect.SetFgColor(rectS.LineColor)
      rect.SetLinePattern(CType(rectS.LinePatternProEX, Byte), CType(rectS.LineWeightProEX, Byte))
      rect.SetFillFgColor(rectS.FillColor)
      rect.SetFillBgColor(rectS.FillPatternColor)
      If rectS.FillPatternProEX > 0 Then
        rect.SetFillPattern(CType(rectS.FillPatternProEX, UInteger))
      End If
      ' Round type 1 is always set, and the corner size comes from LineRoundingProEX narrowed to
      ' Short.
      rect.SetRoundType(1)
      rect.SetRoundSize(CType(rectS.LineRoundingProEX, Short))
      obj.AddObject(rect)
      log.logging("Rect")
      log.loggingEnd()
      If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) _
         Or (posX2 < 0 Or dpiWidth < posX2) Or (posY2 < 0 Or dpiHeight < posY2) Then
        outOfFrame = True
      End If
      Return True
    End Function

    ''' <summary>
    ''' Converts a circle shape into a ShapeCircle spanned by two corner points, falling back to
    ''' path-based objects when the wrapper reports invalid geometry.
    ''' </summary>
    Public Function CircleShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape, ByVal geometryNumber As Integer, ByVal pathCount As Integer) As Boolean
      Dim cirS As New CircleShape(shape, geometryNumber)
      If cirS.IsAllTransparent() Then
        LogNone()
        Return False
      End If
      ' Invalid geometry falls back to a path-based object. It becomes a line when FillColor
      ' equals NoneColor and a polygon otherwise.
      If cirS.invalidGeometry() Then
        If cirS.FillColor = Constants.NoneColor Then
          Return LineShapeMG(obj, shape, geometryNumber, pathCount)
        Else
          Return PolygonShapeMG(obj, shape, geometryNumber, pathCount)
        End If
      End If
      ' The fallback above runs before this check, so LineShapeMG or PolygonShapeMG makes its own
      ' path checks.
      If shape.Paths.Count < 1 Then
        LogNoneInvalidPath()
        Return False
      End If
      ' Only the first two points of the square path are used, as the box that ShapeCircle spans.
      Dim cpath As ArrayList = cirS.GetSquarePath(ShapeAbstract.GetShapePaths(shape, pathCount))
      Dim posX As Integer = (CDbl(cpath(0)) - x0_inch) * 25.4
      Dim posY As Integer = (y0_inch - CDbl(cpath(1))) * 25.4
      Dim posX2 As Integer = (CDbl(cpath(2)) - x0_inch) * 25.4
      Dim posY2 As Integer = (y0_inch - CDbl(cpath(3))) * 25.4
      Dim circle As New ShapeCircle(posX, posY, posX2, posY2)
      circle.SetFgColor(cirS.LineColor)
      circle.SetLinePattern(CType(cirS.LinePatternProEX, Byte), CType(cirS.LineWeightProEX, Byte))
      circle.SetFillFgColor(cirS.FillColor)
      circle.SetFillBgColor(cirS.FillPatternColor)
      If cirS.FillPatternProEX > 0 Then
        circle.SetFillPattern(CType(cirS.FillPatternProEX, UInteger))
      End If
      obj.AddObject(circle)
      log.logging("Circle")
      log.loggingEnd()
      If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) _
         Or (posX2 < 0 Or dpiWidth < posX2) Or (posY2 < 0 Or dpiHeight < posY2) Then
        outOfFrame = True
      End If
      Return True
    End Function

    ''' <summary>
    ''' Handles ellipses the same way as circles, but also needs Angle to be a multiple of 90,
    ''' because the output is a ShapeCircle spanned by two corner points with no rotation.
    ''' </summary>
    Public Function EllipseShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape, ByVal geometryNumber As Integer, ByVal pathCount As Integer) As Boolean
      Dim ellipseS As New EllipseShape(shape, geometryNumber)
      If ellipseS.IsAllTransparent() Then
        LogNone()
        Return False
      End If
      If ellipseS.invalidGeometry() Then
        If ellipseS.FillColor = Constants.NoneColor Then
          Return LineShapeMG(obj, shape, geometryNumber, pathCount)
        Else
          Return PolygonShapeMG(obj, shape, geometryNumber, pathCount)
        End If
      End If
      ' A rotated ellipse becomes a line when FillColor equals NoneColor and a polygon otherwise,
      ' as in the invalid-geometry case above.
      If (Not ellipseS.Angle Mod 90 = 0) And ellipseS.FillColor = Constants.NoneColor Then
        Return LineShapeMG(obj, shape, geometryNumber, pathCount)
      End If
      If (Not ellipseS.Angle Mod 90 = 0) Then
        Return PolygonShapeMG(obj, shape, geometryNumber, pathCount)
      End If
      ' This check is reached only for valid, unrotated ellipses.
      If shape.Paths.Count < 1 Then
        LogNoneInvalidPath()
        Return False
      End If
      Dim cpath As ArrayList = ellipseS.GetSquarePath(ShapeAbstract.GetShapePaths(shape, pathCount))
      Dim posX As Integer = (CDbl(cpath(0)) - x0_inch) * 25.4
      Dim posY As Integer = (y0_inch - CDbl(cpath(1))) * 25.4
      Dim posX2 As Integer = (CDbl(cpath(2)) - x0_inch) * 25.4
      Dim posY2 As Integer = (y0_inch - CDbl(cpath(3))) * 25.4
      ' The ellipse is emitted as a ShapeCircle, and the two corners let its width and height
      ' differ.
      Dim cirS As New ShapeCircle(posX, posY, posX2, posY2)
      cirS.SetFgColor(ellipseS.LineColor)
      cirS.SetLinePattern(CType(ellipseS.LinePatternProEX, Byte), CType(ellipseS.LineWeightProEX, Byte))
      cirS.SetFillFgColor(ellipseS.FillColor)
      cirS.SetFillBgColor(ellipseS.FillPatternColor)
      If ellipseS.FillPatternProEX > 0 Then
        cirS.SetFillPattern(CType(ellipseS.FillPatternProEX, UInteger))
      End If
      obj.AddObject(cirS)
      log.logging("Circle")
      log.loggingEnd()
      If (posX < 0 Or dpiWidth < posX) Or (posY < 0 Or dpiHeight < posY) _
         Or (posX2 < 0 Or dpiWidth < posX2) Or (posY2 < 0 Or dpiHeight < posY2) Then
        outOfFrame = True
      End If
      Return True
    End Function

    ''' <summary>
    ''' Builds a polygon from at least three vertices, either from the raw geometry rows of rounded,
    ''' unrotated shapes or from GetShapePaths. Coordinates stay Double until the final scaling to
    ''' Integer.
    ''' </summary>
    Public Function PolygonShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape, ByVal geometryNumber As Integer, ByVal pathCount As Integer) As Boolean
      Dim ps As New PolygonShape(shape, geometryNumber)
      If ps.IsAllTransparent() Then
        LogNone()
        Return False
      End If
      Dim pstypeList As ArrayList = ShapeAbstract.GetGeometryTypeList(shape, geometryNumber)
      Dim polypath As ArrayList
      Dim posX As Double
      Dim posY As Double
      Dim posX2 As Double
      Dim posY2 As Double
      Dim posX3 As Double
      Dim posY3 As Double
      Dim locpx As Double
      Dim locpy As Double
      ' The raw-row branch is used only when LineRounding is positive, Angle is 0 and the first
      ' row is a MoveTo. The shift applied below has no rotation term, so it is valid only for
      ' unrotated shapes.
      If (ps.LineRounding > 0) And
         ps.Angle = 0 And
         pstypeList(0) = Visio.VisRowTags.visTagMoveTo Then
        polypath = New ArrayList
        ' locpx and locpy place the shape's local origin in the same flipped frame that the other
        ' branch uses. Example: PinX=3, LocPinX=1 and x0_inch=0 give locpx=2, so a local x of 0.5
        ' becomes 2.5, then 63.5, which rounds half to even to 64.
        locpx = ps.PinX - ps.LocPinX - x0_inch
        locpy = y0_inch - (ps.PinY - ps.LocPinY + ps.Height)

        ' Each geometry index maps to its own section, counted from visSectionFirstComponent. This
        ' branch does not check shape.Paths.Count.
        Dim section As Short = Visio.VisSectionIndices.visSectionFirstComponent + geometryNumber
        Dim rowCount As Integer = shape.RowCount(section)
        ' Rows 1 to rowCount-1 are read, and each adds its X and Y cell results in internal units,
        ' keeping the same flat x,y layout as GetShapePaths.
        For i As Integer = 0 To rowCount - 2
          polypath.Add(shape.CellsSRC(section, CType(i + 1, Short), Visio.VisCellIndices.visX).ResultIU)
          polypath.Add(shape.CellsSRC(section, CType(i + 1, Short), Visio.VisCellIndices.visY).ResultIU)
        Next
        ' Height - (y - locpy) equals y0_inch - (PinY - LocPinY + y), which is the page Y flipped
        ' against y0_inch. That matches the other branch's formula.
        posX = polypath(0) + locpx
        posY = ps.Height - (polypath(1) - locpy)
        posX2 = polypath(2) + locpx
        posY2 = ps.Height - (polypath(3) - locpy)
        posX3 = polypath(4) + locpx
        posY3 = ps.Height - (polypath(5) - locpy)
      Else
        If shape.Paths.Count < 1 Then
          LogNoneInvalidPath()
          Return False
        End If
        ' The non-rounded branch uses the same shift-and-flip conversion as LineShapeMG.
        polypath = ShapeAbstract.GetShapePaths(shape, pathCount)
        posX = polypath(0) - x0_inch
        posY = y0_inch - polypath(1)
        posX2 = polypath(2) - x0_inch
        posY2 = y0_inch - polypath(3)
        posX3 = polypath(4) - x0_inch
        posY3 = y0_inch - polypath(5)
      End If
      ' Scaling happens only here, so both branches share a single Double-to-Integer rounding
      ' step.
      Dim pposX As Integer = (posX) * 25.4
      Dim pposY As Integer = (posY) * 25.4
      Dim pposX2 As Integer = (posX2) * 25.4
      Dim pposY2 As Integer = (posY2) * 25.4
      Dim pposX3 As Integer = (posX3) * 25.4
      Dim pposY3 As Integer = (posY3) * 25.4
      Dim polygon As New ShapePolygon(pposX, pposY, pposX2, pposY2, pposX3, pposY3)

      ' The first vertex is checked here, before the loop below reuses pposX and pposY.
      If (pposX < 0 Or dpiWidth < pposX) Or (pposY < 0 Or dpiHeight < pposY) Then outOfFrame = True
      ' Extra vertices from index 6 on are converted with the same branch rule as the first three,
      ' so both parts stay in one frame.
      If polypath.Count > 6 Then
        For i As Integer = 6 To polypath.Count - 1 Step 2
          If (ps.LineRounding > 0) And
             ps.Angle = 0 And
             pstypeList(0) = Visio.VisRowTags.visTagMoveTo Then
            pposX = (polypath(i) + locpx) * 25.4
            pposY = (ps.Height - (polypath(i + 1) - locpy)) * 25.4
          Else
            pposX = (polypath(i) - x0_inch) * 25.4
            pposY = (y0_inch - polypath(i + 1)) * 25.4
          End If
          polygon.AddPosition(pposX, pposY)
        Next
      End If
      polygon.SetFgColor(ps.LineColor)
      polygon.SetLinePattern(CType(ps.LinePatternProEX, Byte), CType(ps.LineWeightProEX, Byte))
      polygon.SetFillFgColor(ps.FillColor)
      polygon.SetFillBgColor(ps.FillPatternColor)
      If ps.FillPatternProEX > 0 Then
        polygon.SetFillPattern(CType(ps.FillPatternProEX, UInteger))
      End If
      ' The out-of-frame test after logging uses pposX and pposY, which by then hold the last
      ' vertex, together with the second and third vertices.
      obj.AddObject(polygon)
      log.logging("Polygon")
      log.loggingEnd()
      '判斷超出外框
      If (pposX < 0 Or dpiWidth < pposX) Or (pposY < 0 Or dpiHeight < pposY) _
         Or (pposX2 < 0 Or dpiWidth < pposX2) Or (pposY2 < 0 Or dpiHeight < pposY2) _
         Or (pposX3 < 0 Or dpiWidth < pposX3) Or (pposY3 < 0 Or dpiHeight < pposY3) Then
        outOfFrame = True
      End If
      Return True
    End Function

    ''' <summary>
    ''' Adds the shape's text as a ShapeText at one converted point. It returns False without
    ''' logging when the shape has no text.
    ''' </summary>
    Public Function TextShapeMG(ByVal obj As ShapeGroup, ByVal shape As Visio.Shape) As Boolean
      Dim tS As New textShape(shape)
      Dim txt As ShapeText
      If Not ShapeAbstract.IsText(shape) Then
        Return False
      End If
      ' This opens a log entry that LogNone, LogNoneInvalidPath or the "Text" line below then
      ' completes.
      log.logging("(Multi Geometry)" + shape.Name + " Text -> ")
      If tS.TextTransparent = 100 Then
        LogNone()
        Return False
      End If
      If shape.Paths.Count < 1 Then
        LogNoneInvalidPath()
        Return False
      End If
      ' Path 1 is always used, whatever geometry the caller is processing, and only the first
      ' point of the square path becomes the text position.
      Dim tpath As ArrayList = tS.GetSquarePath(ShapeAbstract.GetShapePaths(shape, 1))
      Dim posX As Integer = (CDbl(tpath(0)) - x0_inch) * 25.4
      Dim posY As Integer = (y0_inch - CDbl(tpath(1))) * 25.4
      ' No out-of-frame check is made for text, so outOfFrame is never changed here.
      txt = New ShapeText(posX, posY, tS.TextProEX, tS.TextFont, tS.TextPointsProEX, tS.TextLangID)
      txt.SetFgColor(tS.TextColor)
      txt.SetBgColor(tS.TextFillColor)
      txt.SetBold(tS.TextBold)
      txt.SetItalic(tS.TextItalic)
      txt.SetAlign(tS.TextHAlign)
      obj.AddObject(txt)
      log.logging("Text")
      log.loggingEnd()
      Return True
    End Function
  End Class
End Namespace
