Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class PackInstallerForm

    'http://www.vbforums.com/showthread.php?t=261248
    'http://msdn.microsoft.com/en-us/library/ms233006.aspx


    Private Sub ComboSQL_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboSQL.DropDown

        ' The server list is rebuilt on every drop-down until it holds more than 24 entries. After
        ' that the existing list is kept, because SqlDataSourceEnumerator scans the network and
        ' can take several seconds.
        If (ComboSQL.Items.Count > 24) Then
            Exit Sub
        End If

        Dim TBDB As DataTable = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources()

        ComboSQL.Items.Clear()

        For Each Dr As DataRow In TBDB.Rows
            ComboSQL.Items.Add(Dr("ServerName"))
        Next

    End Sub


    ''' <summary>
    ''' Lists the databases on the server typed or chosen in ComboSQL, connecting to master with
    ''' Windows authentication. BtnSetup_Click later uses DBCombo.Text as its target database.
    ''' </summary>
    Private Sub DBCombo_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles DBCombo.DropDown

        ' The list is cleared first, so a failed connection leaves it empty instead of showing
        ' another server's databases.
        DBCombo.Items.Clear()


        Dim SQLConnect As SqlConnection = New System.Data.SqlClient.SqlConnection("Server=" & ComboSQL.Text & ";Database=master;Trusted_Connection=True")

        Try
            SQLConnect.Open()

        Catch ex As Exception
            MessageBox.Show("No es pot connectar al SQL" & vbCrLf & vbCrLf & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return '***   S'ha de tornar per fora***
        End Try


        ' The column is aliased to DataBase so the loop below can read it by that name.
        Dim Adaptador As New SqlDataAdapter("SELECT name AS 'DataBase' FROM sys.databases", SQLConnect)
        Dim TBDB As New DataTable("DB")
        Adaptador.Fill(TBDB)


        Dim Dr As DataRow
        For Each Dr In TBDB.Rows
            DBCombo.Items.Add(Dr("DataBase"))
        Next

        SQLConnect.Close()
    End Sub

    ''' <summary>
    ''' BtnSelectPack.Tag carries the chosen full path for BtnSetup_Click and BtnEncode_Click, and
    ''' both treat an empty Tag as no file selected.
    ''' </summary>
    Private Sub BtnSelectPack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSelectPack.Click

        PackFileDialog.Title = "Select a File to Encrypt"

        If PackFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            BtnSelectPack.Tag = PackFileDialog.FileName
            BtnSelectPack.Text = Path.GetFileName(BtnSelectPack.Tag)
        Else
            ' Cancelling resets Tag to empty so a file chosen earlier is not used.
            BtnSelectPack.Tag = ""
            BtnSelectPack.Text = "Seleccionar Fitxer..."
        End If

    End Sub


    ''' <summary>
    ''' Reverses Encriptar_Bytes. It reads the whole file at path dato and passes it through a
    ''' TripleDES decryptor built from the same key and IV, returning the plain bytes that
    ''' BtnSetup_Click decodes as UTF-8.
    ''' </summary>
    Private Function Desencriptar_Bytes(ByVal dato As String) As Byte()
        'http://www.codeproject.com/Articles/11774/Simplest-C-AES-Encrypt-Decrypt

        Dim MD5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Dim _Bytes_Enter As Byte() = IO.File.ReadAllBytes(dato)

        Dim DES As System.Security.Cryptography.TripleDESCryptoServiceProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider()
        ' The key and the IV are each an MD5 hash (16 bytes) rendered as Base64 (24 ASCII
        ' characters, so 24 bytes), and 24 bytes is a valid TripleDES key size. Any change here
        ' must also be made in Encriptar_Bytes and Encriptar, or existing packs can no longer be
        ' decrypted.
        Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = DES.CreateDecryptor( _
           Encoding.ASCII.GetBytes(Convert.ToBase64String(MD5.ComputeHash(System.Text.Encoding.Default.GetBytes("C#5$;Dbü""@c$7Vrt1B\Êm7R¼$'3ÒxÜÒ")))) _
           , Encoding.ASCII.GetBytes(Convert.ToBase64String(MD5.ComputeHash(System.Text.Encoding.Default.GetBytes("USUARIO_APO")))))
        Dim StreamSalida As New MemoryStream()
        Dim CryptoStream As New System.Security.Cryptography.CryptoStream(StreamSalida, DESDecrypter, System.Security.Cryptography.CryptoStreamMode.Write)
        CryptoStream.Write(_Bytes_Enter, 0, _Bytes_Enter.Length)
        ' Without FlushFinalBlock the last padded block is never written and the output is cut
        ' short. Data not encrypted with the matching key usually fails here with a padding error.
        CryptoStream.FlushFinalBlock() ' Make sure the buffer is flushed.
        Return StreamSalida.ToArray()

    End Function

    ''' <summary>
    ''' Builds an encrypted pack from the text file at path dato. The file is read with the system
    ''' default code page, two tokens are substituted, and the result is UTF-8 encoded and TripleDES
    ''' encrypted with the shared key and IV, so Desencriptar_Bytes can restore it.
    ''' </summary>
    Private Function Encriptar_Bytes(ByVal dato As String) As Byte()
        'http://www.codeproject.com/Articles/11774/Simplest-C-AES-Encrypt-Decrypt

        Dim MD5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Dim Clave As String = "C#5$;Dbü""@c$7Vrt1B\Êm7R¼$'3ÒxÜÒ"
        ' Every occurrence of the marker --(**)-- is removed before encryption.
        Dim _Cadena_Enter As String = IO.File.ReadAllText(dato, System.Text.Encoding.Default).Replace("--(**)--", "")

        If Not String.IsNullOrEmpty(TxtKey.Text) Then
            _Cadena_Enter = "" & _Cadena_Enter
        End If

        ' The literal Database=master is replaced by the same passphrase string used to derive the
        ' key. The quoted token 'test', quotes included, is replaced by the key text with each
        ' apostrophe doubled, so the key O'Neil becomes O''Neil; an empty key removes the token.
        Dim _Bytes_Enter As Byte() = System.Text.Encoding.UTF8.GetBytes(_Cadena_Enter.Replace("Database=master", Clave).Replace("'test'", TxtKey.Text.Replace("'", "''")))


        Dim DES As System.Security.Cryptography.TripleDESCryptoServiceProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider()
        Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = DES.CreateEncryptor( _
            Encoding.ASCII.GetBytes(Convert.ToBase64String(MD5.ComputeHash(System.Text.Encoding.Default.GetBytes("C#5$;Dbü""@c$7Vrt1B\Êm7R¼$'3ÒxÜÒ")))) _
            , Encoding.ASCII.GetBytes(Convert.ToBase64String(MD5.ComputeHash(System.Text.Encoding.Default.GetBytes("USUARIO_APO")))))
        Dim StreamSalida As New MemoryStream()
        Dim CryptoStream As New System.Security.Cryptography.CryptoStream(StreamSalida, DESEncrypter, System.Security.Cryptography.CryptoStreamMode.Write)

        CryptoStream.Write(_Bytes_Enter, 0, _Bytes_Enter.Length)
        CryptoStream.FlushFinalBlock() ' Make sure the buffer is flushed.
        Return StreamSalida.ToArray()

    End Function

    ''' <summary>
    ''' Returns the Value of the one row whose ColumnName field equals the given name, in a table
    ''' filled from ConfigBdDesSQLTCol. Zero or several matching rows both give an empty string, so
    ''' a missing or duplicated setting appends nothing to the command it feeds.
    ''' </summary>
    Private Function ConfigValue(ByVal TB As DataTable, ByVal ColumnName As String) As String

        If TB.Select("ColumnName='" & ColumnName & "'").Count = 1 Then
            Return TB.Select("ColumnName='" & ColumnName & "'")(0)("Value").ToString
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Encrypts one SQL batch in memory. The text is taken as UTF-16 (Encoding.Unicode) bytes,
    ''' unlike the UTF-8 used for pack files, then encrypted with the shared TripleDES key and IV
    ''' and returned as Base64 so it can be placed inside a command string.
    ''' </summary>
    Private Function Encriptar(ByVal dato As String) As String

        Dim MD5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()

        'http://www.codeproject.com/Articles/4855/Password-protect-an-XML-file
        'TripleDESCryptoServiceProvider - uses triple DES. It is simple to use and I found it to be very memory effective.

        Dim _Bytes_Enter As Byte() = System.Text.Encoding.Unicode.GetBytes(dato)

        Dim DES As System.Security.Cryptography.TripleDESCryptoServiceProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider()
        Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = DES.CreateEncryptor( _
            Encoding.ASCII.GetBytes(Convert.ToBase64String(MD5.ComputeHash(System.Text.Encoding.Default.GetBytes("C#5$;Dbü""@c$7Vrt1B\Êm7R¼$'3ÒxÜÒ")))) _
            , Encoding.ASCII.GetBytes(Convert.ToBase64String(MD5.ComputeHash(System.Text.Encoding.Default.GetBytes("USUARIO_APO")))))
        Dim StreamSalida As New MemoryStream()
        Dim CryptoStream As New System.Security.Cryptography.CryptoStream(StreamSalida, DESEncrypter, System.Security.Cryptography.CryptoStreamMode.Write)
        CryptoStream.Write(_Bytes_Enter, 0, _Bytes_Enter.Length)
        CryptoStream.FlushFinalBlock() ' Make sure the buffer is flushed.
        ' Worked example: a 10-character batch is 20 bytes, which padding brings to 24 bytes,
        ' giving 32 Base64 characters.
        Return Convert.ToBase64String(StreamSalida.ToArray())

    End Function


    ''' <summary>
    ''' Installs the selected pack into the chosen database in three phases, each with its own
    ''' progress range: fixed preparation commands, the decrypted pack run batch by batch, then
    ''' fixed closing commands. RollBack records whether any phase failed and decides whether the
    ''' form closes.
    ''' </summary>
    Private Sub BtnSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSetup.Click

        If ComboSQL.Text = "" Then
            MessageBox.Show("Selecciona el nom del SQl", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Tag is empty when no file was chosen or the dialog was cancelled.
        If BtnSelectPack.Tag = "" OrElse Not IO.File.Exists(BtnSelectPack.Tag) Then
            MessageBox.Show("Fitxer no seleccionat", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ProgressBar.Step = 1
        ProgressBar.Minimum = 0
        ProgressBar.Value = 0
        ' The preparation phase below increments the bar exactly 15 times, matching this Maximum.
        ' An added step needs a higher Maximum, because setting Value above Maximum throws.
        ProgressBar.Maximum = 15
        ProgressBar.Visible = True
        Msg.Text = ""
        Msg.Visible = True
        Dim RollBack As Boolean = False
        Dim ToDecrypt As Boolean = True

        Msg.Text = "Setting up"
        ProgressBar.Value += 1
        ' DoEvents lets the label and bar repaint during the long synchronous work on the UI
        ' thread.
        Application.DoEvents()

        Dim sqlConn As SqlConnection
        ' Uses Windows authentication against the database picked in DBCombo. If the connection
        ' cannot be opened, the message is shown and the handler returns before any command runs.
        sqlConn = New System.Data.SqlClient.SqlConnection("Server=" & ComboSQL.Text & ";Database=" & DBCombo.Text & ";Trusted_Connection=True;")

        Try
            sqlConn.Open()
        Catch ex As Exception
            MessageBox.Show("No es pot connectar al SQL" & vbCrLf & vbCrLf & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End Try

        Try
            Dim sqlcmd As SqlCommand
            sqlcmd = sqlConn.CreateCommand()

            Msg.Text = "Setting up"
            ProgressBar.Value += 1
            Application.DoEvents()


            Dim TBDB As New DataTable()
            ' Settings that the closing phase reads through ConfigValue are loaded now, before the
            ' pack runs.
            Dim Adaptador As New SqlDataAdapter("SELECT * FROM [ConfigBdDesSQLTCol] WHERE [ExecSQL]<>0 AND [ExecFitxer]=0", sqlConn)
            Adaptador.Fill(TBDB)
            ProgressBar.Value += 1
            Application.DoEvents()


            'iniciamos update de DB
            '***********************
            sqlcmd.CommandText = "" & DBCombo.Text & ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            If DBCombo.Text <> "" Then
                sqlcmd.CommandText = ""
                sqlcmd.ExecuteNonQuery()
            End If
            ' The bar advances even when the conditional command is skipped, which keeps the count
            ' at 15.
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = "Checking var. '" & IO.Path.ChangeExtension(Process.GetCurrentProcess.MainModule.FileName, "Key") & "'"
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            ' The scalar result is converted to Boolean and decides below whether each batch is
            ' sent as plain SQL or re-encrypted. A result that cannot be converted raises an
            ' exception, which the outer handler catches and uses to set RollBack.
            ToDecrypt = sqlcmd.ExecuteScalar

            Msg.Text = ""
            ProgressBar.Value += 1
            Application.DoEvents()

            ' Decrypting the pack can fail here with a cryptographic error, which the outer
            ' handler also catches, skipping all later steps.
            Dim RUNSQL As String = System.Text.Encoding.UTF8.GetString(Desencriptar_Bytes(BtnSelectPack.Tag.ToString))

            Msg.Text = ""
            ProgressBar.Value += 1
            Application.DoEvents()

            ProgressBar.Visible = False
            Msg.Visible = False

            ' The separator marker is matched case-insensitively and turned into a fixed token for
            ' String.Split, and RemoveEmptyEntries drops empty pieces. For example,
            ' "A@#Term#CODI#Term#@@#term#codi#term#@B" yields two batches, A and B. Text that
            ' already contains --Split-Cmd-- is split there as well.
            Dim SplitSQL As String = Regex.Replace(RUNSQL, "@#Term#CODI#Term#@", "--Split-Cmd--", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim FSQLs() As String = SplitSQL.Split(New String() {"--Split-Cmd--"}, StringSplitOptions.RemoveEmptyEntries)

            ProgressBar.Step = 1
            ProgressBar.Minimum = 0
            ProgressBar.Value = 0
            ' The bar takes one step per batch. An empty pack gives Maximum 0, and the loop does
            ' not run.
            ProgressBar.Maximum = FSQLs.GetLength(0)
            ProgressBar.Visible = True
            Msg.Text = ""
            Msg.Visible = True

            ' The first batch that fails ends the loop and later batches are not run, but
            ' execution then continues with the closing phase below.
            Try
                For Each FSQL As String In FSQLs
                    ProgressBar.Value += 1
                    Msg.Text = String.Format("", ProgressBar.Value, ProgressBar.Maximum)
                    Application.DoEvents()

                    If ToDecrypt Then
                        ' In this mode each batch is encrypted by Encriptar and wrapped in the
                        ' surrounding command text, with apostrophes doubled so it stays inside a
                        ' string literal.
                        FSQL = Encriptar(FSQL)
                        sqlcmd.CommandText = "" & FSQL.Replace("'", "''") & ""
                    Else
                        sqlcmd.CommandText = FSQL
                    End If
                    ' CommandTimeout is in seconds, and 0 means no limit. It is set for each batch
                    ' and still applies to the closing commands, because they reuse sqlcmd.
                    sqlcmd.CommandTimeout = Convert.ToInt32(TxtTimeOut.Value)
                    sqlcmd.ExecuteNonQuery()
                Next
            Catch ex As Exception
                RollBack = True
                Dim msg_ As String = ex.Message
                If ex.InnerException IsNot Nothing Then
                    msg_ &= vbCrLf & ex.InnerException.Message
                End If
                MessageBox.Show("No es pot crear la base de datos" & vbCrLf & vbCrLf & msg_, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try

            ProgressBar.Visible = False
            Msg.Visible = False
            Application.DoEvents()

            ProgressBar.Step = 1
            ProgressBar.Minimum = 0
            ProgressBar.Value = 0
            ' Six increments follow, matching this Maximum.
            ProgressBar.Maximum = 6
            ProgressBar.Visible = True
            Msg.Text = ""
            Msg.Visible = True

            Msg.Text = ""
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            ' When ConfigValue finds no single matching row, it returns an empty string and
            ' nothing is appended.
            sqlcmd.CommandText = "" & ConfigValue(TBDB, "")
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = "" & ConfigValue(TBDB, "")
            sqlcmd.ExecuteNonQuery()
            ProgressBar.Value += 1
            Application.DoEvents()

            sqlcmd.CommandText = ""
            sqlcmd.ExecuteNonQuery()

            ProgressBar.Visible = False

        Catch ex As Exception
            ' Any failure outside the batch loop ends the whole sequence here, including failures
            ' in opening the pack and in the closing commands.
            RollBack = True
            Dim msg_ As String = ex.Message
            If ex.InnerException IsNot Nothing Then
                msg_ &= vbCrLf & ex.InnerException.Message
            End If
            MessageBox.Show("No es pot crear la base de datos" & vbCrLf & vbCrLf & msg_, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ProgressBar.Visible = False
        Msg.Visible = False
        ' Both handlers fall through to this point, so the connection is closed both on success
        ' and after a handled failure.
        sqlConn.Close()


        ' Only a run with no failure closes the form. After a failure the form stays open, so the
        ' settings can be changed and setup tried again.
        If Not RollBack Then
            MessageBox.Show("Todo asdasdasdasdasdasdas los tickets fueron cerrados", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.Close()
        End If

    End Sub


    ''' <summary>
    ''' Setup mode is switched on only when the command line contains -SETUP-; otherwise the
    ''' controls keep their designer state. Making BtnEncode visible also raises VisibleChanged,
    ''' which shows the key fields.
    ''' </summary>
    Private Sub PackInstallerForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Environment.CommandLine.Contains("-SETUP-") Then

            BtnEncode.Visible = True
            ComboSQL.Enabled = True
            DBCombo.Enabled = True
            BtnSetup.Enabled = True
            TxtTimeOut.Enabled = True


            ' Limits the picker to .Key and .txt files, the two extensions that BtnEncode_Click
            ' writes.
            PackFileDialog.Filter = "Apo DB Key|*.Key|Text|*.txt"
            BtnSelectPack.Text = "Seleccionar Fitxer de construcció de DB..."
        End If

    End Sub


    ''' <summary>
    ''' Encrypts the selected source file with Encriptar_Bytes and writes the result next to it.
    ''' With a key, the extension becomes the key followed by .Key, so pack.sql with key abc gives
    ''' pack.abc.Key; without a key, it becomes .txt.
    ''' </summary>
    Private Sub BtnEncode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEncode.Click

        If BtnSelectPack.Tag = "" OrElse Not IO.File.Exists(BtnSelectPack.Tag) Then
            MessageBox.Show("Fitxer no seleccionat", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            If Not String.IsNullOrEmpty(TxtKey.Text) Then
                IO.File.WriteAllBytes(IO.Path.ChangeExtension(BtnSelectPack.Tag.ToString, TxtKey.Text & ".Key"), Encriptar_Bytes(BtnSelectPack.Tag.ToString))
                MessageBox.Show("File encrypted in " & IO.Path.ChangeExtension(BtnSelectPack.Tag.ToString, TxtKey.Text & ".Key") & ", please upload, uncompress, and finally run setup.")
            Else
                ' When the source already ends in .txt, the output path equals the source path, so
                ' the source file is replaced by its encrypted form.
                IO.File.WriteAllBytes(IO.Path.ChangeExtension(BtnSelectPack.Tag.ToString, ".txt"), Encriptar_Bytes(BtnSelectPack.Tag.ToString))
                MessageBox.Show("File encrypted in " & IO.Path.ChangeExtension(BtnSelectPack.Tag.ToString, ".txt") & ", please upload, uncompress, and finally run setup.")
            End If

        Catch ex As Exception
            MessageBox.Show("Þrror:" & vbCrLf & vbCrLf & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps the key label and textbox visible exactly when the encode button is visible.
    ''' </summary>
    Private Sub BtnEncode_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEncode.VisibleChanged
        LblKey.Visible = BtnEncode.Visible
        TxtKey.Visible = BtnEncode.Visible
    End Sub
End Class
