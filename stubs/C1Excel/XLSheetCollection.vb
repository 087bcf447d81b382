' Stand-in for ComponentOne's C1.C1Excel library, which is not served: the sheets of a C1XLBook.

Public Class XLSheetCollection
    Private ReadOnly mSheets As New List(Of XLSheet)

    Public ReadOnly Property Count As Integer
        Get
            Return mSheets.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As XLSheet
        Get
            Return mSheets(index)
        End Get
    End Property

    ''' <summary>The sheet with that name, or Nothing where no sheet has it.</summary>
    Default Public ReadOnly Property Item(name As String) As XLSheet
        Get
            Return mSheets.Find(Function(s) s.Name = name)
        End Get
    End Property

    Friend Sub Add(sheet As XLSheet)
        mSheets.Add(sheet)
    End Sub

    Friend Sub Clear()
        mSheets.Clear()
    End Sub
End Class
