Imports System.Data.SqlClient

Namespace BELVIFEN
Public Class frmUtilLogin

    Private Sub btnSair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSair.Click
        Try
            ' Clearing the flag lets the caller tell that the user left without logging in, as
            ' distinct from "1" (correct password) or "0" (wrong password).
            cfg.SenhaDigitadaCorretamente = ""
            Me.Close()
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Must be set before the form loads. "E" lists active employees whose codes appear in
    ''' cad_funcionario_catraca, "A" lists active employees flagged as both adm and usuario, and any
    ''' other value leaves the combo empty.
    ''' </summary>
    Public TipoUsuario As String = ""
    Private Sub frmUtilLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim CONN As New SqlConnection(StringConexao)
        Dim CMD As SqlCommand
        Dim RD As SqlDataReader
        Dim Str As String
        Dim Lista As String
        Try
            If TipoUsuario = "E" Then
                Str = "select cod_Fun from cad_funcionario_catraca"
                Lista = Retorna_Consulta(Str, "")
                ' An empty result would produce "in ()", so the query is skipped and the combo
                ' stays empty.
                If Lista <> "" Then
                    Str = "select cod_fun, nome from cad_funcionario where cod_fun in (" & Lista & ") and (ativo = 1) order by nome"
                    CMD = New SqlCommand(Str, CONN)
                    CMD.Connection.Open()

                    ' CloseConnection makes RD.Close also close CONN, so no separate connection
                    ' close is needed.
                    RD = CMD.ExecuteReader(CommandBehavior.CloseConnection)
                    While RD.Read()
                        ' Each item pairs the employee name with cod_fun, which btnEntrar_Click
                        ' later reads back through Retorna_ValorCombo to look up the password.
                        cmbUsuario.Items.Add(New clsComboBox(RD("nome"), RD("cod_fun")))
                    End While
                    RD.Close()
                End If
            ElseIf TipoUsuario = "A" Then
                Str = "select cod_fun, nome from cad_funcionario where (ativo = 1) and (adm = 1) and (usuario = 1) order by nome"
                CMD = New SqlCommand(Str, CONN)
                CMD.Connection.Open()

                RD = CMD.ExecuteReader(CommandBehavior.CloseConnection)
                While RD.Read()
                    cmbUsuario.Items.Add(New clsComboBox(RD("nome"), RD("cod_fun")))
                End While
                RD.Close()
            End If
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub btnEntrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEntrar.Click
        Dim senha As String
        Try
            If cmbUsuario.SelectedIndex = -1 Then
                MsgBox("Escolha um funcionário", MsgBoxStyle.Critical)
                Exit Sub
            End If
            If txtSenha.Text.Trim = "" Then
                MsgBox("Digite a senha deste funcionário", MsgBoxStyle.Critical)
                Exit Sub
            End If
            senha = Retorna_Consulta("select senha from cad_funcionario where cod_fun = " & Retorna_ValorCombo(cmbUsuario), "")
            ' Only trailing spaces of the stored password are dropped. The typed text is compared
            ' as is, so case and extra spaces count, and "abc " never matches "abc".
            If txtSenha.Text = senha.TrimEnd Then
                cfg.SenhaDigitadaCorretamente = "1"
                Me.Close()
            Else
                ' The form stays open after a wrong password, so the user can retry.
                cfg.SenhaDigitadaCorretamente = "0"
                MsgBox("Senha digitada incorretamente", MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub txtSenha_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSenha.GotFocus
        Try
            ' Selecting the text on focus lets a retry overwrite the wrong password instead of
            ' appending to it.
            txtSenha.SelectAll()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtSenha_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSenha.KeyDown
        Try
            ' Enter submits the login the same way the button does.
            If e.KeyCode = Keys.Enter Then
                btnEntrar.PerformClick()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtSenha_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSenha.TextChanged

    End Sub
End Class
End Namespace
