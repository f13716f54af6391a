' Loads the rows of the import table whose status is not 1, each joined to its status message,
' into the grid, optionally narrowed to one batch reference. The caller sets Server, Database,
' BatchReference and ShowNoErrorsMsg before calling LoadTable, then reads RowCount or table for
' the result. The clear button deletes rows straight from the database and closes the form.
Imports System.Data.SqlClient
Public Class ImportErrorScanner
    Public Server As String
    Public Database As String = "MultimaxImport"
    Public BatchReference As String
    Public ShowNoErrorsMsg As Boolean = True
    Public RowCount As Integer
    Public table As New DataTable
    Dim sql As String =
        "SELECT     MessageTable.Message, DataImportTable.* " &
        "FROM         MessageTable INNER JOIN " &
        "                      DataImportTable ON MessageTable.RecordStatus = DataImportTable.RecordStatus " &
        "WHERE     (DataImportTable.RecordStatus <> 1)"


    Private Sub ImportErrorScanner_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Public Sub LoadTable()
        Cursor.Current = Cursors.WaitCursor
        Try
            ' The batch filter goes in as a parameter rather than being spliced into the SQL text.
            If BatchReference <> "" Then sql += " and BatchReference = @BatchReference"
            Dim da As New SqlClient.SqlDataAdapter(sql, GetCnString(Server, Database, False, False, "", "", 15, False))
            If BatchReference <> "" Then da.SelectCommand.Parameters.AddWithValue("@BatchReference", BatchReference)

            da.Fill(table)

            ImportGrid.DataSource = table

            ' Column 0 is the joined Message column, widened so the error text is readable.
            ImportGrid.Columns(0).Width = 300

            RowCount = table.Rows.Count
            ' With ShowNoErrorsMsg off, the caller can check RowCount instead of seeing a popup.
            If RowCount = 0 AndAlso ShowNoErrorsMsg Then MsgBox("There are no import errors", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub ClearTable_Click(sender As Object, e As EventArgs) Handles ClearTable.Click
        Try
            Using cn = New SqlConnection(GetCnString(Server, Database, False, False, "", "", 15, False))
                cn.Open()
                ' This removes every row with a positive status, which includes status 1 rows that
                ' the grid never shows.
                Using cm = New SqlCommand("delete from DataImportTable where RecordStatus > 0", cn)
                    Dim count = cm.ExecuteNonQuery
                    MsgBox("Cleared " & count & " records", MsgBoxStyle.Information)
                End Using
            End Using
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

End Class
