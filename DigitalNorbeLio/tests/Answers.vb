Imports System.Reflection

''' <summary>
''' Closes what the code under test opens. Each form that opens is handed, in order, to the next
''' answer, which runs from the form's message queue and so may open dialogs of its own; a form
''' with no answer left is closed. Shown records "caption: message" for each form, in order.
''' </summary>
Friend Class Answers
    Implements IDisposable

    Private WithEvents mTimer As New Timer With {.Interval = 50}
    Private mAnswers As Queue(Of Action(Of Form))
    Private mHandled As New HashSet(Of Form)
    Public ReadOnly Shown As New List(Of String)

    Public Sub New(ByVal ParamArray answers() As Action(Of Form))
        mAnswers = New Queue(Of Action(Of Form))(answers)
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If mHandled.Contains(f) OrElse Not f.Visible Then Continue For
            mHandled.Add(f)
            Shown.Add(f.Text & ": " & MessageText(f))
            If mAnswers.Count > 0 Then
                f.BeginInvoke(mAnswers.Dequeue(), f)
            Else
                f.BeginInvoke(New Action(AddressOf f.Close))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The text of a message box (Mono's message box form keeps it in a field), else "".
    ''' </summary>
    Private Shared Function MessageText(ByVal f As Form) As String
        Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If field Is Nothing Then Return ""
        Return CStr(field.GetValue(f))
    End Function

    Public Shared Function Controls(ByVal parent As Control) As IEnumerable(Of Control)
        Dim all As New List(Of Control)
        For Each c As Control In parent.Controls
            all.Add(c)
            all.AddRange(Controls(c))
        Next
        Return all
    End Function

    ''' <summary>
    ''' An answer that clicks the button of that text.
    ''' </summary>
    Public Shared Function Click(ByVal text As String) As Action(Of Form)
        Return Sub(f) CType(Controls(f).First(Function(c) TypeOf c Is Button AndAlso c.Text = text), Button).PerformClick()
    End Function

    ''' <summary>
    ''' An answer to a file dialog: types the file name and clicks Open or Save.
    ''' </summary>
    Public Shared Function ChooseFile(ByVal fileName As String) As Action(Of Form)
        Return Sub(f)
                   Controls(f).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                   Controls(f).OfType(Of Button).First(Function(c) c.Text = "Open" OrElse c.Text = "Save").PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' An answer to NewFileDialog or PartsNameDialog: types the title and clicks OK.
    ''' </summary>
    Public Shared Function Title(ByVal text As String) As Action(Of Form)
        Return Sub(f)
                   Controls(f).OfType(Of TextBox).First().Text = text
                   Click("OK")(f)
               End Sub
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class
