Imports Microsoft.Office.Interop.Visio
Imports EXCreatePackage
Imports EXCreatePackage.Parts

''' <summary>
''' MainForm's register button, reached from the toolbar button.
''' </summary>
Public Class RegisterTest

    ''' <summary>
    ''' Opens MainForm on the page, puts file in its box and clicks Register; returns the dialogs
    ''' shown and whether the form was still open afterwards.
    ''' </summary>
    Private Shared Function Register(ByVal run As VisioRun, ByVal page As Page, ByVal file As String, _
                                     ByRef stillOpen As Boolean, ByVal ParamArray dialogs() As Action(Of Form)) As List(Of String)
        ' A ByRef parameter cannot be used inside a lambda, so the answer records the state in
        ' this local, which is copied to stillOpen after the click.
        Dim open As Boolean
        Dim answers As New List(Of Action(Of Form))
        answers.Add(Sub(f)
                        CType(f, MainForm).txtPkgName.Text = file
                        CType(f, MainForm).btnRegisterPkg.PerformClick()
                        ' This is read after Register's click returns: a registration that
                        ' succeeds closes the form, while an error or a cancel leaves it open.
                        open = f.Visible
                        f.Close()
                    End Sub)
        answers.AddRange(dialogs)
        ' Disposing stops the timer, but the Shown list returned stays readable.
        Using ui As New Answers(answers.ToArray())
            run.ClickButton(page.Document)
            stillOpen = open
            Return ui.Shown
        End Using
    End Function

    Private Shared Function PackageWithOnePart() As String
        Dim file As String = MainFormTest.NewPath()
        Dim pcf As New PackageFileCreate
        ' The package gets a header block and then one part block, so Blocks returns two entries
        ' before any registration.
        pcf.SavePackageFileNew(file, "Package")
        pcf.AddObject(New ShapeRect(0, 0, 10, 10))
        pcf.SavePackageFileAppend(file, "Earlier part")
        Return file
    End Function

    Private Shared Function Blocks(ByVal file As String) As List(Of PackageBlockObj)
        Dim list As New List(Of PackageBlockObj)
        Using reader As New IO.BinaryReader(IO.File.OpenRead(file))
            ' Each ReadBlock advances the reader past one block, so the loop ends at the end of
            ' the file.
            While reader.BaseStream.Position < reader.BaseStream.Length
                Dim block As New PackageBlockObj
                block.ReadBlock(reader)
                list.Add(block)
            End While
        End Using
        Return list
    End Function

    <Fact>
    Public Sub RegisterAppendsThePageAfterTheParts()
        Using run As New VisioRun
            Dim page As Page = ConversionTest.OutlinedPage(run)
            page.DrawRectangle(ConversionTest.X(10), ConversionTest.Y(30), ConversionTest.X(30), ConversionTest.Y(10)).Text = "Label"
            Dim file As String = PackageWithOnePart()
            ' Block 1 is the earlier part, kept to check that appending leaves it unchanged.
            Dim earlier() As Byte = Blocks(file)(1).blockData
            Dim stillOpen As Boolean

            ' The answers name the part, then dismiss the success box.
            Dim shown As List(Of String) = Register(run, page, file, stillOpen, Answers.Title("Page part"), Answers.Click("OK"))

            Assert.Equal({"Register the page: ", "Part name: ", Constants.ProductName & ": The part was registered in the package file."}, shown)
            Assert.False(stillOpen)
            Dim after As List(Of PackageBlockObj) = Blocks(file)
            Assert.Equal(3, after.Count)
            Assert.Equal(earlier, after(1).blockData)
            ' The new part's block holds 2 as a 16-bit value at byte 18.
            Assert.Equal(2, BitConverter.ToInt16(after(2).blockData, 18))
            ' Eighteen bytes from offset 22 are the nine UTF-16 characters of "Page part".
            Assert.Equal("Page part", System.Text.Encoding.Unicode.GetString(after(2).blockData, 22, 18))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterChecksThePackageFirst()
        Using run As New VisioRun
            Dim page As Page = ConversionTest.OutlinedPage(run)
            page.DrawRectangle(ConversionTest.X(10), ConversionTest.Y(30), ConversionTest.X(30), ConversionTest.Y(10))
            Dim stillOpen As Boolean

            ' An empty path is refused before any conversion; the error box is the second form
            ' shown.
            Assert.Equal("Error: Enter or choose a package file.", Register(run, page, "", stillOpen, Answers.Click("OK"))(1))

            Dim foreign As String = MainFormTest.NewPath()
            IO.File.WriteAllText(foreign, "not a package")
            Assert.Equal("Error: This file is not a package file.", Register(run, page, foreign, stillOpen, Answers.Click("OK"))(1))

            ' A missing file is created first, with the title dialog.
            Dim missing As String = MainFormTest.NewPath()
            ' The first Title answers the new-package dialog and the second names the part.
            Dim shown As List(Of String) = Register(run, page, missing, stillOpen, Answers.Title("New package"), _
                                                    Answers.Title("Page part"), Answers.Click("OK"))
            Assert.Equal("New package file: ", shown(1))
            ' The new file holds only its header and the page's part.
            Assert.Equal(2, Blocks(missing).Count)
        End Using
    End Sub

    <Fact>
    Public Sub CancelledOutOfFrameQuestionAppendsNothing()
        Using run As New VisioRun
            Dim page As Page = ConversionTest.OutlinedPage(run)
            ' The outline is 8 in (203.2 mm) wide, so a rectangle from 190 to 230 mm crosses its
            ' right edge.
            page.DrawRectangle(ConversionTest.X(190), ConversionTest.Y(30), ConversionTest.X(230), ConversionTest.Y(10))
            Dim file As String = PackageWithOnePart()
            Dim before() As Byte = IO.File.ReadAllBytes(file)
            Dim stillOpen As Boolean

            ' Cancel answers the outside-the-outline question, which comes after the part name
            ' dialog, third among the forms shown.
            Dim shown As List(Of String) = Register(run, page, file, stillOpen, Answers.Title("Page part"), Answers.Click("Cancel"))

            Assert.Equal(Constants.ProductName & ": Some shapes lie outside the outline. Register the page anyway?", shown(2))
            Assert.True(stillOpen)
            ' The file's bytes are compared whole, so nothing may have been appended.
            Assert.Equal(before, IO.File.ReadAllBytes(file))
        End Using
    End Sub

    <Fact>
    Public Sub FailedAppendShowsTheLibrarysMessage()
        Using run As New VisioRun
            Dim page As Page = ConversionTest.OutlinedPage(run)
            ' The page holds only the outline, so the conversion yields no part and the package
            ' library's own message is shown.
            Dim file As String = PackageWithOnePart()
            Dim stillOpen As Boolean

            Dim shown As List(Of String) = Register(run, page, file, stillOpen, Answers.Title("Page part"), Answers.Click("OK"))

            Assert.Equal(Constants.ProductName & ": There are no parts to append.", shown(2))
            Assert.True(stillOpen)
        End Using
    End Sub
End Class
