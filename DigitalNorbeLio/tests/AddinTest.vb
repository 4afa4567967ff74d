Imports Microsoft.Office.Interop.Visio
Imports Digital.NorbeLio.VisioHandle

''' <summary>
''' Loading, the template window's toolbar, the outline's drop, the toolbar button, the document
''' events and the errors shown, driven through Connect as Visio drives it.
''' </summary>
Public Class AddinTest

    <Fact>
    Public Sub TemplateWindowGetsOneToolbarButton()
        ' ui.Shown collects the text of each message box the test meets, each prefixed with
        ' ProductName; an Answers with no arguments supplies no replies.
        Using run As New VisioRun, ui As New Answers()
            Dim doc As Document = run.OpenTemplate()
            Dim toolbar As Toolbar = VisioRun.Toolbar(doc)
            Assert.True(toolbar.Enabled)
            ' Exactly one item proves that opening the template adds the button once.
            Assert.Equal(1, toolbar.ToolbarItems.Count)
            Dim item As ToolbarItem = toolbar.ToolbarItems.Item(0)
            Assert.Equal("Register the page as a part", item.ActionText)
            Assert.Equal(Constants.AddonName, item.AddOnName)
            Assert.EndsWith("ToolbarIcon.ico", item.IconFile)

            ' The button's arguments reach ConvertForPeltetro: with no outline it warns.
            run.ClickButton(doc)
            Assert.Equal({Constants.ProductName & ": There is no outline on this page. Drop the outline shape first."}, ui.Shown)

            ' A second window of the drawing reuses the toolbar; another drawing gets none.
            doc.Pages(1).OpenDrawWindow()
            Dim captions As New List(Of String)
            ' The drawing window's toolbar set is shared by every window of the drawing, so
            ' counting captions equal to ToolBarName shows the second window did not add another
            ' toolbar.
            Dim toolbars As Toolbars = doc.CustomToolbars.ToolbarSets.ItemAtID(VisUIObjSets.visUIObjSetDrawing).Toolbars
            For i As Integer = 0 To toolbars.Count - 1
                captions.Add(toolbars.Item(i).Caption)
            Next
            Assert.Equal(1, captions.FindAll(Function(c) c = Constants.ToolBarName).Count)
            Assert.Equal(1, VisioRun.Toolbar(doc).ToolbarItems.Count)
            ' A drawing not made from the template gets no custom toolbars at all, so
            ' CustomToolbars stays Nothing.
            Assert.Null(run.App.Documents.Add("Another drawing").CustomToolbars)
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectedAddinNoLongerListens()
        Dim run As New VisioRun
        ' Once disposed, the add-in adds nothing to a template opened afterwards.
        run.Dispose()
        Assert.Null(run.OpenTemplate().CustomToolbars)
    End Sub

    <Fact>
    Public Sub JapaneseCultureLoadsJapaneseMessages()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is switched only for this test and restored in Finally, so the other tests
        ' still see the English strings.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ja-JP")
        Try
            Using run As New VisioRun
                Dim doc As Document = run.OpenTemplate()
                Assert.Equal(Constants.ProductName_Japanese, VisioRun.Toolbar(doc).Caption)
                Assert.Equal("ページを部品として登録", VisioRun.Toolbar(doc).ToolbarItems.Item(0).ActionText)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub DroppedOutlineSizesAndCentresThePage()
        Using run As New VisioRun, ui As New Answers()
            Dim page As Page = run.OpenTemplate().Pages(1)
            ' The origin is set to 1 so the assert below shows the drop resets it to 0.
            page.PageSheet.Cells("XRulerOrigin").ResultIU = 1
            Dim outline As Shape = run.DropOutline(page, 4, 2, 1, 1)

            ' The page grows 0.3937 beyond the outline in each direction: 4 + 0.3937 = 4.3937 and
            ' 2 + 0.3937 = 2.3937, compared to 4 decimal places.
            Assert.Equal(4.3937, page.PageSheet.Cells("PageWidth").ResultIU, 4)
            Assert.Equal(2.3937, page.PageSheet.Cells("PageHeight").ResultIU, 4)
            ' The pin sits at half the page size (4.3937 / 2 ≈ 2.1969, 2.3937 / 2 ≈ 1.1969), so
            ' the outline is centred.
            Assert.Equal(2.1969, outline.Cells("PinX").ResultIU, 4)
            Assert.Equal(1.1969, outline.Cells("PinY").ResultIU, 4)
            Assert.Equal(0.0, page.PageSheet.Cells("XRulerOrigin").ResultIU)
            Assert.Equal(1.0, page.PageSheet.Cells("OnPage").ResultIU)
            ' Width 4.3937 exceeds height 2.3937, so the print orientation is landscape.
            Assert.Equal(CDbl(VisCellVals.visPPOLandscape), page.PageSheet.Cells("PrintPageOrientation").ResultIU)
            Assert.Empty(ui.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub SecondOutlineAsksYesOrNo()
        ' The replies are used in order: the first drop asks nothing, the second gets Yes and the
        ' third gets No.
        Using run As New VisioRun, ui As New Answers(Answers.Click("Yes"), Answers.Click("No"))
            Dim page As Page = run.OpenTemplate().Pages(1)
            Dim first As Shape = run.DropOutline(page, 4, 2, 1, 1)

            ' Yes: the old outline goes and the page follows the new one (portrait).
            Dim second As Shape = run.DropOutline(page, 2, 3, 1, 1)
            Assert.Equal(1, page.Shapes.Count)
            Assert.Same(second, page.Shapes(1))
            ' The new outline is 2 by 3, so the width becomes 2 + 0.3937 and the taller page turns
            ' portrait.
            Assert.Equal(2.3937, page.PageSheet.Cells("PageWidth").ResultIU, 4)
            Assert.Equal(CDbl(VisCellVals.visPPOPortrait), page.PageSheet.Cells("PrintPageOrientation").ResultIU)

            ' No: the dropped outline goes and the page stays.
            run.DropOutline(page, 5, 1, 1, 1)
            Assert.Equal(1, page.Shapes.Count)
            Assert.Same(second, page.Shapes(1))
            Assert.Equal(2.3937, page.PageSheet.Cells("PageWidth").ResultIU, 4)
            ' Two questions, one for each drop onto a page that already held an outline.
            Assert.Equal(2, ui.Shown.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ButtonOpensMainFormOnlyForItsOwnMarkers()
        ' Closing the form at once lets the test carry on past it.
        Using run As New VisioRun, ui As New Answers(Sub(f) f.Close())
            Dim doc As Document = run.OpenTemplate()
            run.DropOutline(doc.Pages(1), 4, 2, 1, 1)

            ' Another solution's marker and a replayed one are ignored.
            run.App.QueueMarkerEvent("/sid=Another.Solution /cmd=" & Constants.CMD.ConvertForPeltetro)
            ' A click while Visio is undoing or redoing is expected to show nothing.
            run.App.IsUndoingOrRedoing = True
            run.ClickButton(doc)
            run.App.IsUndoingOrRedoing = False
            Assert.Empty(ui.Shown)

            run.ClickButton(doc)
            Assert.Equal({"Register the page: "}, ui.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub HandlerExceptionIsShown()
        Using run As New VisioRun, ui As New Answers()
            run.OpenTemplate()
            ' A drop marker with no outline on the page fails in the handler.
            run.App.QueueMarkerEvent("/sid=" & Constants.SolutionID & " /cmd=" & Constants.CMD.DPIShapeDropped)
            Assert.Equal(1, ui.Shown.Count)
            Assert.StartsWith(Constants.ProductName & ": ", ui.Shown(0))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentListenerForwardsShapeEvents()
        Using run As New VisioRun
            Dim doc As Document = run.OpenTemplate()
            Dim listener As New VisDocEventListener(doc)
            Dim seen As New List(Of String)
            AddHandler listener.ShapeAdded, Sub(s, info) seen.Add("added " & s.Name)
            AddHandler listener.BeforeShapeDelete, Sub(s, info) seen.Add("deleting " & s.Name)
            ' Each event code is the sum of an object and an action code, so the order of the two
            ' terms does not matter.
            listener.SetEventListening(CShort(VisEventCodes.visEvtShape + VisEventCodes.visEvtAdd), True)
            listener.SetEventListening(CShort(VisEventCodes.visEvtDel + VisEventCodes.visEvtShape), True)

            Dim shape As Shape = doc.Pages(1).DrawRectangle(0, 0, 1, 1)
            shape.Delete()
            ' After Dispose the second rectangle is not recorded, so seen holds only two entries.
            listener.Dispose()
            doc.Pages(1).DrawRectangle(0, 0, 1, 1)

            Assert.Equal({"added " & shape.Name, "deleting " & shape.Name}, seen)
        End Using
    End Sub

    <Fact>
    Public Sub CommandStringsParse()
        ' The shape value keeps its space because a value ends only before " /key=" or at the end
        ' of the string.
        Dim r As New Resolution("/doc=1 /page=2 /shape=Dynamic connector.5 /shapeu=Sheet.5")
        Assert.Equal("2", r.GetValue("page"))
        Assert.Equal("Dynamic connector.5", r.GetValue("shape"))
        ' A key missing from the context gives Nothing.
        Assert.Null(r.GetValue("cmd"))

        Dim command As New ResolutionAddinCommand With {.SolutionID = Constants.SolutionID}
        command.SetValue("sid", Constants.SolutionID)
        command.SetValue("cmd", Constants.CMD.ConvertForPeltetro)
        ' Pairs come out in the order SetValue added them.
        Assert.Equal("/sid=Digital.NorbeLio /cmd=ConvertForPeltetro", command.GetCommandString())
        ' Parse clears the held pairs and reads all three anew; sid still matches, and the extra
        ' doc pair is kept.
        Assert.True(command.SetCommandString(command.GetCommandString() & " /doc=1"))
        Assert.Equal("1", command.GetValue("doc"))
        Assert.False(command.SetCommandString("/sid=Another /cmd=ConvertForPeltetro"))
        ' With no "/key=" in the string nothing matches, so Parse returns False before sid is
        ' checked.
        Assert.False(command.SetCommandString("no pairs here"))
        Assert.False(command.SetCommandString(""))
    End Sub
End Class
