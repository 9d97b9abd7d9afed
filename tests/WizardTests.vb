''' <summary>
''' Checks the wizard form by calling its handlers the way Wizard.Run does, with dialogs closed and
''' their texts collected. The plain-mode test reads the title, icon and pack filter from a form
''' opened in this process. Setup mode is checked in a child mono process, whose Wizard.Main prints
''' the state of the controls. The file tests first set the label and Tag by choosing or cancelling.
''' Key generation then writes files whose contents Decrypt turns back into the script, with the key
''' text put in.
''' </summary>
Public Class WizardTests

    <Fact>
    Public Sub WindowOpensInPlainMode()
        Using Form As PackInstallerForm = Open()
            Assert.True(Form.Visible)
            Assert.Equal("Apo System - Setup DB Wizard", Form.Text.Trim())
            Assert.NotNull(Form.Icon)
            Assert.False(Form.BtnEncode.Visible)
            Assert.Equal("Pack File|*.7z", Form.PackFileDialog.Filter)
        End Using
    End Sub

    <Fact>
    Public Sub SetupModeOffersKeyFiles()
        ' The test assembly runs again under mono with -SETUP- as its argument, and its Main
        ' prints the control states joined by "|".
        Dim Start As New ProcessStartInfo("mono", """" & GetType(Wizard).Assembly.Location & """ -SETUP-") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using Child As Process = Process.Start(Start)
            ' The output is read to its end before WaitForExit, so a full output pipe cannot block
            ' the child.
            Dim Shown As String = Child.StandardOutput.ReadToEnd()
            Child.WaitForExit()
            ' The comparison stops short of the end of the button text, so its last letter and any
            ' line break after it are not compared.
            Assert.StartsWith("True|True|True|Apo DB Key|*.Key|Text|*.txt|Seleccionar Fitxer de construcci", Shown)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAFileShowsItsName()
        Dim Script As String = IO.Path.Combine(NewFolder(), "build.sql")
        IO.File.WriteAllText(Script, "SELECT 1")
        Using Form As PackInstallerForm = Open()
            Run(Form, "BtnSelectPack_Click", Script)
            Assert.Equal("build.sql", Form.BtnSelectPack.Text)
            Assert.Equal(Script, Form.BtnSelectPack.Tag)

            ' With no file to choose, the dialog is cancelled, which puts back the default label
            ' and empties Tag.
            Run(Form, "BtnSelectPack_Click")
            Assert.Equal("Seleccionar Fitxer...", Form.BtnSelectPack.Text)
            Assert.Equal("", Form.BtnSelectPack.Tag)
        End Using
    End Sub

    <Fact>
    Public Sub GenerateKeyFilesEncryptsTheScript()
        Dim Folder As String = NewFolder()
        Dim Script As String = IO.Path.Combine(Folder, "build.sql")
        IO.File.WriteAllText(Script, "UPDATE T SET A='test', B='Configuració' --(**)--" & vbCrLf & "GO")
        Using Form As PackInstallerForm = Open()
            Assert.Equal({"Fitxer no seleccionat"}, Run(Form, "BtnEncode_Click"))
            ' The folder still holds only the script, so nothing was written when no file was
            ' chosen.
            Assert.Single(IO.Directory.GetFiles(Folder))

            Form.BtnSelectPack.Tag = Script
            Form.TxtKey.Text = "it's"
            ' The name is the script name without its extension, then the key text, then .Key, so
            ' build.sql with key it's gives build.it's.Key.
            Dim KeyFile As String = IO.Path.Combine(Folder, "build.it's.Key")
            Assert.Equal({"File encrypted in " & KeyFile & ", please upload, uncompress, and finally run setup."}, Run(Form, "BtnEncode_Click"))
            ' The quoted 'test' becomes the key without quotes and with its quote doubled (it''s),
            ' and --(**)-- is dropped, which leaves the space before the line break.
            Assert.Equal("UPDATE T SET A=it''s, B='Configuració' " & vbCrLf & "GO", Decrypt(Form, KeyFile))

            Form.TxtKey.Text = ""
            Run(Form, "BtnEncode_Click")
            ' An empty key writes build.txt instead of a .Key file, and 'test' is replaced by
            ' nothing.
            Assert.Equal("UPDATE T SET A=, B='Configuració' " & vbCrLf & "GO", Decrypt(Form, IO.Path.Combine(Folder, "build.txt")))
        End Using
    End Sub

End Class
