Imports Microsoft.Office.Interop.Visio
Imports EXCreatePackage

''' <summary>
''' MainForm's open and new buttons, reached from the toolbar button.
''' </summary>
Public Class MainFormTest

    ''' <summary>
    ''' Only the path is made; no file is created.
    ''' </summary>
    Friend Shared Function NewPath() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pkg")
    End Function

    ''' <summary>
    ''' Opens MainForm from the toolbar button of a page with an outline, runs onForm on it, then
    ''' closes it if it is still open.
    ''' </summary>
    Friend Shared Function WithMainForm(ByVal run As VisioRun, ByVal onForm As Action(Of MainForm), _
                                        ByVal ParamArray dialogs() As Action(Of Form)) As Answers
        Dim doc As Document = run.OpenTemplate()
        ' The outline is needed, since the toolbar button is clicked on a page that carries one.
        run.DropOutline(doc.Pages(1), 4, 2, 1, 1)
        Dim answers As New List(Of Action(Of Form))
        ' MainForm is the first form to open, so it takes this answer. Its button clicks open
        ' dialogs that are answered in turn by the dialogs passed in; the form is closed after
        ' onForm runs.
        answers.Add(Sub(f)
                        onForm(CType(f, MainForm))
                        f.Close()
                    End Sub)
        answers.AddRange(dialogs)
        ' The caller disposes the returned Answers to stop its timer.
        Dim ui As New Answers(answers.ToArray())
        run.ClickButton(doc)
        Return ui
    End Function

    <Fact>
    Public Sub OpenPutsThePathInTheBox()
        Dim file As String = NewPath()
        ' The empty file exists, so the Open dialog accepts the name.
        IO.File.WriteAllText(file, "")
        Dim shown As String = Nothing
        Using run As New VisioRun, ui As Answers = WithMainForm(run, Sub(f)
                                                                       f.btnOpenFile.PerformClick()
                                                                       shown = f.txtPkgName.Text
                                                                   End Sub, Answers.ChooseFile(file))
            Assert.Equal(file, shown)
        End Using
    End Sub

    <Fact>
    Public Sub NewWritesAPackageWithATitleOf64AtMost()
        Dim file As String = NewPath()
        Dim shown As String = Nothing
        Using run As New VisioRun, ui As Answers = WithMainForm(run, _
                Sub(f)
                    f.btnNewFile.PerformClick()
                    shown = f.txtPkgName.Text
                End Sub, _
                Answers.ChooseFile(file), _
                Sub(f)
                    ' The 65-character title raises an error box from inside OK's click, and the
                    ' next answer closes it. The same dialog then takes 64 characters, which it
                    ' accepts.
                    Answers.Title(New String("x"c, 65))(f)
                    Answers.Title(New String("x"c, 64))(f)
                End Sub, _
                Answers.Click("OK"))
            Assert.Equal(file, shown)
            Assert.Equal(3, New PackageFileCreate().GetPackageType(file))
            ' Shown holds MainForm, the file dialog, the title dialog and then the error box, at
            ' index 3.
            Assert.Equal("Error: Enter at most 64 characters.", ui.Shown(3))
        End Using
    End Sub

    <Fact>
    Public Sub CancelledTitleCreatesNothing()
        Dim file As String = NewPath()
        Dim shown As String = Nothing
        Using run As New VisioRun, ui As Answers = WithMainForm(run, _
                Sub(f)
                    f.btnNewFile.PerformClick()
                    shown = f.txtPkgName.Text
                End Sub, _
                Answers.ChooseFile(file), Answers.Click("Cancel"), Answers.Click("OK"))
            Assert.Equal("", shown)
            ' Cancelling the title leaves no file on disk and puts an error box fourth in Shown.
            Assert.False(IO.File.Exists(file))
            Assert.Equal("Error: The package file was not created.", ui.Shown(3))
        End Using
    End Sub
End Class
