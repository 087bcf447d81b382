''' <summary>
''' When a conversion reads more than one book, the same table can be read twice. This form lists
''' the table headers and ticks each one whose report and code came earlier in the list, so that
''' the caller deletes the ticked pages.
''' </summary>
Public Class frmCheckMultipleBook
    Inherits Form

    Private ReadOnly lstHeader As New CheckedListBox
    Private ReadOnly btnOK As New Button
    Private ReadOnly btnCancel As New Button
    ''' <summary>"ReportId;UserCode;PageNo" of each line of lstHeader.</summary>
    Private ReadOnly msKeys As New List(Of String)

    Public Sub New()
        Text = "複数ブックの重複確認"
        ClientSize = New Drawing.Size(480, 320)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        lstHeader.SetBounds(12, 12, 456, 260)
        lstHeader.CheckOnClick = True
        btnOK.SetBounds(312, 284, 75, 24)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnCancel.SetBounds(393, 284, 75, 24)
        btnCancel.Text = "キャンセル"
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lstHeader, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The headers to delete, joined with ",", each "ReportId;UserCode;PageNo"; "" for none, when
    ''' fewer than two of the books in gsXlsFileNames exist, or when Cancel closes the form. With
    ''' gbDebugMultiBookAutoSelect set it returns the ticked headers without showing the form.
    ''' </summary>
    Public Function CheckMultipleBook(ByRef sDocumentName(,) As String) As String
        Dim lBooks As Integer = 0
        Dim sCode() As String
        Dim sKey As String
        Dim sChecked As New List(Of String)

        For Each sFile As String In gsXlsFileNames
            If Dir(sFile) <> "" Then lBooks = lBooks + 1
        Next
        If lBooks < 2 Then Return ""

        Using dt As DataTable = Database.DataTable("SELECT ReportId, UserCode, PageNo FROM PdfStreamHead WHERE LineNo=0 AND ReportId>4 ORDER BY ReportId, ReportNo, PageNo")
            For Each dr As DataRow In dt.Rows
                ' "第,号代価表" and code 3 give 第3号代価表.
                sCode = Split(sDocumentName(1, dr("ReportId")), ",")
                ReDim Preserve sCode(1)
                sKey = dr("ReportId") & ";" & ThatsNull(dr("UserCode"))
                lstHeader.Items.Add(sDocumentName(0, dr("ReportId")) & "  " & sCode(0) & ThatsNull(dr("UserCode")) & sCode(1) & "  " & dr("PageNo") & "ページ", _
                                    msKeys.Exists(Function(s) s.StartsWith(sKey & ";")))
                msKeys.Add(sKey & ";" & dr("PageNo"))
            Next
        End Using

        If Not gbDebugMultiBookAutoSelect AndAlso ShowDialog(gfrmParent) <> DialogResult.OK Then Return ""
        For Each n As Integer In lstHeader.CheckedIndices
            sChecked.Add(msKeys(n))
        Next
        Return Join(sChecked.ToArray(), ",")
    End Function
End Class
