Imports SetupTPV

Public Class SetupTests

    Private Shared Function Control(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub Setup_LocalDbServerDisablesAndClearsUserAndPassword_OtherServerEnablesThem()
        Using frm As New frmSetup()
            Dim servers = Control(Of ComboBox)(frm, "CmbSqlServidor")
            Dim user = Control(Of TextBox)(frm, "txtSqlUsuario")
            Dim password = Control(Of TextBox)(frm, "txtSqlClave")
            ' The LocalDB entry sits at index 0 and an ordinary server at index 1.
            servers.Items.AddRange({"(LocalDB)\MSSQLLocalDB", "(local)\"})
            user.Text = "sa"
            password.Text = "pw"

            servers.SelectedIndex = 0
            ' Choosing LocalDB empties both boxes and disables them.
            Assert.Equal(("", "", False, False), (user.Text, password.Text, user.Enabled, password.Enabled))

            servers.SelectedIndex = 1
            ' Another server only re-enables the boxes. Their text is not checked.
            Assert.True(user.Enabled AndAlso password.Enabled)
        End Using
    End Sub

End Class
