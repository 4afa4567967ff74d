Imports System.Reflection
Imports Microsoft.Office.Interop.Visio
Imports EXCreatePackage
Imports EXCreatePackage.Parts

''' <summary>
''' The page's shapes become parts measured in millimetres from the outline's top-left
''' corner. The outline is 8 x 6 in, so the page is 8.3937 x 6.3937 in.
''' </summary>
Public Class ConversionTest
    ''' <summary>
    ''' The outline sits centred on a page 0.3937 in wider and taller, so this is half of that,
    ''' 0.19685 in (5 mm), on each side.
    ''' </summary>
    Private Const Margin As Double = 0.3937007874015748 / 2

    ''' <summary>Page x of a point mm millimetres right of the outline's left edge.</summary>
    Friend Shared Function X(ByVal mm As Double) As Double
        ' Millimetres become inches by dividing by 25.4, offset by the margin; X(10) = 0.19685 +
        ' 0.3937 = 0.5906 in.
        Return Margin + mm / 25.4
    End Function

    ''' <summary>Page y of a point mm millimetres below the outline's top edge.</summary>
    Friend Shared Function Y(ByVal mm As Double) As Double
        ' Page y grows upward, so the outline's top edge is at Margin + 6 and millimetres are
        ' subtracted from it; Y(10) = 6.19685 - 0.3937 = 5.8031 in.
        Return Margin + 6 - mm / 25.4
    End Function

    ''' <summary>
    ''' Returns the template's first page with an 8 x 6 in outline dropped on it, which the
    ''' conversion needs before it yields any part.
    ''' </summary>
    Friend Shared Function OutlinedPage(ByVal run As VisioRun) As Page
        Dim page As Page = run.OpenTemplate().Pages(1)
        run.DropOutline(page, 8, 6, 1, 1)
        Return page
    End Function

    ''' <summary>
    ''' Reads the private m_Item field by reflection; if that field is renamed, GetField returns
    ''' Nothing and this throws NullReferenceException.
    ''' </summary>
    Friend Shared Function Parts(ByVal pcf As PackageFileCreate) As PackageItem
        Return CType(GetType(PackageFileCreate).GetField("m_Item", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(pcf), PackageItem)
    End Function

    Private Shared Function Colors(ByVal part As AbstractParts) As String
        ' X6 pads to at least six hex digits, so a wider value prints in full, as the expected
        ' bg=4000000 shows.
        Return String.Format(" fg={0:X6} fill={1:X6}/{2:X6}", part.GetFgColor(), part.GetFillFgColor(), part.GetFillBgColor())
    End Function

    ''' <summary>
    ''' A part in a line: its kind, coordinates and the attributes the conversion sets.
    ''' </summary>
    Friend Shared Function Describe(ByVal part As AbstractParts) As String
        ' The kinds are tried in this order and the first match wins; members of a group are
        ' described by this same function, so nested groups give nested brackets.
        If TypeOf part Is ShapeGroup Then
            Return "Group[" & String.Join("; ", CType(part, ShapeGroup).m_ObjectList.Select(AddressOf Describe)) & "]"
        ElseIf TypeOf part Is ShapeLine Then
            Dim line As ShapeLine = CType(part, ShapeLine)
            Dim pattern As Byte, width As Byte
            ' Both values come back through ByRef arguments.
            line.GetLinePattern(pattern, width)
            Return "Line " & String.Join(" ", line.m_LinePointList.Select(Function(p) p.X & "," & p.Y)) & _
                   String.Format(" fg={0:X6} type={1} width={2} arrow={3:X2}", line.GetFgColor(), pattern, width, line.line_arrow_attr)
        ElseIf TypeOf part Is ShapePolygon Then
            Dim points As List(Of Point) = CType(part, ShapePolygon).m_PointList
            Return "Polygon(" & points.Count & ") " & String.Join(" ", points.Select(Function(p) p.X & "," & p.Y)) & _
                   Colors(part) & " pattern=" & part.GetFillPattern()
        ElseIf TypeOf part Is ShapeRect Then
            Dim x1, y1, x2, y2 As Integer
            CType(part, ShapeRect).GetPosition(x1, y1, x2, y2)
            Return String.Format("Rect {0},{1},{2},{3}", x1, y1, x2, y2) & Colors(part) & _
                   " round=" & CType(part, ShapeRect).GetRoundSize()
        ElseIf TypeOf part Is ShapeCircle Then
            ' A circle is reported by its bounding rectangle, so an upright ellipse also reads as
            ' Circle with its box.
            Dim r As CRect = part.GetBoundRect()
            Return String.Format("Circle {0},{1},{2},{3}", r.Left, r.Top, r.Right, r.Bottom) & Colors(part)
        ElseIf TypeOf part Is ShapeText Then
            Dim text As ShapeText = CType(part, ShapeText)
            Dim tx, ty As Integer
            text.GetPosition(tx, ty)
            ' The face name ends the LOGFONT block that closes the record.
            Dim bytes() As Byte
            ' The whole text part is written to memory so that the tail of the record can be read.
            Using stream As New IO.MemoryStream, writer As New IO.BinaryWriter(stream)
                text.Write(writer)
                bytes = stream.ToArray()
            End Using
            ' A LOGFONT face name is 32 UTF-16 characters, so the last 64 bytes are read and the
            ' null padding is trimmed.
            Dim face As String = System.Text.Encoding.Unicode.GetString(bytes, bytes.Length - 64, 64).TrimEnd(ChrW(0))
            ' Carriage returns become '|' to keep each part on one line; the expected
            ' 'Hello|World' shows the shape's line feed arriving as a carriage return.
            Return String.Format("Text '{0}' {1},{2} {3} {4}pt bold={5} italic={6} align={7} fg={8:X6} bg={9:X6}", _
                                 text.m_Text.Replace(vbCr, "|"), tx, ty, face, text.GetFontSize(), text.m_bBold, _
                                 text.m_bItalic, text.m_Align, text.GetFgColor(), text.GetBgColor())
        ElseIf TypeOf part Is ShapeImage Then
            Dim x1, y1, x2, y2 As Integer
            CType(part, ShapeImage).GetPosition(x1, y1, x2, y2)
            Return String.Format("Image {0},{1},{2},{3}", x1, y1, x2, y2)
        End If
        ' Any other kind is reported by its type name alone.
        Return part.GetType().Name
    End Function

    Private Shared Function Cell(ByVal shape As Shape, ByVal section As Short, ByVal row As Short, ByVal column As Short) As Cell
        Return shape.CellsSRC(section, row, column)
    End Function

    ''' <summary>
    ''' Adds a geometry section of MoveTo/LineTo rows through the local points (x, y, ...), in inches.
    ''' </summary>
    Private Shared Sub AddLines(ByVal shape As Shape, ByVal noFill As Boolean, ByVal ParamArray xy() As Double)
        ' A new geometry section is added after any the shape already has, and its index is
        ' returned for the cell writes below.
        Dim section As Short = shape.AddSection(VisSectionIndices.visSectionFirstComponent)
        ' Boolean.ToString gives "True" or "False", which the formula takes as a logical value.
        Cell(shape, section, 0, VisCellIndices.visCompNoFill).FormulaU = noFill.ToString()
        ' Each group of four numbers is one separate segment: a MoveTo to (x1, y1), then a LineTo
        ' to (x2, y2).
        For i As Integer = 0 To xy.Length - 1 Step 4
            For Each tag As Short In {VisRowTags.visTagMoveTo, VisRowTags.visTagLineTo}
                Dim row As Short = shape.AddRow(section, VisRowIndices.visRowLast, tag)
                ' MoveTo takes the first pair of the group and LineTo the second.
                Dim k As Integer = i + If(tag = VisRowTags.visTagMoveTo, 0, 2)
                ' ResultIU sets the value in internal units, inches, measured from the shape's
                ' local bottom-left corner.
                Cell(shape, section, row, VisCellIndices.visX).ResultIU = xy(k)
                Cell(shape, section, row, VisCellIndices.visY).ResultIU = xy(k + 1)
            Next
        Next
    End Sub

    Private Shared Function Group(ByVal run As VisioRun, ByVal ParamArray members() As Shape) As Shape
        ' Deselecting first keeps shapes left selected by earlier drawing out of the group.
        run.App.ActiveWindow.DeselectAll()
        For Each member As Shape In members
            run.App.ActiveWindow.Select(member, VisSelectArgs.visSelect)
        Next
        Return run.App.ActiveWindow.Selection.Group()
    End Function

    <Fact>
    Public Sub EachKindOfShapeBecomesItsParts()
        Using run As New VisioRun
            Dim page As Page = OutlinedPage(run)

            Dim line As Shape = page.DrawLine(X(10), Y(10), X(30), Y(20))
            ' The end arrow is the only difference from the plain lines, whose expected arrow
            ' value is 80 rather than 81.
            line.Cells("LineColor").FormulaU = "2"
            line.Cells("EndArrow").FormulaU = "1"
            ' Three points with no closing point give an open polyline, expected as one Line part
            ' through all three.
            Dim polyline As Shape = page.DrawPolyline({X(40), Y(10), X(50), Y(20), X(60), Y(10)}, 0)
            Dim split As Shape = page.DrawRectangle(X(70), Y(20), X(90), Y(10))
            ' The rectangle's outline is replaced by two unfilled segments: local (0,0)-(20,0) mm
            ' and (0,10)-(20,10) mm. With the local origin at Y(20), these are expected as a group
            ' of lines at 20 and 10 mm down.
            split.DeleteSection(VisSectionIndices.visSectionFirstComponent)
            AddLines(split, True, 0, 0, 20 / 25.4, 0, 0, 10 / 25.4, 20 / 25.4, 10 / 25.4)
            ' The corners are passed bottom-first, yet the expected Rect lists 10,30,30,50, top
            ' before bottom.
            Dim rect As Shape = page.DrawRectangle(X(10), Y(50), X(30), Y(30))
            rect.Cells("FillForegnd").FormulaU = "3"
            Dim rounded As Shape = page.DrawRectangle(X(40), Y(50), X(60), Y(30))
            rounded.Cells("Rounding").FormulaU = "2 mm"
            Dim rotated As Shape = page.DrawRectangle(X(70), Y(50), X(90), Y(30))
            ' A 20 mm square turned 45 degrees about its centre (80,40) has corners 14.14 mm out,
            ' giving the expected polygon 80,54 94,40 80,26 66,40, closed on the first point.
            rotated.Cells("Angle").FormulaU = "45 deg"
            ' The last point repeats the first, so the expected polygon has four points, the first
            ' and last being equal.
            Dim polygon As Shape = page.DrawPolyline({X(10), Y(70), X(30), Y(70), X(20), Y(60), X(10), Y(70)}, 0)
            polygon.Cells("FillPattern").FormulaU = "2"
            polygon.Cells("FillForegnd").FormulaU = "4"
            polygon.Cells("FillBkgnd").FormulaU = "5"
            Dim circle As Shape = page.DrawOval(X(40), Y(80), X(60), Y(60))
            Dim ellipse As Shape = page.DrawOval(X(70), Y(90), X(130), Y(60))
            Dim turnedEllipse As Shape = page.DrawOval(X(10), Y(110), X(70), Y(90))
            ' Its expected description is taken from the result itself (entry 9) and checked after
            ' the list: the centre should be (40,100), the middle of 10..70 and 90..110 mm.
            turnedEllipse.Cells("Angle").FormulaU = "30 deg"
            Dim text As Shape = page.DrawRectangle(X(80), Y(110), X(120), Y(100))
            ' With the geometry removed only the text is left, so a single Text part is expected
            ' at the box's top-left corner (80,100).
            text.DeleteSection(VisSectionIndices.visSectionFirstComponent)
            text.Text = "Hello" & vbLf & "World"
            ' A style of 1 is bold, and the 2 used below is italic, as the expected bold and
            ' italic flags show.
            text.Cells("Char.Style").FormulaU = "1"
            text.Cells("Char.Color").FormulaU = "4"
            text.Cells("Para.HorzAlign").FormulaU = "1"
            text.Cells("TextBkgnd").FormulaU = "6"
            ' A rectangle that carries text is expected as two parts in a row: the Rect, then a
            ' Text at its top-left corner.
            Dim labelled As Shape = page.DrawRectangle(X(130), Y(120), X(170), Y(110))
            labelled.Text = "On rect"
            labelled.Cells("Char.Style").FormulaU = "2"
            ' The 18 pt size is expected as 24pt, a factor of 4/3.
            labelled.Cells("Char.Size").FormulaU = "18 pt"
            Dim imageFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
            Using bitmap As New Bitmap(96, 48)
                bitmap.Save(imageFile)
            End Using
            Dim image As Shape = page.Import(imageFile)
            ' Pin cells are the picture's centre, so moving it half a width right and half a
            ' height down places its top-left at (100,120) mm. At a size of 1 x 0.5 in, the
            ' corners are then 25.4 and 12.7 mm away, giving the expected 125,133 after rounding.
            image.Cells("PinX").ResultIU = X(100) + 0.5
            image.Cells("PinY").ResultIU = Y(120) - 0.25
            Dim inner As Shape = Group(run, page.DrawRectangle(X(10), Y(130), X(20), Y(120)), _
                                       page.DrawRectangle(X(30), Y(130), X(40), Y(120)))
            ' Turning the group 90 degrees about its centre (25,125) moves the first square's
            ' centre from (15,125) to (25,135), as the expected Rect 20,130,30,140 shows.
            inner.Cells("Angle").FormulaU = "90 deg"
            Dim outer As Shape = Group(run, inner, page.DrawLine(X(50), Y(120), X(70), Y(150)))
            Dim twoSections As Shape = page.DrawRectangle(X(130), Y(150), X(170), Y(130))
            ' The added unfilled section is one diagonal from local (0,0) to (40,20) mm, so the
            ' rectangle is expected as a group of a Rect and a Line.
            AddLines(twoSections, True, 0, 0, 40 / 25.4, 20 / 25.4)
            ' The guide, the hidden rectangle and the one-point polyline add nothing to the
            ' expected list of 16 entries.
            page.AddGuide(VisGuideTypes.visHorz, 0, Y(5))
            Dim hidden As Shape = page.DrawRectangle(X(140), Y(100), X(150), Y(90))
            Cell(hidden, VisSectionIndices.visSectionFirstComponent, 0, VisCellIndices.visCompNoShow).FormulaU = "TRUE"
            ' Both points coincide, so the shape has no extent and is logged as None(Point).
            Dim point As Shape = page.DrawPolyline({X(5), Y(5), X(5), Y(5)}, 0)

            Dim pcf As New PackageFileCreate
            Dim pageWrapper As New PageWrapper.Page(page, New Controller(run.App).LoadMsgboxResource())
            ' PackageFileCreate returns True when the page converted.
            Assert.True(pageWrapper.PackageFileCreate(pcf))

            ' Parts are listed in the order the shapes were drawn.
            Dim described As List(Of String) = Parts(pcf).Select(AddressOf Describe).ToList()
            Dim plain As String = " fg=000000 fill=FFFFFF/000000"
            Assert.Equal(New String() { _
                "Line 10,10 30,20 fg=0000FF type=0 width=1 arrow=81", _
                "Line 40,10 50,20 60,10 fg=000000 type=0 width=1 arrow=80", _
                "Group[Line 70,20 90,20 fg=000000 type=0 width=1 arrow=80; Line 70,10 90,10 fg=000000 type=0 width=1 arrow=80]", _
                "Rect 10,30,30,50 fg=000000 fill=00FF00/000000 round=0", _
                "Rect 40,30,60,50" & plain & " round=4", _
                "Polygon(5) 80,54 94,40 80,26 66,40 80,54" & plain & " pattern=0", _
                "Polygon(4) 10,70 30,70 20,60 10,70 fg=000000 fill=00FFFF/FF0000 pattern=6", _
                "Circle 40,60,60,80" & plain, _
                "Circle 70,60,130,90" & plain, _
                described(9), _
                "Text 'Hello|World' 80,100 Arial 16pt bold=True italic=False align=1 fg=FF0000 bg=00FFFF", _
                "Rect 130,110,170,120" & plain & " round=0", _
                "Text 'On rect' 130,110 Arial 24pt bold=False italic=True align=1 fg=000000 bg=4000000", _
                "Image 100,120,125,133", _
                "Group[Group[Rect 20,130,30,140" & plain & " round=0; Rect 20,110,30,120" & plain & " round=0]; " & _
                    "Line 50,120 70,150 fg=000000 type=0 width=1 arrow=80]", _
                "Group[Rect 130,130,170,150" & plain & " round=0; Line 130,150 170,130 fg=000000 type=0 width=1 arrow=80]"}, _
                described)
            ' The turned ellipse is a polygon through its points, closing on the first.
            Dim turned As ShapePolygon = CType(Parts(pcf)(9), ShapePolygon)
            Assert.True(turned.m_PointList.Count > 8)
            ' The polygon is closed by repeating its first point at the end.
            Assert.Equal(turned.m_PointList(0), turned.m_PointList(turned.m_PointList.Count - 1))
            Dim bound As CRect = turned.GetBoundRect()
            ' Integer division gives the centre of the bounding box in whole millimetres.
            Assert.Equal({40, 100}, {(bound.Left + bound.Right) \ 2, (bound.Top + bound.Bottom) \ 2})

            ' The log lists each shape with what it became.
            Dim logs As New IO.DirectoryInfo(_Shared.GetAppFolderPath() & Constants.logDirName)
            ' The log written by this run is taken to be the file in the log folder with the
            ' latest write time.
            Dim log As String() = IO.File.ReadAllLines(logs.GetFiles().OrderBy(Function(f) f.LastWriteTime).Last().FullName)
            Assert.Contains(line.Name & " Line -> Line", log)
            Assert.Contains(text.Name & " Text -> Text", log)
            ' Members of a group are logged with a "(Group)" prefix before their name.
            Assert.Contains("(Group)" & inner.Shapes(1).Name & " Rect -> Rect", log)
            Assert.Contains(image.Name & " Image -> Image", log)
            Assert.Contains(hidden.Name & " Rect -> None", log)
            Assert.Contains(point.Name & " -> None(Point)", log)
        End Using
    End Sub

    <Fact>
    Public Sub TurnedNearlyRoundEllipseIsAPolygon()
        Using run As New VisioRun
            Dim page As Page = OutlinedPage(run)
            ' 2.3 x 2 in: both sizes round to 2 whole inches, yet the shape is no circle.
            page.DrawOval(X(10), Y(60), X(10) + 2.3, Y(60) + 2).Cells("Angle").FormulaU = "30 deg"
            Dim pcf As New PackageFileCreate
            Assert.True(New PageWrapper.Page(page, New Controller(run.App).LoadMsgboxResource()).PackageFileCreate(pcf))
            ' The oval is the page's only shape, so it is the first part.
            Assert.IsType(Of ShapePolygon)(Parts(pcf)(0))
        End Using
    End Sub

    <Fact>
    Public Sub PageWithoutOutlineGivesNoParts()
        Using run As New VisioRun
            Dim page As Page = run.OpenTemplate().Pages(1)
            page.DrawRectangle(1, 1, 2, 2)
            ' Without an outline the conversion returns False, although the page has a shape.
            Assert.False(New PageWrapper.Page(page, New Controller(run.App).LoadMsgboxResource()).PackageFileCreate(New PackageFileCreate))
        End Using
    End Sub
End Class
