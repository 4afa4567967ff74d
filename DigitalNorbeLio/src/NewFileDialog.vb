''' <summary>
''' Modal dialog that collects a package title for CreateNewFile, which reads txtTitle after
''' ShowDialog returns. A title longer than 64 characters makes OK show TitleLengthError and keep
''' the dialog open. An accepted title, or Cancel, sets the matching DialogResult and closes the
''' dialog.
''' </summary>
Public Class NewFileDialog
    Private mResource As Digital.NorbeLio.GlobalizationWrapper.LoadXML

    Public Sub New(ByVal resource As Digital.NorbeLio.GlobalizationWrapper.LoadXML)

        ' この呼び出しはデザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.mResource = resource
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        If Me.txtTitle.Text.Length > 64 Then
            MessageBox.Show(Me.mResource.Item("TitleLengthError"), Me.mResource.Item("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
