' Replaces the host library XPlmComDialogs: a plain about dialog.
Imports System.Windows.Forms

Namespace XPlmComDialogs

    Public Class CXPlmAboutDlg
        Public Sub Show(app As XPlmComConnector.CXPlmComApplication)
            Using form As New Form With {.Text = "About", .Width = 360, .Height = 160, .StartPosition = FormStartPosition.CenterScreen}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                form.Controls.Add(New Label With {.Text = "XPLM " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), .Dock = DockStyle.Fill})
                form.Controls.Add(ok)
                form.AcceptButton = ok
                form.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace
