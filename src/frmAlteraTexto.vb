' Saves the typed message to cad_dono's recado column, copies it into cfg.VarPublica3, then closes
' the form.
Namespace BELVIFEN
Public Class frmAlteraTexto


    Private Sub frmAlteraTexto_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnGravar_Click(sender As Object, e As EventArgs) Handles btnGravar.Click

        Try
            ' With no WHERE clause this sets recado on every row of cad_dono, and single quotes
            ' are removed from the text first.
            Executa_Comando("update cad_dono set recado ='" & txtRecado.Text.Replace("'", "") & "'", "")
            cfg.VarPublica3 = txtRecado.Text
            MsgBox("Gravação de dados OK", vbInformation)
            Me.Close()

        Catch ex As Exception
            MsgBox(Err.Description)
        End Try

    End Sub
End Class
End Namespace
