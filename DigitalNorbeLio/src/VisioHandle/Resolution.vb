Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Namespace VisioHandle
    ''' <summary>
    ''' The /key=value pairs of a Visio marker context string, as Visio builds it ("/doc=1 /page=1
    ''' /shape=Sheet.3 /shapeu=Sheet.3") with the add-in's own keys beside them. A value runs up to
    ''' the next " /key=", so it may hold spaces.
    ''' </summary>
    Public Class Resolution
        Protected mValues As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)

        Public Sub New()

        End Sub

        Public Sub New(ByVal context As String)
            Me.Parse(context)
        End Sub

        ''' <summary>
        ''' Replaces the pairs held with those of context; returns False when it holds none.
        ''' </summary>
        Protected Function Parse(ByVal context As String) As Boolean
            Me.mValues.Clear()
            If String.IsNullOrEmpty(context) Then
                Return False
            End If
            For Each m As Match In Regex.Matches(context, "/(?<key>[^\s=/]+)=(?<value>.*?)(?=\s+/[^\s=/]+=|\s*$)")
                Me.mValues(m.Groups("key").Value) = m.Groups("value").Value
            Next
            Return Me.mValues.Count > 0
        End Function

        ''' <summary>
        ''' Returns Nothing for a key the context does not hold.
        ''' </summary>
        Public Function GetValue(ByVal key As String) As String
            Return CStr(Me.mValues(key))
        End Function
    End Class

    ''' <summary>
    ''' The add-in's command string: the toolbar button and the outline's drop pass it to the
    ''' QueueMarkerEvent add-on, and it comes back as the marker event's context string.
    ''' </summary>
    Public Class ResolutionAddinCommand
        Inherits Resolution

        Private mSolutionID As String

        Public Property SolutionID() As String
            Get
                Return mSolutionID
            End Get
            Set(ByVal value As String)
                mSolutionID = value
            End Set
        End Property

        Public Sub SetValue(ByVal key As String, ByVal value As String)
            Me.mValues(key) = value
        End Sub

        ''' <summary>
        ''' The pairs in the order they were set, e.g. "/sid=Digital.NorbeLio /cmd=ConvertForPeltetro".
        ''' </summary>
        Public Function GetCommandString() As String
            Dim parts As New List(Of String)
            For Each key As String In Me.mValues.Keys
                parts.Add("/" & key & "=" & CStr(Me.mValues(key)))
            Next
            Return String.Join(" ", parts.ToArray())
        End Function

        ''' <summary>
        ''' Takes the pairs of a marker context string; returns False when it does not parse or its
        ''' "sid" is not SolutionID, i.e. the marker event belongs to another solution.
        ''' </summary>
        Public Function SetCommandString(ByVal context As String) As Boolean
            If Not Me.Parse(context) Then
                Return False
            End If
            Return Me.GetValue("sid") = Me.mSolutionID
        End Function
    End Class
End Namespace
