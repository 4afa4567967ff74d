' Bridges Visio's COM event callbacks to typed .NET events for a Visio application or document. A
' caller creates a listener and then calls SetEventListening once for each Visio event code. Each
' call registers the listener with that object's EventList and keeps the returned Event in a table
' keyed by code. Visio then calls VisEventProc, which maps the code to a .NET event and raises it
' for subscribers, catching and showing any exception. Dispose deletes every registered Event and
' empties the table, so Visio stops calling back into the listener.
Imports Microsoft.Office.Interop.Visio

Namespace VisioHandle
    ''' <summary>
    ''' Basisklasse für Visio Eventlistener --> Handler zum Anzeigen, wenn entsprechendes Event vom Visio getriggered wird
    ''' </summary>
    Public MustInherit Class VisEventListener
        Implements IVisEventProc, IDisposable

        ''' --------------------------------------------------------------------------------
        ''' constructor 
        ''' --------------------------------------------------------------------------------
        Public Sub New(ByVal visObject As Object)
            ' The Visio object is stored untyped here; each subclass casts it back to Application
            ' or Document in SetEventListening. No event is registered yet, so nothing arrives
            ' until SetEventListening is called.
            mVisObject = visObject
            mDisposed = False
            ' The table maps a Visio event code (a boxed Short) to the Event object that AddAdvise
            ' returned for it, so each registration can later be found and deleted.
            mEvents = New Hashtable
        End Sub

        ''' --------------------------------------------------------------------------------
        ''' Dispose (löschen der mEvents Collection und der darin enthaltenen Event Objekte)
        ''' --------------------------------------------------------------------------------
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Runs the full cleanup, then tells the GC no finalization is needed because the Visio
            ' registrations are already released.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' With disposing False only the flag is set and no Event is touched. With True, every
        ''' Event is deleted once; a second call finds the flag set and does nothing.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            Dim visEvent As [Event]

            If Not Me.mDisposed Then
                If (disposing) Then
                    ' Deleting each Event removes its advise from Visio's EventList, so
                    ' VisEventProc is no longer called for that code.
                    For Each visEvent In Me.mEvents.Values
                        visEvent.Delete()
                    Next
                    ' Clearing happens after the loop because changing a Hashtable while
                    ' enumerating it makes the enumerator throw.
                    mEvents.Clear()
                End If
            End If
            ' The flag is set on both paths, so a later Dispose(True) will not delete Events that
            ' are still in the table.
            Me.mDisposed = True

        End Sub

        ''' --------------------------------------------------------------------------------
        ''' properties
        ''' --------------------------------------------------------------------------------
        Public ReadOnly Property Events() As Hashtable
            Get
                ' Returns the live table itself, so anything a caller adds or removes through it
                ' changes which Events Dispose and SetEventListening will delete.
                Return mEvents
            End Get
        End Property

        ''' --------------------------------------------------------------------------------
        ''' Die Visio-Arbeitsweise Standard Methode für den Empfang von Visio-Ereignissen
        ''' --------------------------------------------------------------------------------
        Protected MustOverride Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, _
                                                     ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, _
                                                     ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object Implements IVisEventProc.VisEventProc

        ''' --------------------------------------------------------------------------------
        ''' Standard Methode für das Setzen und auflösen der Ereignis-Steuerung 
        ''' --------------------------------------------------------------------------------
        Public MustOverride Sub SetEventListening(ByVal eventCode As Short, ByVal isListening As Boolean)

        ''' --------------------------------------------------------------------------------
        ''' Declarations
        ''' --------------------------------------------------------------------------------
        Protected mEvents As Hashtable
        ''' <summary>
        ''' Holds the Application or Document whose EventList receives the AddAdvise calls. It is
        ''' set only in the constructor.
        ''' </summary>
        Protected mVisObject As Object

        ''' <summary>
        ''' Guards Dispose so that the Events are deleted at most once.
        ''' </summary>
        Protected mDisposed As Boolean
    End Class

    ''' <summary>
    ''' Subklasse zu VisEventListener --> Eigen-Handler zum Anzeigen eines VisAppEventListener s
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    ''' Eigener VisAppEventListener zum Anzeigen der Visio Application Events
    ''' --------------------------------------------------------------------------------
    Public Class VisAppEventListener
        Inherits VisEventListener

        ' werden außerhalb abgefangen bei Aufruf
        Public Event MarkerEvent(ByVal app As Application, ByVal iSeqNum As Integer, ByVal sData As String)
        ''' <summary>
        ''' Raised with the window Visio passes as the event's subject object when a window is
        ''' added.
        ''' </summary>
        Public Event WindowOpened(ByVal window As Window)


        ''' --------------------------------------------------------------------------------
        ''' constructor 
        ''' --------------------------------------------------------------------------------
        Public Sub New(ByVal visApp As Application)
            ' Registers nothing by itself; listening starts only with SetEventListening, for
            ' example for the marker code or the window-add code handled below.
            MyBase.New(visApp)
        End Sub

        Protected Overrides Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, _
                                                  ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, _
                                                  ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object
            Dim bCancel As Boolean = False ' Bach Callback
            Dim visApp As Application      ' Visio-Anwendung
            Dim sMarkerData As String      ' Marker-Daten (kann Text oder RCW sein)

            ' Any failed cast or exception thrown by a subscribed handler is shown to the user.
            ' Handlers after the failing one are not called, and the exception never reaches the
            ' caller.
            Try
                ' Only two combined codes are handled, each an object code plus an action code.
                ' Any other code falls through, and nothing is raised.
                Select Case nEventCode  ' Event umschalten
                    ' -----------------------------------------------------------------------------
                    ' MARKER EVENT ist aufgetreten (für Plugins oder Addins)
                    ' -----------------------------------------------------------------------------
                    Case VisEventCodes.visEvtApp + VisEventCodes.visEvtMarker
                        visApp = CType(pSourceObj, Application)
                        ' The marker text is read from the application's EventInfo for the most
                        ' recent event, and is not taken from vMoreInfo.
                        sMarkerData = visApp.EventInfo(VisEventCodes.visEvtIdMostRecent)

                        RaiseEvent MarkerEvent(visApp, nEventSeqNum, sMarkerData)

                        ' ---------------------------------------------------------------------------
                        ' WINDOW OPENED EVENT vom Visio
                        ' ---------------------------------------------------------------------------
                    Case VisEventCodes.visEvtAdd + VisEventCodes.visEvtWindow
                        ' A subject that is not a Window makes the cast throw, and the catch below
                        ' shows the error.
                        RaiseEvent WindowOpened(CType(pSubjectObj, Window))

                End Select

            Catch ex As Exception
                _Shared.ShowErrorMessage(ex)
            End Try

            ' Nothing is returned after every call, whether or not an event was raised or an
            ' exception was caught.
            Return Nothing  ' Event ist vorbei
        End Function

        Public Overrides Sub SetEventListening(ByVal eventCode As System.Int16, ByVal isListening As Boolean)
            Dim visEvent As [Event]

            ' Any earlier registration for this code is deleted first, so the table never holds
            ' two Events for one code.
            If Me.mEvents.Contains(eventCode) Then
                visEvent = CType(Me.mEvents(eventCode), [Event])
                visEvent.Delete()
                ' The entry is removed after Delete so the table never keeps an Event that has
                ' already been deleted.
                Me.mEvents.Remove(eventCode)
            End If

            If isListening Then
                ' Passing Me as the sink makes Visio call VisEventProc for this code. For example,
                ' calling this twice with True deletes the first Event and leaves exactly one
                ' fresh entry.
                visEvent = CType(mVisObject, Application).EventList.AddAdvise(eventCode, Me, "", "")
                ' Add would throw on a duplicate key, but the removal above guarantees the code is
                ' absent here.
                mEvents.Add(eventCode, visEvent)
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Subklasse zu VisEventListener --> Eigen-Handler zum Anzeigen eines VisDocEventListener s
    ''' </summary>
    Public Class VisDocEventListener
        Inherits VisEventListener


        ''' <summary>
        ''' Raised for the document delete code, which reaches this handler before the document
        ''' closes.
        ''' </summary>
        Public Event BeforeDocumentClose(ByVal vsoDocument As Document)
        Public Event BeforeDocumentSave(ByVal vsoDocument As Document)
        Public Event BeforeDocumentSaveAs(ByVal vsoDocument As Document)
        Public Event DocumentSaved(ByVal vsoDocument As Document)
        Public Event DocumentSavedAs(ByVal vsoDocument As Document)

        ''' <summary>
        ''' The page and shape events take their object from pSubjectObj; the shape events also pass
        ''' vMoreInfo converted with CStr.
        ''' </summary>
        Public Event PageAdded(ByVal vsoPage As Page)
        Public Event BeforeShapeDelete(ByVal vsoShape As Shape, ByVal vMoreInfo As String)
        Public Event ShapeAdded(ByVal vsoShape As Shape, ByVal vMoreInfo As String)

        ''' --------------------------------------------------------------------------------
        ''' constructor 
        ''' --------------------------------------------------------------------------------
        Public Sub New(ByVal visDoc As Document)
            MyBase.New(visDoc)
        End Sub

        ''' <summary>
        ''' As in the application listener, exceptions from casts or handlers are caught and shown
        ''' here, and Nothing is always returned.
        ''' </summary>
        Protected Overrides Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, _
                                                  ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, _
                                                  ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object

            Try
                Select Case nEventCode  ' Event umschalten
                    ' Each case casts pSubjectObj to the type its event expects. A mismatched
                    ' subject throws and is shown by the catch rather than raised.
                    Case VisEventCodes.visEvtDel + VisEventCodes.visEvtDoc
                        RaiseEvent BeforeDocumentClose(CType(pSubjectObj, Document))

                    Case VisEventCodes.visEvtCodeBefDocSave
                        RaiseEvent BeforeDocumentSave(CType(pSubjectObj, Document))
                    Case VisEventCodes.visEvtCodeBefDocSaveAs
                        RaiseEvent BeforeDocumentSaveAs(CType(pSubjectObj, Document))
                    Case VisEventCodes.visEvtCodeDocSave
                        RaiseEvent DocumentSaved(CType(pSubjectObj, Document))
                    Case VisEventCodes.visEvtCodeDocSaveAs
                        RaiseEvent DocumentSavedAs(CType(pSubjectObj, Document))

                    ' Or and + give the same code when the two constants share no bits, which is
                    ' the case for object and action codes combined like this.
                    Case VisEventCodes.visEvtPage Or VisEventCodes.visEvtAdd
                        RaiseEvent PageAdded(CType(pSubjectObj, Page))

                    Case VisEventCodes.visEvtDel + VisEventCodes.visEvtShape
                        RaiseEvent BeforeShapeDelete(CType(pSubjectObj, Shape), CStr(vMoreInfo))
                    Case VisEventCodes.visEvtShape Or VisEventCodes.visEvtAdd
                        ' wird immer ausgeführt bei neuem Shape
                        RaiseEvent ShapeAdded(CType(pSubjectObj, Shape), CStr(vMoreInfo))
                        ' pSubjectObj --> also in Shape-Objekt umwandeln
                        ' vMoreInfo --> Infos werden übergeben (ID des Shapes)

                End Select

            Catch ex As Exception
                ' Handlers subscribed after a failing one are skipped for that event.
                _Shared.ShowErrorMessage(ex)
            End Try

            Return Nothing  ' Event ist vorbei
        End Function

        Public Overrides Sub SetEventListening(ByVal eventCode As System.Int16, ByVal isListening As Boolean)
            Dim visEvent As [Event]

            ' As in the application listener, an earlier registration is always deleted first, so
            ' turning listening off for an unregistered code does nothing.
            If Me.mEvents.Contains(eventCode) Then
                visEvent = CType(Me.mEvents(eventCode), [Event])
                visEvent.Delete()
                Me.mEvents.Remove(eventCode)
            End If

            If isListening Then
                ' The stored object is cast to Document, so this listener registers with the
                ' document's own EventList rather than the application's.
                visEvent = CType(mVisObject, Document).EventList.AddAdvise(eventCode, Me, "", "")
                mEvents.Add(eventCode, visEvent)
            End If

        End Sub
    End Class
End Namespace
