' Connects the add-in to Visio and turns Visio events into commands for Controller. OnConnection
' keeps the application and starts listening for window-open events. When a page window opens for
' a document whose document sheet is named TemplateName, it turns on marker events, builds the
' toolbar and loads the message resources into mResource. Later marker events carry a command
' string, which is parsed and sent to a new Controller. mResource stays Nothing until such a
' window opens, so commands that arrive earlier get no resource.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Visio
Imports System.Runtime.InteropServices
Imports Extensibility
Imports Digital.NorbeLio.MainForm
Imports Digital.NorbeLio.PageWrapper
Imports Digital.NorbeLio.VisioHandle
Imports Digital.NorbeLio.GlobalizationWrapper

''' <summary>
''' The Guid and ProgId are how COM registers this class as the add-in that Visio loads.
''' </summary>
<Guid("7b556176-5eb0-45df-9d0f-1620a8e7b627"), ProgId("Digital.NorbeLio.Connect")> _
Public Class Connect
    Implements IDTExtensibility2

    Private mVisApp As Visio.Application
    ''' <summary>
    ''' WithEvents lets WindowOpened and MarkerEvent below handle this listener's events. Its event
    ''' mask grows with calls to SetEventListening.
    ''' </summary>
    Private WithEvents mAppEventListener As VisAppEventListener
    ''' <summary>
    ''' One instance is reused for every marker event. Each SetCommandString call replaces the
    ''' command it held before.
    ''' </summary>
    Private mAddinCommand As New ResolutionAddinCommand
    ''' <summary>
    ''' Holds the localized message table. It is filled in WindowOpened and used by every marker
    ''' command.
    ''' </summary>
    Private mResource As LoadXML

#Region " IDTExtensibility2 Members "
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete

    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

    End Sub

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, _
                            ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        Try
            ' Any exception in these steps is swallowed, so a failure leaves the add-in loaded but
            ' without events.
            mVisApp = CType(application, Visio.Application)
            mAppEventListener = New VisAppEventListener(mVisApp)
            mAddinCommand.SolutionID = Constants.SolutionID
            ' The sum of these two codes is Visio's window-added event, which raises WindowOpened.
            mAppEventListener.SetEventListening(CShort(VisEventCodes.visEvtAdd + VisEventCodes.visEvtWindow), True)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, _
                               ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        Try
            ' Disposing the listener stops its events. mVisApp is released in Finally even if
            ' Dispose throws.
            If Not IsNothing(mAppEventListener) Then mAppEventListener.Dispose()
        Catch
        Finally
            mVisApp = Nothing
        End Try
    End Sub

#End Region

    Private Sub mAppEventListener_WindowOpened(ByVal Window As Visio.Window) Handles mAppEventListener.WindowOpened
        Try
            Dim winType As Short = Window.Type
            ' Only windows of the drawing type or of type 8 go on. The next check then keeps only
            ' page windows.
            If winType <> VisWinTypes.visDrawing AndAlso winType <> 8 Then
                Return
            End If
            If Window.SubType <> VisWinTypes.visPageWin Then
                Return
            End If
            If IsNothing(Window.Document) Then
                Return
            End If
            ' Controller takes the active window, document and page when it is built, so it is
            ' created while this window's document is active.
            Dim controller As New Controller(Window.Application)
            ' The add-in acts only on documents that were made from its template, which it knows
            ' by the document sheet's name.
            If (Window.Document.DocumentSheet.Name <> Constants.TemplateName) Then
                Return
            End If
            ' Marker events are turned on only once a template document has opened. The listener
            ' keeps them on for later windows.
            mAppEventListener.SetEventListening(CShort(VisEventCodes.visEvtApp + VisEventCodes.visEvtMarker), True)
            controller.CreateCustomToolbar(Window.Document)
            mResource = controller.LoadMsgboxResource
        Catch ex As Exception
            _Shared.ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub mAppEventListener_MarkerEvent(ByVal app As Visio.Application, ByVal SequenceNum As Integer, _
                                              ByVal ContextString As String) Handles mAppEventListener.MarkerEvent
        Try
            ' Markers replayed during undo or redo are skipped, so a command never runs a second
            ' time.
            If app.IsUndoingOrRedoing Then
                Return
            End If
            ' A context string that SetCommandString rejects is not a command for this add-in, and
            ' it is ignored.
            If Not mAddinCommand.SetCommandString(ContextString) Then
                Return
            End If
            Dim controller As New Controller(app)
            Dim cmd As String = mAddinCommand.GetValue("cmd")
            Select Case cmd
                Case Constants.CMD.ConvertForPeltetro
                    controller.ConvertForPeltetro(mResource)
                Case Constants.CMD.DPIShapeDropped
                    ' The same context string is parsed a second time here to find the shape that
                    ' was dropped.
                    Dim shape = getShapeFromContext(ContextString)
                    controller.DPIShapeDropped(shape, mResource)
            End Select
        Catch ex As Exception
            _Shared.ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the "doc", "page" and "shape" values from the context. Doc and page are parsed as
    ''' integer indexes, and shape is passed as a string key. Any parse or lookup failure returns
    ''' Nothing, so DPIShapeDropped may be given a null shape.
    ''' </summary>
    Private Function getShapeFromContext(ByVal context As String) As Visio.Shape
        Try
            Dim r As New Resolution(context)
            Dim doc As Visio.Document = mVisApp.Documents(Integer.Parse(r.GetValue("doc")))
            Dim page As Visio.Page = doc.Pages(Integer.Parse(r.GetValue("page")))
            Dim shape = page.Shapes(r.GetValue("shape"))
            Return shape
        Catch
            Return Nothing
        End Try
    End Function

End Class

Friend Class Constants
    ''' <summary>
    ''' The toolbar button runs the add-on with this name and passes its arguments to it. Visio's
    ''' QueueMarkerEvent add-on raises MarkerEvent with those arguments as the context string.
    ''' </summary>
    Public Const AddonName As String = "QueueMarkerEvent"

    Public Const SolutionID As String = "Digital.NorbeLio"
    Public Const TemplateName As String = "Digital.NorbeLio.Template"
    Public Const tempDirName As String = "tmp"
    Public Const logDirName As String = "log"
    Public Const resDirName As String = "Resources"
    Public Const NoneColor As Integer = &H4000000
    Public Const DefaultGeometryNum As Integer = 0
    Public Const ProductName_Japanese As String = "Pro-face コンバータ"
    Public Const ProductName_English As String = "Pro-face Converter"
    Public Const AppFolderPath As String = "Pro-face\Pro-face Converter\"

    Public Shared Function ProductName() As String
        Dim glob As New Globalization
        If glob.IsJapanese Then
            Return ProductName_Japanese
        Else
            Return ProductName_English
        End If
    End Function

    ''' <summary>
    ''' The toolbar is found again by its caption. If this text changes, or the UI language changes,
    ''' the old toolbar is not matched and a new one is added.
    ''' </summary>
    Public Shared Function ToolBarName() As String
        Dim glob As New Globalization
        If glob.IsJapanese Then
            Return ProductName_Japanese
        Else
            Return ProductName_English
        End If
    End Function


    Public Class CMD
        Public Const ConvertForPeltetro As String = "ConvertForPeltetro"
        Public Const DPIShapeDropped As String = "DPIShapeDropped"
    End Class

    Public Class ShapeKindString
        Public Const DPI As String = "Digital.NorbeLio.Shape.DPI"
    End Class
End Class
