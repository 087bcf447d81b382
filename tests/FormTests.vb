''' <summary>The format dialog and the multiple-book check, driven from the test while the conversion shows them.</summary>
Public Class FormTests
    Inherits ConversionTest

    ''' <summary>Runs action on the open form of type T once the conversion shows it.</summary>
    Private Shared Sub WhenShown(Of T As Form)(action As Action(Of T))
        ' The timer runs the check at 50 ms intervals. The handler must be registered before
        ' Convert is called, because the tests read what the action captured as soon as Convert
        ' returns.
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 ' With T = Form, any open form matches, which is how the
                                 ' unusable-database test catches whatever window the failure
                                 ' brings up.
                                 Dim frm As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                 ' Nothing happens until the form exists and is visible, so the
                                 ' action never touches a form that is still being built. The
                                 ' timer keeps polling until then.
                                 If frm Is Nothing OrElse Not frm.Visible Then Return
                                 ' The timer is disposed before the action runs so that later
                                 ' ticks cannot run the action a second time while the form is
                                 ' still open.
                                 tmr.Dispose()
                                 action(frm)
                             End Sub
        tmr.Start()
    End Sub

    <Fact>
    Public Sub FormatDialogConvertsWithTheChosenId()
        ' The handler fills this in. If the dialog never opens it stays Nothing, and the assertion
        ' below fails.
        Dim sOffered() As String = Nothing
        WhenShown(Of frmDefOpen)(Sub(frm)
                                     ' Single() throws unless the dialog holds exactly one
                                     ' ListBox.
                                     Dim lst As ListBox = frm.Controls.OfType(Of ListBox)().Single()
                                     sOffered = lst.Items.Cast(Of String)().ToArray()
                                     ' The items were cast to String above, so the id can be
                                     ' selected by its text.
                                     lst.SelectedItem = "9440002"
                                     ' Clicking the accept button confirms the selection and
                                     ' closes the dialog, which lets the blocked conversion carry
                                     ' on with that id.
                                     frm.AcceptButton.PerformClick()
                                 End Sub)

        ' In these tests, an empty format id is what makes the conversion bring up the format
        ' dialog.
        Assert.Equal(0, Convert(ConverterTests.BreakdownBook(), "breakdown.xlsx", ""))

        Assert.Equal({"9082191", "9270009", "9271401", "9271402", "9271405", "9330001", "9440001", "9440002"}, sOffered)
        Assert.False(Reporter.Cancel)
        ' The result is seven rows, the same count RuleTests gets when it passes 9440002 directly.
        Assert.Equal(7, Rows().Length)
    End Sub

    <Fact>
    Public Sub CancelledFormatDialogLeavesThePreviousRows()
        ' This first conversion passes an id, so no dialog opens, and it leaves rows in the work
        ' database.
        Assert.Equal(0, Convert(ConverterTests.EstimaBook(), "estima.xlsx", "9440001"))
        WhenShown(Of frmDefOpen)(Sub(frm) frm.CancelButton.PerformClick())

        ' The return value is not checked here; only the state left behind matters.
        Convert(ConverterTests.BreakdownBook(), "breakdown.xlsx", "")

        Assert.True(Reporter.Cancel)
        ' The four rows from the first conversion are still there, so cancelling the dialog must
        ' not clear or overwrite the work database.
        Assert.Equal(4, Rows().Length)
    End Sub

    <Fact>
    Public Sub UnusableWorkDatabaseReturnsAnErrorAfterItsMessage()
        Dim sMessage As String = Nothing
        ' A directory at the database file's path means the file cannot be opened as a database.
        IO.Directory.CreateDirectory(WorkDb)
        WhenShown(Of Form)(Sub(frm)
                               sMessage = frm.Text
                               ' Closing the message form lets Convert return its error code.
                               frm.Close()
                           End Sub)

        Assert.NotEqual(0, Convert(ConverterTests.BreakdownBook(), "breakdown.xlsx", "9440002"))

        Assert.Equal("確認メッセージ", sMessage)
    End Sub

    ''' <summary>Saves the 施工代価表 book with a table code repeated on its third page beside the main book.</summary>
    Private Sub SaveSecondBook()
        ' The third page repeats the first table's name. The file sits in the same folder where
        ' Convert saves est.xlsx.
        ConverterTests.DrawingBook("施工1号表", "施工2号表", "施工1号表").Save(IO.Path.Combine(Folder, "est(設計図書).xlsx"))
    End Sub

    <Fact>
    Public Sub RepeatedTableOfASecondBookIsRemovedWhenAutoSelected()
        ' No dialog handler is registered for this lFlg 1 run. The three tables give three header
        ' rows.
        Assert.Equal(0, Convert(ConverterTests.DrawingBook("施工1号表", "施工2号表", "施工1号表"), "est.xlsx", "9330001", 1))
        ' Rows with LineNo=0 are the table headers, keyed as ReportId/ReportNo/LineNo/PageNo.
        Assert.Equal({"6/1/0/1", "6/2/0/2", "6/3/0/3"}, Rows("LineNo=0").Select(AddressOf Key))

        SaveSecondBook()
        Assert.Equal(0, Convert(ConverterTests.DrawingBook("施工1号表"), "est.xlsx", "9330001", 1))

        ' Only pages 1 and 2 remain. Nothing is left from page 3, which held the repeated table.
        Assert.Equal({"6/1/0/1", "6/1/1/1", "6/2/0/2", "6/2/1/2"}, Rows("ReportId=6 AND LineNo>-1").Select(AddressOf Key))
    End Sub

    <Fact>
    Public Sub MultipleBookFormTicksRepeatedTablesAndOkRemovesThem()
        Dim sListed() As String = Nothing
        SaveSecondBook()
        WhenShown(Of frmCheckMultipleBook)(Sub(frm)
                                               Dim lst As CheckedListBox = frm.Controls.OfType(Of CheckedListBox)().Single()
                                               ' Each item is recorded as "text|checked" so both
                                               ' the label and its tick are compared.
                                               sListed = Enumerable.Range(0, lst.Items.Count).Select(Function(n) lst.Items(n).ToString() & "|" & lst.GetItemChecked(n)).ToArray()
                                               ' The tick states are left as the form set them
                                               ' before clicking OK.
                                               frm.AcceptButton.PerformClick()
                                           End Sub)

        ' With lFlg left at 0, the multiple-book form is shown.
        Assert.Equal(0, Convert(ConverterTests.DrawingBook("施工1号表"), "est.xlsx", "9330001"))

        ' Only the page-3 entry, which repeats 第1号表, starts out ticked.
        Assert.Equal({"施工代価表  施工 第1号表  1ページ|False", "施工代価表  施工 第2号表  2ページ|False", "施工代価表  施工 第1号表  3ページ|True"}, sListed)
        Assert.Equal({"6/1/0/1", "6/2/0/2"}, Rows("LineNo=0").Select(AddressOf Key))
    End Sub
End Class
