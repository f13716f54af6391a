Option Explicit On
Option Strict On

Friend Class ListViewComparer
    Implements IComparer

    Private m_ColumnNumber As Integer
    Private m_SortOrder As SortOrder

    ' The class constructor tells the object to
    ' sort on a particular column And sort order.
    Public Sub New(ByVal column_number As Integer, ByVal sort_order As SortOrder)
        m_ColumnNumber = column_number
        m_SortOrder = sort_order
    End Sub

    ''' <summary>
    ''' The column is compared as numbers when both cells are numeric, as dates when both parse as
    ''' dates, and as text otherwise. For example, "9" and "10" sort 9 before 10, whereas as text
    ''' "10" would come first.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Get the values as Double to sort numbers
        ' such as 9 and 10 correctly.

        Dim item_x As ListViewItem = CType(x, ListViewItem)
        Dim item_y As ListViewItem = CType(y, ListViewItem)
        Dim str_x As String
        ' A row with fewer subitems than the sort column is treated as an empty cell.
        If item_x.SubItems.Count <= m_ColumnNumber Then
            str_x = ""
        Else
            str_x = item_x.SubItems(m_ColumnNumber).Text
        End If

        Dim str_y As String
        If item_y.SubItems.Count <= m_ColumnNumber Then
            str_y = ""
        Else
            str_y = item_y.SubItems(m_ColumnNumber).Text
        End If

        ' Return the comparison depending on which list we want first
        If m_SortOrder = SortOrder.Ascending Then
            ' Both values must pass for the numeric path. Empty cells are not numeric, so a row
            ' with an empty cell falls back to text comparison.
            If IsNumeric(str_x) And IsNumeric(str_y) Then
                Return CDbl(str_x).CompareTo(CDbl(str_y))
            ElseIf IsDate(str_x) And IsDate(str_y) Then
                Return Date.Parse(str_x).CompareTo(Date.Parse(str_y))
            Else
                Return [String].Compare(str_x, str_y)
            End If
        Else
            ' For descending order the same three tests are used, with the operands swapped.
            If IsNumeric(str_x) And IsNumeric(str_y) Then
                Return CDbl(str_y).CompareTo(CDbl(str_x))
            ElseIf IsDate(str_x) And IsDate(str_y) Then
                Return Date.Parse(str_y).CompareTo(Date.Parse(str_x))
            Else
                Return [String].Compare(str_y, str_x)
            End If
        End If

    End Function

End Class
