' Converts the shapes of one Visio page into parts of a package object, measured against a frame
' shape found on the page. PackageFileCreate finds that frame and stores its corner in inches and
' its size in millimetres in inherited fields. It then resets the package, opens a log and passes
' the page's top-level shapes to CreatePackage. CreatePackage sends each shape by kind to a
' geometry converter and then a text converter. Groups recurse through CreateGroup with rotation
' angles summed down the nesting, and the MultiGeometry methods split shapes with several geometry
' sections per section. The log must be open before CreatePackage runs, since most branches write
' to it.
Imports EXCreatePackage
Imports EXCreatePackage.Parts
Imports EXCreatePackage.ExtensionMethods
Imports System.Windows.Forms
Imports Visio = Microsoft.Office.Interop.Visio
Namespace PageWrapper
''' <summary>
''' Relies on inherited state read or written across the methods below: mPage, mResource, log, the
''' frame fields x0_inch, y0_inch, dpiWidth and dpiHeight, and outOfFrame.
''' </summary>
Friend Class Page
    Inherits NormalShape

#Region "Constructor"
    Public Sub New(ByVal page As Visio.Page, ByVal resource As GlobalizationWrapper.LoadXML)
        MyBase.New(page, resource)
    End Sub
#End Region

    'base DPI shape of the page
    Public Function GetDPIShape(Optional ByVal ignoreShape As Visio.Shape = Nothing) As ShapeWrapper.DPIShape

        ' Only top-level shapes of the page are searched, and the first DPI-kind shape in page
        ' order wins. With several frames only the earliest counts, and Nothing comes back when
        ' none qualifies.
        For Each s As Visio.Shape In mPage.Shapes

            ' ignoreShape is matched by NameID rather than by reference, so a separate COM
            ' reference to the same shape is still skipped.
            If Not IsNothing(ignoreShape) AndAlso ignoreShape.NameID.Equals(s.NameID) Then
                Continue For
            End If

            If ShapeWrapper.ShapeAbstract.GetShapeKind(s) = ShapeWrapper.ShapeAbstract.ShapeKind.DPIShape Then
                Return New ShapeWrapper.DPIShape(s)
            End If
        Next

        Return Nothing

    End Function

    ' Function to use pack file
    Public Function PackageFileCreate(ByVal obj As EXCreatePackage.PackageFileCreate) As Boolean

        'base DPI shape
        Dim dpiShape As ShapeWrapper.DPIShape = Me.GetDPIShape()
        ' Without a DPI shape there is no frame to measure against, and nothing is converted.
        If IsNothing(dpiShape) Then
            ' Returns before ResetObject and before any log is opened, so obj keeps whatever it
            ' held before.
            Return False
        End If
        ' PinX minus LocPinX is the frame's left edge when the frame is not rotated.
        x0_inch = dpiShape.PinX - dpiShape.LocPinX
        ' Visio's y axis points up, so adding LocPinY to the pin gives the top edge of an
        ' unrotated frame; with x0_inch this is its top-left corner.
        y0_inch = dpiShape.PinY + dpiShape.LocPinY
        ' Inches times 25.4 gives millimetres, and CInt rounds to the nearest whole number with
        ' halves going to even. A width of 8.5 in gives 215.9 and stores 216.
        dpiWidth = CInt(dpiShape.Width * 25.4)
        dpiHeight = CInt(dpiShape.Height * 25.4)

        'Initial object for next stage job.
        obj.ResetObject()

        'Log Start
        _Shared.CreateDirectory(_Shared.GetAppFolderPath & Constants.logDirName)
        ' Each run writes a new log file, with a temporary name, in the folder created on the line
        ' above. It is disposed only after CreatePackage returns.
        log = New Logger(_Shared.GetAppFolderPath & Constants.logDirName & "\" & _Shared.GetTemporaryFileName("log"))


        'Create screen parts data
        Dim re As Boolean = Me.CreatePackage(obj, mPage.Shapes)


        'Log End
        log.Dispose()

        ' False means either no frame was found or the user cancelled the out-of-frame prompt.
        Return re

    End Function

    ''' <summary>
    ''' Converts each shape of the given collection into parts of obj. Afterwards, when outOfFrame
    ''' is set, it asks the user to confirm.
    ''' </summary>
    Public Function CreatePackage(ByVal obj As EXCreatePackage.PackageFileCreate, ByVal shapes As Visio.Shapes) As Boolean

        ' Shape Loop
        For Each s As Visio.Shape In shapes

            ' Guides are drawing aids and yield no part.
            If s.Type = Visio.VisShapeTypes.visTypeGuide Then
                Continue For
            End If

            Dim kind As ShapeWrapper.ShapeAbstract.ShapeKind = ShapeWrapper.ShapeAbstract.GetShapeKind(s)

            ' VB's And does not short-circuit, so GeometryCount is read for every shape. Any kind
            ' other than image or group with two or more geometry sections is split per section;
            ' for example, a RectShape with GeometryCount 2 goes to MultiGeometry and never
            ' reaches the Select below.
            If Not kind = ShapeWrapper.ShapeAbstract.ShapeKind.ImageShape And Not kind = ShapeWrapper.ShapeAbstract.ShapeKind.GroupShape And s.GeometryCount > 1 Then
                MultiGeometry(obj, s)
            Else

                Select Case kind

                    ' The frame itself produces no part.
                    Case ShapeWrapper.ShapeAbstract.ShapeKind.DPIShape

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.ImageShape

                        ' Each drawable kind runs its geometry converter first, then TextShape for
                        ' the same shape's text.
                        log.logging(s.Name & " Image -> ")
                        'Imageオブジェクト作成
                        ImageShape(obj, s)
                        'Textオブジェクト作成
                        TextShape(obj, s)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.DivideLineShape

                        log.logging(s.Name & " Line -> ")
                        DivideLineShape(obj, s)
                        'Textオブジェクト作成
                        TextShape(obj, s)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.LineShape

                        log.logging(s.Name & " Line -> ")
                        LineShape(obj, s)
                        'Textオブジェクト作成
                        TextShape(obj, s)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.CircleShape

                        log.logging(s.Name & " Circle -> ")
                        CircleShape(obj, s)
                        'Textオブジェクト作成
                        TextShape(obj, s)


                    ' Ellipses share the Circle log label but use their own converter.
                    Case ShapeWrapper.ShapeAbstract.ShapeKind.EllipseShape

                        log.logging(s.Name & " Circle -> ")
                        EllipseShape(obj, s)
                        'Textオブジェクト作成
                        TextShape(obj, s)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.RectShape

                        log.logging(s.Name & " Rect -> ")
                        RectShape(obj, s)
                        'Textオブジェクト作成
                        TextShape(obj, s)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.PolygonShape

                        log.logging(s.Name & " Polygon -> ")
                        PolygonShape(obj, s)
                        'Textオブジェクト作成
                        TextShape(obj, s)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.GroupShape

                        'Groupオブジェクト作成
                        Dim grp As New ShapeGroup
                        ' The wrapper supplies the group's own rotation, which becomes the
                        ' starting angle passed to its members.
                        Dim gs As New ShapeWrapper.GroupShape(s)


                        ' A group can hold geometry of its own besides its members. It is added
                        ' straight into grp, without a wrapper, before the members are converted.
                        If s.GeometryCount > 0 Then
                            MultiGeometryGroupTop(grp, s)
                        End If


                        CreateGroup(grp, s, gs.Angle)
                        ' Empty groups are dropped, so the package never receives a group without
                        ' content.
                        If grp.GetCount > 0 Then
                            obj.AddObject(grp)
                        End If

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.TextShape

                        ' Text-only shapes yield just their text part.
                        TextShape(obj, s)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.NA_Point
                        ' Point shapes are logged and closed in the log but produce nothing. Kinds
                        ' not listed in this Select are skipped without logging.
                        log.logging(s.Name & " -> None(Point)")
                        log.loggingEnd()

                End Select
            End If
            ' Lets the Windows Forms message loop run between shapes so the UI stays responsive on
            ' large pages.
            Application.DoEvents()
        Next

        If Me.outOfFrame Then
            ' Cancel turns the result into False, yet the parts already added to obj stay there.
            If MessageBox.Show(MyBase.mResource.Item("OutOfFrameConfirm"), Constants.ProductName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Cancel Then
                Return False
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Converts the members of group s into obj, a ShapeGroup rather than the package. It uses the
    ''' group-suffixed converters, each given angle, which is the summed rotation of all enclosing
    ''' groups. The group's own text is added last, after every member.
    ''' </summary>
    Public Function CreateGroup(ByVal obj As EXCreatePackage.Parts.ShapeGroup, ByVal s As Visio.Shape, ByVal angle As Double) As Boolean

        ' Shape Loop

        For Each mems As Visio.Shape In s.Shapes

            If mems.Type = Visio.VisShapeTypes.visTypeGuide Then
                Continue For
            End If

            Dim kind As ShapeWrapper.ShapeAbstract.ShapeKind = ShapeWrapper.ShapeAbstract.GetShapeKind(mems)

            ' Same split rule as CreatePackage. The per-section parts of a member are wrapped in
            ' their own sub-group by MultiGeometryGroup.
            If Not kind = ShapeWrapper.ShapeAbstract.ShapeKind.GroupShape And Not kind = ShapeWrapper.ShapeAbstract.ShapeKind.ImageShape And mems.GeometryCount > 1 Then
                MultiGeometryGroup(obj, mems, angle)
            Else

                Select Case ShapeWrapper.ShapeAbstract.GetShapeKind(mems)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.DPIShape

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.ImageShape

                        'Imageオブジェクト作成
                        log.logging("(Group)" & mems.Name & " Image -> ")
                        ImageShapeGroup(obj, mems, angle)
                        'Textオブジェクト作成
                        TextShapeGroup(obj, mems, angle)


                    Case ShapeWrapper.ShapeAbstract.ShapeKind.LineShape

                        log.logging("(Group)" & mems.Name & " Line -> ")
                        LineShapeGroup(obj, mems, angle)
                        'Textオブジェクト作成
                        TextShapeGroup(obj, mems, angle)


                    Case ShapeWrapper.ShapeAbstract.ShapeKind.DivideLineShape

                        log.logging("(Group)" & mems.Name & " Line -> ")
                        DivideLineShapeGroup(obj, mems, angle)
                        'Textオブジェクト作成
                        TextShapeGroup(obj, mems, angle)


                    Case ShapeWrapper.ShapeAbstract.ShapeKind.CircleShape

                        log.logging("(Group)" & mems.Name & " Circle -> ")
                        CircleShapeGroup(obj, mems, angle)
                        'Textオブジェクト作成
                        TextShapeGroup(obj, mems, angle)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.EllipseShape

                        log.logging("(Group)" & mems.Name & " Circle -> ")
                        EllipseShapeGroup(obj, mems, angle)
                        'Textオブジェクト作成
                        TextShapeGroup(obj, mems, angle)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.RectShape

                        log.logging("(Group)" & mems.Name & " Rect -> ")
                        RectShapeGroup(obj, mems, angle)
                        'Textオブジェクト作成
                        TextShapeGroup(obj, mems, angle)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.PolygonShape

                        log.logging("(Group)" & mems.Name & " Polygon -> ")
                        PolygonShapeGroup(obj, mems, angle)
                        'Textオブジェクト作成
                        TextShapeGroup(obj, mems, angle)


                    Case ShapeWrapper.ShapeAbstract.ShapeKind.GroupShape

                        Dim grp As New ShapeGroup
                        Dim gs As New ShapeWrapper.GroupShape(mems)
                        ' Angles add down the nesting: an outer group at 30 and an inner group at
                        ' 15 pass 45 to the inner group's members.
                        Dim childAngle As Double = angle + gs.Angle

                        'Groupオブジェクト作成
                        If mems.GeometryCount > 0 Then
                            ' Unlike the top level, a nested group's own geometry goes through
                            ' MultiGeometryGroup. It is wrapped in a sub-group inside grp and
                            ' rotated by childAngle.
                            MultiGeometryGroup(grp, mems, childAngle)
                        End If
                        CreateGroup(grp, mems, childAngle)
                        If grp.GetCount > 0 Then
                            obj.AddObject(grp)
                        End If
                    Case ShapeWrapper.ShapeAbstract.ShapeKind.TextShape

                        TextShapeGroup(obj, mems, angle)

                    Case ShapeWrapper.ShapeAbstract.ShapeKind.NA_Point
                        ' Logged without the (Group) prefix, unlike the other member branches.
                        log.logging(mems.Name & " -> None(Point)")
                        log.loggingEnd()

                End Select
            End If
            Application.DoEvents()
        Next

        'Textオブジェクト作成
        TextShapeGroupTop(obj, s, angle)

    End Function

    ''' <summary>
    ''' Splits one shape into a part per geometry section and collects them, plus the shape's text,
    ''' in a new ShapeGroup. That group reaches pObj only if something was added, and the function
    ''' returns True in every case.
    ''' </summary>
    Public Function MultiGeometry(ByVal pObj As EXCreatePackage.PackageFileCreate, ByVal shape As Visio.Shape) As Boolean

        Dim obj As New EXCreatePackage.Parts.ShapeGroup

        ' Filled by GetReverseGeometryPairsHash and looked up with the string form of each list
        ' entry. A missing key gives Nothing, which CInt turns into 0.
        Dim hash As New Hashtable()


        'Geometry section
        Dim lists As System.Collections.ArrayList = ShapeWrapper.ShapeAbstract.GetReverseGeometryPairsHash(shape, hash)


        For i As Integer = 0 To lists.Count - 1

            ' Each list entry is classified on its own, so one shape can contribute lines, circles
            ' and polygons to the same group.
            Select Case ShapeWrapper.ShapeAbstract.GetShapeKind(shape, lists(i), True, CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.LineShape
                    log.logging("(Multi Geometry)" & shape.Name & " Line -> ")
                    'Lineオブジェクト作成
                    LineShapeMG(obj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.DivideLineShape
                    log.logging("(Multi Geometry)" & shape.Name & " Line -> ")
                    DivideLineShapeMG(obj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.CircleShape
                    log.logging("(Multi Geometry)" & shape.Name & " Circle -> ")
                    CircleShapeMG(obj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.EllipseShape
                    log.logging("(Multi Geometry)" & shape.Name & " Circle -> ")
                    EllipseShapeMG(obj, shape, lists(i), CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.RectShape
                    log.logging("(Multi Geometry)" & shape.Name & " Rect -> ")
                    RectShapeMG(obj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.PolygonShape
                    log.logging("(Multi Geometry)" & shape.Name & " Polygon -> ")
                    PolygonShapeMG(obj, shape, lists(i), CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.NA_Point
                    log.logging(shape.Name & " -> None(Point)")
                    log.loggingEnd()

            End Select
            Application.DoEvents()
        Next i

        'Textオブジェクト作成
        TextShapeMG(obj, shape)

        ' if you achieve, then add parent info
        If obj.GetCount > 0 Then
            pObj.AddObject(obj)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Variant for a top-level group's own geometry. Parts go straight into gObj with no wrapper
    ''' group and no angle, using the same converters as MultiGeometry, and the text is added after
    ''' all sections.
    ''' </summary>
    Public Function MultiGeometryGroupTop(ByVal gObj As EXCreatePackage.Parts.ShapeGroup, ByVal shape As Visio.Shape) As Boolean
        Dim hash As New Hashtable()


        'Geometry section
        Dim lists As System.Collections.ArrayList = ShapeWrapper.ShapeAbstract.GetReverseGeometryPairsHash(shape, hash)


        For i As Integer = 0 To lists.Count - 1
            Select Case ShapeWrapper.ShapeAbstract.GetShapeKind(shape, lists(i), True, CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.LineShape
                    log.logging("(Multi Geometry)" & shape.Name & " Line -> ")
                    'Lineオブジェクト作成
                    LineShapeMG(gObj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.DivideLineShape
                    log.logging("(Multi Geometry)" & shape.Name & " Line -> ")
                    DivideLineShapeMG(gObj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.CircleShape
                    log.logging("(Multi Geometry)" & shape.Name & " Circle -> ")
                    CircleShapeMG(gObj, shape, lists(i), CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.EllipseShape
                    log.logging("(Multi Geometry)" & shape.Name & " Circle -> ")
                    EllipseShapeMG(gObj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.RectShape
                    log.logging("(Multi Geometry)" & shape.Name & " Rect -> ")
                    RectShapeMG(gObj, shape, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.PolygonShape
                    log.logging("(Multi Geometry)" & shape.Name & " Polygon -> ")
                    PolygonShapeMG(gObj, shape, lists(i), CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.NA_Point
                    log.logging(shape.Name & " -> None(Point)")
                    log.loggingEnd()

            End Select
            Application.DoEvents()
        Next i

        'Textオブジェクト作成
        TextShapeMG(gObj, shape)
        Return True
    End Function

    ''' <summary>
    ''' Variant for group members and nested groups. Parts go into a new sub-group, every converter
    ''' and the text step receive angle, and the sub-group is added to pObj only when non-empty.
    ''' </summary>
    Public Function MultiGeometryGroup(ByVal pObj As EXCreatePackage.Parts.ShapeGroup, ByVal shape As Visio.Shape, ByVal angle As Double) As Boolean
        Dim obj As New EXCreatePackage.Parts.ShapeGroup

        Dim hash As New Hashtable()


        'Geometry section
        Dim lists As System.Collections.ArrayList = ShapeWrapper.ShapeAbstract.GetReverseGeometryPairsHash(shape, hash)


        For i As Integer = 0 To lists.Count - 1

            Select Case ShapeWrapper.ShapeAbstract.GetShapeKind(shape, lists(i), True, CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.LineShape
                    log.logging("(Multi Geometry Group)" & shape.Name & " Line -> ")
                    'Lineオブジェクト作成
                    LineShapeMGGroup(obj, shape, angle, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.DivideLineShape
                    log.logging("(Multi Geometry Group)" & shape.Name & " Line -> ")
                    DivideLineShapeMGGroup(obj, shape, angle, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.CircleShape
                    log.logging("(Multi Geometry Group)" & shape.Name & " Circle -> ")
                    CircleShapeMGGroup(obj, shape, angle, lists(i), CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.EllipseShape
                    log.logging("(Multi Geometry Group)" & shape.Name & " Circle -> ")
                    EllipseShapeMGGroup(obj, shape, angle, lists(i), CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.RectShape
                    log.logging("(Multi Geometry Group)" & shape.Name & " Rect -> ")
                    RectShapeMGGroup(obj, shape, angle, lists(i), CInt(hash(CStr(lists(i)))))

                Case ShapeWrapper.ShapeAbstract.ShapeKind.PolygonShape
                    log.logging("(Multi Geometry Group)" & shape.Name & " Polygon -> ")
                    PolygonShapeMGGroup(obj, shape, angle, lists(i), CInt(hash(CStr(lists(i)))))
                Case ShapeWrapper.ShapeAbstract.ShapeKind.NA_Point
                    log.logging(shape.Name & " -> None(Point)")
                    log.loggingEnd()

            End Select
            Application.DoEvents()
        Next i

        'Textオブジェクト作成
        TextShapeGroup(obj, shape, angle)
        ' A member whose sections produced nothing leaves no empty sub-group in pObj.
        If obj.GetCount > 0 Then
            pObj.AddObject(obj)
        End If

        Return True

    End Function

End Class
End Namespace
