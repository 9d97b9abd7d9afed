' Drives the wizard as the program builds it: the form, its own handlers, and the dialogs they open.
Public Module Wizard

    ' Finds private instance members: the form's handlers and cipher, and the text of Mono's message box.
    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    Public Function Open() As PackInstallerForm
        Dim Form As New PackInstallerForm()
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    ' Runs one of the form's handlers. Each message box it shows is closed, and its text returned; the file
    ' dialog opens the file named by Choose, or is cancelled when there is none.
    Public Function Run(ByVal Form As PackInstallerForm, ByVal Handler As String, Optional ByVal Choose As String = Nothing) As List(Of String)
        Dim Shown As New List(Of String)
        Dim Closer As New Timer() With {.Interval = 100}
        AddHandler Closer.Tick,
            Sub()
                For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) TypeOf F IsNot PackInstallerForm).ToList()
                    Dim Text As Reflection.FieldInfo = Box.GetType().GetField("msgbox_text", Flags)
                    If Text IsNot Nothing Then
                        Shown.Add(Text.GetValue(Box))
                        Box.Close()
                    Else
                        Box.Controls.OfType(Of Button).First(Function(B) B.Text = If(Choose Is Nothing, "Cancel", "Open")).PerformClick()
                    End If
                Next
            End Sub
        If Choose IsNot Nothing Then Form.PackFileDialog.FileName = Choose
        Closer.Start()
        Try
            GetType(PackInstallerForm).GetMethod(Handler, Flags, Nothing, {GetType(Object), GetType(EventArgs)}, Nothing).Invoke(Form, {Form, EventArgs.Empty})
        Finally
            Closer.Stop()
        End Try
        Return Shown
    End Function

    Public Function Decrypt(ByVal Form As PackInstallerForm, ByVal File As String) As String
        Dim Bytes As Byte() = GetType(PackInstallerForm).GetMethod("Desencriptar_Bytes", Flags).Invoke(Form, {File})
        Return Text.Encoding.UTF8.GetString(Bytes)
    End Function

    Public Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "dbpack-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ' Started as "Tests.exe -SETUP-" by the setup mode's test: tells what the form shows in that mode.
    Public Sub Main()
        Using Form As PackInstallerForm = Open()
            Console.WriteLine(String.Join("|", Form.BtnEncode.Visible, Form.LblKey.Visible, Form.TxtKey.Visible, Form.PackFileDialog.Filter, Form.BtnSelectPack.Text))
        End Using
    End Sub

End Module
