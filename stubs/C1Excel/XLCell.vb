' Stand-in for ComponentOne's C1.C1Excel library, which is not served: one cell's value.

Public Class XLCell
    Public Property Value As Object

    ''' <summary>The value as text, "" when the cell is empty.</summary>
    Public ReadOnly Property Text As String
        Get
            If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return ""
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property
End Class
