''' <summary>
''' テスト用書式選択フォーム: lists the format definitions that InitDefList or InitDefListCsv filled
''' just before it opens. DefId is the chosen id; Cancel is True unless OK closed it.
''' </summary>
Public Class frmDefOpen
    Inherits Form

    Private ReadOnly lstDef As New ListBox
    Private WithEvents btnOK As New Button
    Private ReadOnly btnCancel As New Button
    Private msDefId As String = ""
    Private mbCancel As Boolean = True

    Public Sub New()
        Text = "書式選択"
        ClientSize = New Drawing.Size(280, 240)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        lstDef.SetBounds(12, 12, 256, 180)
        btnOK.SetBounds(112, 204, 75, 24)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnCancel.SetBounds(193, 204, 75, 24)
        btnCancel.Text = "キャンセル"
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lstDef, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        If gsDefList IsNot Nothing Then lstDef.Items.AddRange(gsDefList)
        If lstDef.Items.Count > 0 Then lstDef.SelectedIndex = 0
    End Sub

    ''' <summary>The chosen format definition id.</summary>
    Public ReadOnly Property DefId() As String
        Get
            Return msDefId
        End Get
    End Property

    ''' <summary>True unless OK closed the form.</summary>
    Public ReadOnly Property Cancel() As Boolean
        Get
            Return mbCancel
        End Get
    End Property

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        msDefId = ThatsNull(lstDef.SelectedItem)
        mbCancel = False
    End Sub
End Class
