Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports GalvaRa
Imports Xunit

''' <summary>
''' Runs against the SQL Server stand-in (stubs/sqlserver) that test.sh starts at $GALVARA_SQL_SERVER;
''' it hands the SQL to SQLite.
''' </summary>
Public Class SQLServerAccessTests

    ''' <summary>
    ''' The table name is unique per test instance, so each test works on its own three rows.
    ''' </summary>
    Private ReadOnly msConnection As String = "Server=" & Environment.GetEnvironmentVariable("GALVARA_SQL_SERVER") & ";Database=galvara;User ID=tester;Password=secret;Encrypt=false"
    Private ReadOnly msTable As String = "people_" & Guid.NewGuid().ToString("N")

    Public Sub New()
        SQLServerAccess.ExecuteCommand(msConnection, "CREATE TABLE " & msTable & " (id INTEGER, name TEXT, born TEXT, score REAL, active INT)", Nothing, SQLServerAccess.enuReturn.NoReturn, CommandType.Text)
        ' The second row has no birth date; it is stored as NULL through DBNull.
        For Each oPerson In {New Object() {1, "Ann", New Date(1990, 5, 17), 2.5, True}, New Object() {2, "Bob", DBNull.Value, 4.0, False}, New Object() {3, "Cy", New Date(2001, 1, 2), 9.25, True}}
            Dim lstParameters As New List(Of SqlParameter) From {New SqlParameter("@Id", oPerson(0)), New SqlParameter("@Name", oPerson(1)),
                New SqlParameter("@Born", oPerson(2)), New SqlParameter("@Score", oPerson(3)), New SqlParameter("@Active", oPerson(4))}
            ' Each insert must report exactly one affected row.
            Assert.Equal(1, SQLServerAccess.ExecuteCommand(msConnection, "INSERT INTO " & msTable & " VALUES (@Id, @Name, @Born, @Score, @Active)", lstParameters, SQLServerAccess.enuReturn.RowsAffected, CommandType.Text))
        Next
    End Sub

    <Fact>
    Public Sub TextCommandsWithParameters()
        ' A parameter name without the at sign still binds. The IS NULL clause brings in the
        ' inactive row that has no date.
        Dim dt As DataTable = SQLServerAccess.ExecuteCommand(msConnection, "SELECT id, name, born, score FROM " & msTable & " WHERE active = @Active OR born IS NULL ORDER BY id DESC",
                                                             New List(Of SqlParameter) From {New SqlParameter("Active", True)}, SQLServerAccess.enuReturn.DataTable, CommandType.Text)
        Assert.Equal({"id", "name", "born", "score"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"Cy", "Bob", "Ann"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("name")))
        ' The date comes back as the text that was stored, not as a Date.
        Assert.Equal("2001-01-02 00:00:00", dt.Rows(0)("born"))
        Assert.Equal(DBNull.Value, dt.Rows(1)("born"))
        Assert.Equal(9.25, dt.Rows(0)("score"))

        ' The last argument is a timeout. Scores 4.0 and 9.25 exceed 3, giving a count of 2.
        Assert.Equal(2, SQLServerAccess.ExecuteCommand(msConnection, "SELECT COUNT(*) FROM " & msTable & " WHERE score > @Min",
                                                       New List(Of SqlParameter) From {New SqlParameter("@Min", 3L)}, SQLServerAccess.enuReturn.FirstResult, CommandType.Text, 5))
        ' Every row except id 2 is updated, so two rows are affected.
        Assert.Equal(2, SQLServerAccess.ExecuteCommand(msConnection, "UPDATE " & msTable & " SET score = 0 WHERE id <> @Id",
                                                       New List(Of SqlParameter) From {New SqlParameter("@Id", 2)}, SQLServerAccess.enuReturn.RowsAffected, CommandType.Text))
    End Sub

    <Fact>
    Public Sub StoredProcedureWithParameters()
        Dim sProcedure = "rename_" & msTable
        ' The procedure is created as text. The call below omits the command type, and the name
        ' alone runs the procedure.
        SQLServerAccess.ExecuteCommand(msConnection, "CREATE PROCEDURE dbo." & sProcedure & " @Id INT, @Name NVARCHAR(50) AS UPDATE " & msTable & " SET name = @Name WHERE id = @Id; SELECT name FROM " & msTable & " WHERE id = @Id",
                                       Nothing, SQLServerAccess.enuReturn.NoReturn, CommandType.Text)
        Dim dt As DataTable = SQLServerAccess.ExecuteCommand(msConnection, sProcedure, New List(Of SqlParameter) From {New SqlParameter("@Id", 2), New SqlParameter("@Name", "Bea")}, SQLServerAccess.enuReturn.DataTable)
        ' Only the final SELECT's row comes back, holding the new name.
        Assert.Equal("Bea", dt.Rows.Cast(Of DataRow).Single()("name"))
    End Sub

    <Fact>
    Public Sub BadSqlIsRetriedThenThrown()
        Dim oWatch = Stopwatch.StartNew()
        Dim ex = Assert.Throws(Of SqlException)(Function() SQLServerAccess.ExecuteCommand(msConnection, "SELEC name FROM " & msTable, Nothing, SQLServerAccess.enuReturn.DataTable, CommandType.Text))
        Assert.Contains("near ""SELEC"": syntax error", ex.Message)
        ' At least 0.9 seconds pass, so the failing command is retried after a wait before the
        ' SqlException is rethrown.
        Assert.InRange(oWatch.Elapsed.TotalSeconds, 0.9, 30)
    End Sub

    <Fact>
    Public Sub FillListUsingCommandBindsAComboBox()
        ' The combo box sits on a form so its data binding has a context, which Items and
        ' SelectedValue need.
        Using oForm As New Form, oCombo As New ComboBox
            oForm.Controls.Add(oCombo)
            Dim objList As Object = oCombo
            ' The control is passed as Object, and the rows are bound with name shown and id as
            ' the value.
            SQLServerAccess.FillListUsingCommand(msConnection, "SELECT id, name FROM " & msTable & " WHERE id > @Id ORDER BY id", New List(Of SqlParameter) From {New SqlParameter("@Id", 1)}, objList, "name", "id", CommandType.Text)
            Assert.Equal(2, CType(oCombo.DataSource, DataTable).Rows.Count)
            Assert.Equal("name", oCombo.DisplayMember)
            Assert.Equal("id", oCombo.ValueMember)
            Assert.Equal({"Bob", "Cy"}, oCombo.Items.Cast(Of Object).Select(Function(o) oCombo.GetItemText(o)))
            oCombo.SelectedIndex = 1
            ' The second item is the row with id 3, since the query skips id 1.
            Assert.Equal(3, oCombo.SelectedValue)
        End Using
    End Sub

End Class
