' Carries out the add-in's commands on the page that was active when the Controller was made.
' ConvertForPeltetro requires a DPI shape on the page and then opens MainForm as a modal dialog.
' DPIShapeDropped keeps a single DPI shape on the page and fits the page around it.
' CreateCustomToolbar adds the toolbar button whose marker arguments come back to Connect as
' commands. LoadMsgboxResource picks the Japanese or English message file, and the other methods
' use it.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Visio
Imports Digital.NorbeLio.MainForm
Imports Digital.NorbeLio.PageWrapper
Imports Digital.NorbeLio.GlobalizationWrapper
Imports Digital.NorbeLio.ShapeWrapper
Imports Digital.NorbeLio.VisioUtilities
Imports Digital.NorbeLio.VisioHandle

Class Controller
    Private mApp As Visio.Application
    Private mActiveWindow As Visio.Window
    Private mActiveDocument As Visio.Document
    Private mActivePage As Visio.Page

    Sub New(ByVal app As Visio.Application)
        Me.VisioApp = app
    End Sub

    ''' <summary>
    ''' The setter records the active window, document and page at that moment, and clears all three
    ''' when it is given Nothing. Later changes in Visio are not seen until the property is set
    ''' again.
    ''' </summary>
    Public Property VisioApp() As Visio.Application
        Get
            Return mApp
        End Get
        Set(ByVal value As Visio.Application)
            mApp = value
            If IsNothing(mApp) Then
                mActiveWindow = Nothing
                mActiveDocument = Nothing
                mActivePage = Nothing
                Return
            End If
            mActiveWindow = mApp.ActiveWindow
            mActiveDocument = mApp.ActiveDocument
            mActivePage = mApp.ActivePage
        End Set
    End Property

    Sub ConvertForPeltetro(ByVal resource As LoadXML)
        Dim PageWrapper As New Digital.NorbeLio.PageWrapper.Page(Me.mActivePage, resource)
        ' Passing Nothing asks for the page's DPI shape. With none found, the conversion is
        ' refused with a message.
        Dim dpi As DPIShape = PageWrapper.GetDPIShape(Nothing)
        If IsNothing(dpi) Then
            MessageBox.Show(resource.Item("DPINotDropError"), Constants.ProductName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        ' ShowDialog blocks until the form closes, and then the form is disposed.
        Dim form As New MainForm(Me.mActivePage, resource)
        form.ShowDialog()
        form.Dispose()
    End Sub

    Public Sub DPIShapeDropped(ByVal shape As Visio.Shape, ByVal resource As LoadXML)
        Dim PageWrapper As New Digital.NorbeLio.PageWrapper.Page(Me.mActivePage, resource)
        ' A non-null result here is taken as a conflict with the shape just dropped, so the user
        ' is asked whether to replace it.
        Dim dpi As DPIShape = PageWrapper.GetDPIShape(shape)
        If Not IsNothing(dpi) Then
            Dim res As DialogResult = MessageBox.Show(resource.Item("DPIDropConfirm"), _
                                    Constants.ProductName, MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            If res = Windows.Forms.DialogResult.Yes Then
                ' Only the first shape classified as a DPI shape is deleted. Exit For also stops
                ' the loop from going on over a collection that was just changed.
                For Each item As Visio.Shape In mActivePage.Shapes
                    If ShapeAbstract.GetShapeKind(item, 0, False, 1, False) = ShapeAbstract.ShapeKind.DPIShape Then
                        item.Delete()
                        Exit For
                    End If
                Next
            Else
                ' No removes the dropped shape, when the context gave one, and leaves the page
                ' unchanged.
                If Not IsNothing(shape) Then shape.Delete()
                Return
            End If
        End If

        ' The DPI shape is fetched again after any deletion, so the layout below uses the one that
        ' remains.
        dpi = PageWrapper.GetDPIShape(Nothing)
        ' The page is made one constant larger than the shape, and the pin is set to half the page
        ' size, which centres the shape. Example: a 6 x 4 shape gives a page of about 6.394 x
        ' 4.394 with the pin at about (3.197, 2.197).
        PageWrapper.PageWidth = dpi.Width + 0.3937007874015748
        PageWrapper.PageHeight = dpi.Height + 0.3937007874015748
        dpi.PinX = (dpi.Width + 0.3937007874015748) * 0.5
        dpi.PinY = (dpi.Height + 0.3937007874015748) * 0.5
        PageWrapper.XRulerOrigin = 0
        PageWrapper.XGridOrigin = 0
        PageWrapper.YRulerOrigin = 0
        PageWrapper.YGridOrigin = 0
        PageWrapper.OnPage = True
        ' Wider than tall prints landscape. Equal sides, and taller than wide, print portrait.
        If dpi.Width > dpi.Height Then
            PageWrapper.PrintPageOrientation = VisCellVals.visPPOLandscape
        Else
            PageWrapper.PrintPageOrientation = VisCellVals.visPPOPortrait
        End If
    End Sub

    Public Sub CreateCustomToolbar(ByVal visDoc As Visio.Document)
        Dim MsgBoxRes As LoadXML = LoadMsgboxResource()
        Dim uiObject As Visio.UIObject
        Dim ToolbarItemArg As Visio.ToolbarItem
        Dim newToolbar As Visio.Toolbar = Nothing

        Dim ResAppCommand As New ResolutionAddinCommand
        ResAppCommand.SolutionID = Constants.SolutionID
        ResAppCommand.SetValue("sid", Constants.SolutionID)

        ' The toolbar set comes from the document's own toolbars first. If it has none, a clone of
        ' the application's custom toolbars is used, so edits stay in this document; failing that,
        ' the built-in set is used.
        If IsNothing(visDoc.CustomToolbars) Then
            If IsNothing(mApp.CustomToolbars) Then
                uiObject = mApp.BuiltInToolbars(0)
            Else
                uiObject = mApp.CustomToolbars.Clone
            End If
        Else
            uiObject = visDoc.CustomToolbars
        End If

        Dim toolbarIndex As Integer
        Dim tbSet As Visio.ToolbarSet = uiObject.ToolbarSets.ItemAtID(VisUIObjSets.visUIObjSetDrawing)
        Dim toolbars As Visio.Toolbars = tbSet.Toolbars

        ' If no caption matches, the loop ends with toolbarIndex equal to Count. For 3 toolbars
        ' with no match it ends at 3, and for an empty collection it stays 0. The test below then
        ' sees that the toolbar is missing.
        For toolbarIndex = 0 To toolbars.Count - 1
            newToolbar = toolbars.Item(toolbarIndex)
            If newToolbar.Caption.Equals(Constants.ToolBarName) Then
                Exit For
            End If
        Next

        If toolbars.Count - 1 < toolbarIndex Then
            ' Add the toolbar at end of collection.
            newToolbar = toolbars.AddAt(toolbars.Count + 1)
            newToolbar.Caption = Constants.ToolBarName

            ' Add the first tool button in the new custom toolbar.
            Dim toolbarIts As Visio.ToolbarItems = newToolbar.ToolbarItems
            ToolbarItemArg = toolbarIts.AddAt(0)
            ResAppCommand.SetValue("cmd", Constants.CMD.ConvertForPeltetro)

            ToolbarItemArg.ActionText = MsgBoxRes.Item("visToolbarItem_ActionText")
            ToolbarItemArg.CntrlType = 2
            ToolbarItemArg.AddOnName = Constants.AddonName
            ' The arguments carry "sid" and "cmd", which MarkerEvent parses to run
            ' ConvertForPeltetro.
            ToolbarItemArg.AddOnArgs = ResAppCommand.GetCommandString
            ' The icon file is read from the system folder that _Shared returns, next to the
            ' Resources folder.
            ToolbarItemArg.IconFileName(_Shared.GetSystemFolderPath() & "ToolbarIcon.ico")
        Else
            Dim toolbarIts As Visio.ToolbarItems = newToolbar.ToolbarItems
            ToolbarItemArg = toolbarIts.Item(0)
        End If
        ' Make sure toolbar is visible.
        newToolbar.Enabled = True
        ' Activate toolbar set for document
        visDoc.SetCustomToolbars(uiObject)
    End Sub

    ''' <summary>
    ''' Builds the path as system folder + "Resources\" + a file name, using ja-JP when
    ''' Globalization reports Japanese and en otherwise.
    ''' </summary>
    Public Function LoadMsgboxResource() As LoadXML
        Dim parser As Globalization = New Globalization
        If parser.IsJapanese Then
            Return parser.LoadXML(_Shared.GetSystemFolderPath() & Constants.resDirName & "\" & "ja-JP.resourceXML.xml")
        End If
        Return parser.LoadXML(_Shared.GetSystemFolderPath() & Constants.resDirName & "\" & "en.resourceXML.xml")
    End Function

End Class
