<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.btnRegisterPkg = New System.Windows.Forms.Button()
        Me.btnNewFile = New System.Windows.Forms.Button()
        Me.btnOpenFile = New System.Windows.Forms.Button()
        Me.txtPkgName = New System.Windows.Forms.TextBox()
        Me.lblPkgName = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnRegisterPkg
        '
        resources.ApplyResources(Me.btnRegisterPkg, "btnRegisterPkg")
        Me.btnRegisterPkg.Name = "btnRegisterPkg"
        Me.btnRegisterPkg.UseVisualStyleBackColor = True
        '
        'btnNewFile
        '
        resources.ApplyResources(Me.btnNewFile, "btnNewFile")
        Me.btnNewFile.Name = "btnNewFile"
        Me.btnNewFile.UseVisualStyleBackColor = True
        '
        'btnOpenFile
        '
        resources.ApplyResources(Me.btnOpenFile, "btnOpenFile")
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.UseVisualStyleBackColor = True
        '
        'txtPkgName
        '
        resources.ApplyResources(Me.txtPkgName, "txtPkgName")
        Me.txtPkgName.Name = "txtPkgName"
        '
        'lblPkgName
        '
        resources.ApplyResources(Me.lblPkgName, "lblPkgName")
        Me.lblPkgName.Name = "lblPkgName"
        '
        'MainForm
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnRegisterPkg)
        Me.Controls.Add(Me.btnNewFile)
        Me.Controls.Add(Me.btnOpenFile)
        Me.Controls.Add(Me.txtPkgName)
        Me.Controls.Add(Me.lblPkgName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "MainForm"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnRegisterPkg As System.Windows.Forms.Button
    Friend WithEvents btnNewFile As System.Windows.Forms.Button
    Friend WithEvents btnOpenFile As System.Windows.Forms.Button
    Friend WithEvents txtPkgName As System.Windows.Forms.TextBox
    Friend WithEvents lblPkgName As System.Windows.Forms.Label
End Class
