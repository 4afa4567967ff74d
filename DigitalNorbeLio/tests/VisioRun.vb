Imports Extensibility
Imports Microsoft.Office.Interop.Visio

''' <summary>
''' Visio's part in a test, played on the stand-in: the add-in loaded through Connect, a drawing
''' of its template, the outline master and the toolbar button.
''' </summary>
Friend Class VisioRun
    Implements IDisposable

    Public ReadOnly App As New Microsoft.Office.Interop.Visio.Application
    Public ReadOnly Addin As New Connect
    Private mStencil As Document

    Public Sub New()
        Dim custom As Array = Nothing
        Addin.OnConnection(App, ext_ConnectMode.ext_cm_Startup, Nothing, custom)
    End Sub

    Public Function OpenTemplate() As Document
        Return App.Documents.Add(Constants.TemplateName)
    End Function

    ''' <summary>
    ''' Drops an outline of that size centred at (x, y), as the add-in's stencil master does it.
    ''' </summary>
    Public Function DropOutline(ByVal page As Page, ByVal width As Double, ByVal height As Double, _
                                ByVal x As Double, ByVal y As Double) As Shape
        If mStencil Is Nothing Then
            mStencil = App.Documents.AddEx("Outline", VisMeasurementSystem.visMSDefault, VisOpenSaveArgs.visAddHidden, 0)
        End If
        Dim master As Shape = mStencil.Pages(1).DrawRectangle(0, 0, width, height)
        master.AddNamedRow(VisSectionIndices.visSectionUser, "ShapeKind", 0)
        master.Cells("User.ShapeKind").FormulaU = """" & Constants.ShapeKindString.DPI & """"
        master.Cells("EventDrop").FormulaU = "RUNADDONWARGS(""QueueMarkerEvent"",""/sid=" & Constants.SolutionID & _
                                             " /cmd=" & Constants.CMD.DPIShapeDropped & """)"
        Dim dropped As Shape = page.Drop(master, x, y)
        master.Delete()
        Return dropped
    End Function

    Public Shared Function Toolbar(ByVal doc As Document) As Toolbar
        Dim toolbars As Toolbars = doc.CustomToolbars.ToolbarSets.ItemAtID(VisUIObjSets.visUIObjSetDrawing).Toolbars
        For i As Integer = 0 To toolbars.Count - 1
            If toolbars.Item(i).Caption = Constants.ToolBarName Then Return toolbars.Item(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Clicks the add-in's toolbar button: Visio runs the button's add-on with its arguments.
    ''' </summary>
    Public Sub ClickButton(ByVal doc As Document)
        Dim item As ToolbarItem = Toolbar(doc).ToolbarItems.Item(0)
        App.Addons(item.AddOnName).Run(item.AddOnArgs)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim custom As Array = Nothing
        Addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
    End Sub
End Class
