' Needs the SQL Server stand-in running on this machine (run.sh test starts it through stubs/sqlserver.sh).
Public Class SqlServerTests

    ' Logs in to a database of the stand-in, which makes it when it is not there yet, and runs each statement.
    Private Sub Execute(ByVal Database As String, ParamArray Statements As String())
        Using Connection As New SqlClient.SqlConnection("Server=localhost;Database=" & Database & ";Trusted_Connection=True")
            Connection.Open()
            For Each Statement As String In Statements
                Using Command As New SqlClient.SqlCommand(Statement, Connection)
                    Command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ServersListTheStandIn()
        Using Form As PackInstallerForm = Open()
            Run(Form, "ComboSQL_DropDown")
            Assert.Contains("localhost", Form.ComboSQL.Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub DatabasesListThoseOfTheServerNamed()
        Execute("shop_a")
        Execute("shop_b")
        Using Form As PackInstallerForm = Open()
            Form.ComboSQL.Text = "localhost"
            Assert.Empty(Run(Form, "DBCombo_DropDown"))
            ' Superset rather than Equal, because the shared data folder also keeps databases that
            ' other tests create, such as shop_c.
            Assert.Superset(New HashSet(Of String) From {"master", "shop_a", "shop_b"}, Form.DBCombo.Items.Cast(Of String)().ToHashSet())

            ' Nothing listens on port 1 of loopback, so the connection fails: one message is shown
            ' and the list stays empty.
            Form.ComboSQL.Text = "localhost,1"
            Assert.StartsWith("No es pot connectar al SQL", Run(Form, "DBCombo_DropDown").Single())
            Assert.Empty(Form.DBCombo.Items)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureDatabaseWarnsBeforeConnecting()
        Using Form As PackInstallerForm = Open()
            Form.BtnSelectPack.Tag = GetType(SqlServerTests).Assembly.Location
            ' The test assembly is a file that exists, so the server name is the only input
            ' missing, and it is reported alone.
            Assert.Equal({"Selecciona el nom del SQl"}, Run(Form, "BtnSetup_Click"))

            Form.ComboSQL.Text = "localhost"
            ' This name is in a fresh folder and is never written, so with the server named, the
            ' missing file is what gets reported.
            Form.BtnSelectPack.Tag = IO.Path.Combine(NewFolder(), "gone.Key")
            Assert.Equal({"Fitxer no seleccionat"}, Run(Form, "BtnSetup_Click"))
            Assert.False(Form.ProgressBar.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureDatabaseReadsItsConfigurationThenRunsTheStatements()
        ' The configuration table exists but is empty, so reading the configuration succeeds and
        ' the run goes on to its statements.
        Execute("shop_c", "CREATE TABLE IF NOT EXISTS ConfigBdDesSQLTCol (ColumnName TEXT, Value TEXT, ExecSQL INT, ExecFitxer INT)")
        Dim KeyFile As String = IO.Path.Combine(NewFolder(), "build.Key")
        IO.File.WriteAllText(KeyFile, "not read before the statements end the run")
        Using Form As PackInstallerForm = Open()
            Form.ComboSQL.Text = "localhost"
            Form.DBCombo.Text = "shop_c"
            Form.BtnSelectPack.Tag = KeyFile
            Dim Shown As String = Run(Form, "BtnSetup_Click").Single()
            Assert.StartsWith("No es pot crear la base de datos", Shown)
            Assert.EndsWith("near ""shop_c"": syntax error", Shown)

            Form.DBCombo.Text = "shop_d"
            ' The login creates shop_d empty, without the configuration table, so the run fails
            ' while reading its configuration, before any statement.
            Assert.EndsWith("no such table: ConfigBdDesSQLTCol", Run(Form, "BtnSetup_Click").Single())
        End Using
    End Sub

End Class
