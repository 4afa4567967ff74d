' Drives the form that registers the active Visio page as a part in a package file. The path in
' txtPkgName can be set by browsing for an existing file, by creating a new one through
' CreateNewFile, or by typing it. btnRegisterPkg then checks the path, creates the file if it is
' missing, verifies the package type, asks for a part name, builds the package from the page and
' appends it. Every caption and message is looked up by key in the shared LoadXML resource passed
' to the constructor.
Imports Visio = Microsoft.Office.Interop.Visio
Imports EXCreatePackage
Imports System.IO

Public Class MainForm
    Protected mActivePage As Visio.Page
    Protected mResource As GlobalizationWrapper.LoadXML

    Public Sub New(ByVal activePage As Visio.Page, ByVal resource As GlobalizationWrapper.LoadXML)

        ' この呼び出しはデザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.mActivePage = activePage
        Me.mResource = resource
    End Sub

    Private Sub btnOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        Dim fd As New OpenFileDialog()
        Dim strFileName As String

        fd.Title = Me.mResource.Item("OpenPackageFileDialog")
        fd.Filter = Me.mResource.Item("OpenPackageFileDialogFilter")
        fd.CheckFileExists = True

        ' Lets pending window messages, such as repaints from the click, run before the modal
        ' dialog takes over.
        Application.DoEvents()

        ' Any result other than OK, Cancel included, leaves the path box unchanged.
        If fd.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            fd.Dispose()
            Exit Sub
        End If

        strFileName = fd.FileName
        fd.Dispose()

        Application.DoEvents()
        Me.txtPkgName.Text = strFileName

    End Sub

    Private Sub btnNewFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewFile.Click

        Dim sfd As New SaveFileDialog()
        Dim strFileName As String

        sfd.Title = Me.mResource.Item("SavePackageFileDialog")
        sfd.FileName = ""
        sfd.Filter = Me.mResource.Item("SavePackageFileDialogFilter")
        ' Turned off so the dialog accepts a name for a file that does not exist yet.
        sfd.CheckFileExists = False

        Application.DoEvents()

        If sfd.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            sfd.Dispose()
            Exit Sub
        End If

        strFileName = sfd.FileName
        sfd.Dispose()

        Application.DoEvents()

        ' CreateNewFile returns False both when its title dialog is cancelled and when saving
        ' fails. Either case shows PackageFileNotCreated here, and a failed save first shows its
        ' own error.
        If Me.CreateNewFile(strFileName) Then
            Me.txtPkgName.Text = strFileName
        Else
            MessageBox.Show(Me.mResource.Item("PackageFileNotCreated"), Me.mResource.Item("Error"), _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub

    ''' <summary>
    ''' The parts name dialog and the page wrapper are created before any check, so every early exit
    ''' below must dispose pd itself.
    ''' </summary>
    Private Sub btnRegisterPkg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegisterPkg.Click
        Dim strTitle As String

        ' 部品の名称入力ダイアログを用意する
        Dim pd As New PartsNameDialog(Me.mResource)

        ' アクティブとなっているページを取得する
        Dim VisioPage As New Digital.NorbeLio.PageWrapper.Page(Me.mActivePage, Me.mResource)

        ' カーソルを保存
        Dim currentCursor As Cursor = Cursor.Current

        ' パッケージファイル名の入力をチェックする
        If Me.txtPkgName.Text.Length < 1 Then

            MessageBox.Show(Me.mResource.Item("PackageFileNotInput"), Me.mResource.Item("Error"), _
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            pd.Dispose()
            Exit Sub

        End If

        ' パッケージファイルが存在しないときは、新規作成する
        If Not File.Exists(Me.txtPkgName.Text) Then
            ' ファイル作成に失敗したならば、ここで終了
            If Not Me.CreateNewFile(Me.txtPkgName.Text) Then

                ' Reached when the typed path did not exist and CreateNewFile was cancelled or
                ' could not save.
                MessageBox.Show(Me.mResource.Item("PackageFileNotCreated"), Me.mResource.Item("Error"), _
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                pd.Dispose()
                Exit Sub

            End If
        End If

        Application.DoEvents()

        ' パッケージタイプを確認する
        Dim pcf As EXCreatePackage.PackageFileCreate = New EXCreatePackage.PackageFileCreate()
        Dim packageType As Integer = pcf.GetPackageType(Me.txtPkgName.Text)
        ' パッケージタイプを3自体が、NorbeLioで使われるパッケージファイルを意味している
        If packageType <> EXCreatePackage.PackageFileCreate.PackageType Then
            ' The file exists, but its type differs from the constant
            ' PackageFileCreate.PackageType, so it is refused.
            MessageBox.Show(Me.mResource.Item("InvalidPackage"), Me.mResource.Item("Error"), _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            pd.Dispose()
            Exit Sub
        End If

        Application.DoEvents()

        ' 入力ダイアログを表示する
        ' キャンセルされたときは中断する
        If pd.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
            pd.Dispose()
            Exit Sub
        End If

        ' OK ボタンが押されたときは部品名称を取得する
        strTitle = pd.txtTitle.Text
        ' ダイアログを閉じる
        pd.Dispose()

        ' The controls stay locked while the package is built. The Finally restores them and the
        ' cursor on every path, including an exception and the Me.Close after success.
        Try

            ' ここまで来たならば作成開始
            ' 作成中にコンバートボタンを押せないようにする
            Me.btnRegisterPkg.Enabled = False
            Me.btnOpenFile.Enabled = False
            Me.btnNewFile.Enabled = False
            Me.txtPkgName.ReadOnly = True

            ' カーソルを砂時計型にする
            Me.Cursor = Cursors.WaitCursor

            ' When building from the page fails, no message is shown here and the form stays open
            ' for another try.
            Dim success As Boolean = VisioPage.PackageFileCreate(pcf)
            If success Then
                ' 一時ディレクトリを消去する
                _Shared.DeleteDirectory(_Shared.GetAppFolderPath() & Constants.tempDirName)

                ' パッケージファイルに追加する
                Dim addFlag As Boolean = pcf.SavePackageFileAppend(Me.txtPkgName.Text, strTitle)
                ' A failed append shows the component's own error text and leaves the form open;
                ' only a successful append closes it.
                If addFlag = False Then
                    MessageBox.Show(pcf.lastErrorMsg, Constants.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show(Me.mResource.Item("PackageRegisterCompleted"), Constants.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' 終了処理
                    Me.Close()
                End If
            End If

        Finally

            If Not IsNothing(pcf) Then
                ' Called whether or not the build and the append succeeded.
                pcf.ResetObject()
            End If

            ' 作成終了後はコンバートボタンを押せるようにする
            Me.txtPkgName.ReadOnly = False
            Me.btnRegisterPkg.Enabled = True
            Me.btnOpenFile.Enabled = True
            Me.btnNewFile.Enabled = True

            ' カーソルを元に戻す
            Me.Cursor = currentCursor
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a package title, then creates the file. Returns False with no message on cancel, or
    ''' after showing lastErrorMsg when saving fails.
    ''' </summary>
    Private Function CreateNewFile(ByVal FileName As String) As Boolean
        Dim strTitle As String

        Dim ndia As New NewFileDialog(Me.mResource)

        If ndia.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            ' Assigning to the function name sets the return value before Exit Function.
            CreateNewFile = False
            ndia.Dispose()
            Exit Function
        End If

        ' タイトルの再取得
        strTitle = ndia.txtTitle.Text
        ndia.Dispose()

        ' 新規にパッケージファイルを作成する
        Dim pcf As New EXCreatePackage.PackageFileCreate()

        Dim saveFlag As Boolean = pcf.SavePackageFileNew(FileName, strTitle)
        Application.DoEvents()
        If saveFlag = False Then
            MessageBox.Show(pcf.lastErrorMsg, Constants.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

End Class
