' A form that runs SQL statements against a SQL Server instance, using the Server, User and
' Password properties, which must be set before it is shown. On Shown it sets the captions, resets
' the output and fills the database list from master. Execute runs each statement returned by
' HelperSql.SplitSentences against the chosen database. Each SELECT result goes to the grid, and
' each row count or error is appended to the message box. Vaciar resets the output before loading
' and before each run.
Imports System.Data

Public Class frmEditorSql

    Public Property Server As String
    Public Property User As String
    Public Property Password As String

    Private Sub frmEditorSql_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Me.Text = $"{My.Resources.Editor_Title}  [{My.Resources.Server}: {Server}  -  {My.Resources.User}: {User}]"
        tbtnEjecutar.Text = My.Resources.Editor_Execute
        tbtnVaciar.Text = My.Resources.Editor_Empty
        tpagMensajes.Text = My.Resources.Editor_Messages
        tpagResultados.Text = My.Resources.Editor_Result

        ' Cargamos las bases de datos
        Vaciar()
        Try
            ' The list is read through master so it loads before any database is chosen. If this
            ' fails, the error text is shown and the list stays empty.
            Dim bases As DataTable = HelperSql.GetDataTable(HelperSql.ConnectionString(Server, User, Password, "master"), "select name from sys.databases")
            For Each Rows As DataRow In bases.Rows
                cmbBaseDatos.Items.Add(Rows("Name").ToString())
            Next
        Catch ex As Exception
            txtResultado.Text = ex.Message
        End Try
    End Sub

    Private Sub tbtnEjecutar_Click(sender As Object, e As EventArgs) Handles tbtnEjecutar.Click

        ' Nothing runs unless there is both statement text and a database name.
        If (Not String.IsNullOrWhiteSpace(txtSentencia.Text)) AndAlso (Not String.IsNullOrWhiteSpace(cmbBaseDatos.Text)) Then

            Vaciar()

            ' Cargamos las sentencias
            Dim sentencias As List(Of String) = HelperSql.SplitSentences(txtSentencia.Text.Trim)
            Dim conex As String = HelperSql.ConnectionString(Server, User, Password, cmbBaseDatos.Text)

            ' Ejecutamos las sentencias
            For Each sentencia As String In sentencias
                ' Each statement has its own Try, so one failing statement does not stop the ones
                ' after it.
                Try
                    Dim afectados As Integer                                        ' Filas afectadas
                    ' The check is case-insensitive and made after trimming. "select * from t"
                    ' goes to the grid, but "SELECT" followed by a line break does not, so it is
                    ' run through ExecuteNonQuery.
                    If sentencia.Trim.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
                        Dim tabla As DataTable = HelperSql.GetDataTable(conex, sentencia)
                        afectados = tabla.Rows.Count                                ' Filas recuperadas
                        ' Each SELECT replaces the grid's source, so only the last result stays
                        ' visible.
                        gridResultado.DataSource = tabla
                        ' Vaciar removed the results tab, so it is put back at the front once per
                        ' run.
                        If Not tctrResultado.TabPages.Contains(tpagResultados) Then
                            tctrResultado.TabPages.Insert(0, tpagResultados)
                            tctrResultado.SelectedTab = tpagResultados
                        End If
                    Else
                        afectados = HelperSql.ExecuteNonQuery(conex, sentencia)     ' Filas afectadas
                    End If
                    txtResultado.AppendText(String.Format(My.Resources.Message_RowAffected, afectados))
                Catch ex As Exception
                    txtResultado.AppendText(ex.Message)
                End Try
                ' A blank line separates the output of each statement.
                txtResultado.AppendText(Helper.UnEscapeNewLine("\n\n"))
            Next

        End If

    End Sub

    Private Sub tbtnVaciar_Click(sender As Object, e As EventArgs) Handles tbtnVaciar.Click
        txtSentencia.Clear()
        Vaciar()
    End Sub

    Private Sub Vaciar()
        ' Limpiamos el DataGrid
        gridResultado.DataSource = Nothing
        ' Quitamos la pestaña de resultados
        tctrResultado.TabPages.Remove(tpagResultados)
        ' y los mensajes
        txtResultado.Text = String.Empty
        ' Focus goes back to the statement box for the next entry.
        txtSentencia.Focus()
    End Sub

End Class
