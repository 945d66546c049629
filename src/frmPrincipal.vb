' Main window of a turnstile-control program, shown as one piece of a partial class that holds its
' menu and toolbar controls and the handlers for load, close and the menus. On load it builds the
' connection string and server folder, then reads owner and client settings through
' Retorna_Consulta into shared values held in cfg and in fields declared outside this piece. The
' menus change that shared state: a login sets cfg.SenhaDigitadaCorretamente, and the message
' editor hands its text back in cfg.VarPublica3. On close, the window's size and position are
' stored per catraca id before the user is asked whether to end the related processes.
Imports System.Data.SqlClient

Imports System.Threading

Imports System.IO.Ports

Namespace BELVIFEN
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    Friend WithEvents LiberarAmbosOsLadosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BloquearAmbosOsLadosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' tolLiberarCatraca gets its visibility from the Botao_Liberar_Catraca setting at load, and
    ''' only a successful login enables it.
    ''' </summary>
    Friend WithEvents tolLiberarAluno As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tolVerificarTarefas As System.Windows.Forms.ToolStripButton
    Friend WithEvents tolConectarCatraca As System.Windows.Forms.ToolStripButton
    Friend WithEvents tolLiberarCatraca As System.Windows.Forms.ToolStripButton
    Friend WithEvents tolLocalCatraca As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tolRelogio As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuLogin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AlterarRecadoFixoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ProgramadorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ApagarDigitaisToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExecutarComandosEspeciaisToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ApagarUmaBiometriaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButton5 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ApagarTodasAsFacesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tolTarefaAtual As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMostrarResultado As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Apagar500BiometriasMaisAntigasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Button1 As System.Windows.Forms.Button

    Private WithEvents pdPrint As System.Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Size and position are saved before the exit question, so they are stored even when the close
    ''' is then cancelled. A failure while saving is shown and the exit question still follows. Any
    ''' other exception is swallowed and the close goes ahead.
    ''' </summary>
    Private Sub frmPrincipal_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim SQL As String
            Dim Mens As String


            Try
                ' One row per My.Settings.ID_Catraca in cad_formularios_tamanho holds this
                ' window's geometry. An empty query result is taken as no row yet, so one is
                ' inserted; otherwise the existing row is updated.
                SQL = "select id_catraca from cad_formularios_tamanho where id_catraca = " & My.Settings.ID_Catraca
                If Retorna_Consulta(SQL, "") = "" Then
                    ' Both the insert and the update put Top into posicao_x and Left into
                    ' posicao_y, so anything reading these columns back must use the same pairing.
                    Executa_Comando("insert into cad_formularios_tamanho (id_catraca, altura, largura, posicao_x, posicao_y) values (" & My.Settings.ID_Catraca.ToString & ", " & Retorna_ValorSemVirgula(Me.Height) & ", " & Retorna_ValorSemVirgula(Me.Width) & ", " & Retorna_ValorSemVirgula(Me.Top) & ", " & Retorna_ValorSemVirgula(Me.Left) & ")", "")
                Else
                    Executa_Comando("update cad_formularios_tamanho set posicao_x = " & Retorna_ValorSemVirgula(Me.Top) & ", posicao_y = " & Retorna_ValorSemVirgula(Me.Left) & ",  altura = " & Retorna_ValorSemVirgula(Me.Height) & ", largura =" & Retorna_ValorSemVirgula(Me.Width) & " where id_catraca = " & My.Settings.ID_Catraca.ToString, "")
                End If
            Catch ex As Exception
                MsgBox(Err.Description)
            End Try

            ' When PerguntarFechamento is False the handler returns without asking and without
            ' setting e.Cancel, so the window closes and no process is killed.
            If Me.PerguntarFechamento = False Then
                Exit Sub
            End If
            Mens = ""


            Mens = "Este programa precisa ficar aberto para a catraca funcionar." & vbCrLf & vbCrLf & "Confirma mesmo sair deste programa?"
            ' Yes ends every process named BELVIFEN, CalsaTia_BELVIFEN or this assembly's own
            ' name, which includes the running program. No sets e.Cancel so the window stays open,
            ' though the geometry has already been saved.
            If MsgBox(Mens, vbYesNo + vbQuestion) = vbYes Then
                Dim proceses() As Process
                proceses = Process.GetProcessesByName("BELVIFEN")
                For Each prog As Process In proceses
                    prog.Kill()
                Next

                proceses = Process.GetProcessesByName("CalsaTia_BELVIFEN")
                For Each prog As Process In proceses
                    prog.Kill()
                Next

                proceses = Process.GetProcessesByName(My.Application.Info.AssemblyName.ToString)
                For Each prog As Process In proceses
                    prog.Kill()
                Next
                Application.Exit()
            Else
                e.Cancel = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmPrincipal_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            ' Escape goes through Close, so the geometry save and the exit question in FormClosing
            ' still run and can cancel it.
            If e.KeyCode = Keys.Escape Then Me.Close()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Login do funcionário (frmUtilLogin, tipo "A" ou "E" de cad_dono.liberacao_manual); só a
    ''' senha certa (cfg.SenhaDigitadaCorretamente = "1") habilita a liberação manual.
    ''' </summary>
    Private Sub mnuLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLogin.Click
        Try
            ' The flag is cleared first, so a success from an earlier login cannot re-enable the
            ' button when this dialog is cancelled. The button is only ever enabled here, never
            ' disabled.
            cfg.SenhaDigitadaCorretamente = ""
            Dim frm As New frmUtilLogin
            frm.TipoUsuario = Me.TipoLiberacao
            frm.ShowDialog()
            frm.Dispose()
            If cfg.SenhaDigitadaCorretamente = "1" Then
                tolLiberarCatraca.Enabled = True
            End If
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' frmAlteraTexto grava cad_dono.recado e devolve o texto em cfg.VarPublica3, que passa a ser
    ''' o recado na tela.
    ''' </summary>
    Private Sub AlterarRecadoFixoToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AlterarRecadoFixoToolStripMenuItem.Click
        Try
            ' Cleared before the dialog, so a cancelled dialog leaves VarPublica3 empty and the
            ' current Recado untouched. An empty new text is treated the same way.
            cfg.VarPublica3 = ""
            Dim frm As New frmAlteraTexto
            frm.txtRecado.Text = Recado
            frm.ShowDialog()
            frm.Dispose()
            If cfg.VarPublica3 <> "" Then
                Recado = cfg.VarPublica3
                ChamaMetodo(Recado)
            End If
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub tolLocalCatraca_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolLocalCatraca.Click
        ' The IP comes from cfg, while the port comes from My.Settings.
        MsgBox("Local: " & My.Settings.Nome_Local & vbCrLf & "IP catraca: " & cfg.IP_Catraca & ":" & My.Settings.Porta_Catraca.ToString, vbInformation)
    End Sub


    Private Sub frmPrincipal_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim Resultado As String


            ' These three are reset before any setting is read. Controlar_Acesso_Livre becomes
            ' True only when limitar_acesso reads exactly "True".
            cfg.Qtd_Carencia = 0
            cfg.VarPublica3 = ""
            cfg.Controlar_Acesso_Livre = False

            ' A saved connection string takes precedence; otherwise the template below is filled
            ' in.
            If My.Settings.StringConexao <> "" Then
                StringConexao = My.Settings.StringConexao
            Else
                StringConexao = "Data Source=NOMEINSTANCIA;Initial Catalog=CalsaTia;User Id=sa;Password=SENHA_AQUI; Connection Timeout=45; MultipleActiveResultSets=True; Max Pool Size=250;"
                ' With no saved string, the named instance on this machine is used. For example,
                ' PC01 gives PC01\CalsaTia.
                StringConexao = StringConexao.Replace("NOMEINSTANCIA", My.Computer.Name.ToString & "\CalsaTia")
            End If

            ' An empty PastaServidor setting falls back to the folder the executable runs from.
            If My.Settings.PastaServidor <> "" Then
                PastaServidor = My.Settings.PastaServidor
            Else
                PastaServidor = My.Application.Info.DirectoryPath
            End If

            Resultado = Retorna_Consulta("select cod_modelo_catraca from cad_dono", "")
            ' Only model code "5" sets Catraca8x. Any other value, or an empty result, leaves it
            ' False.
            If Resultado = "5" Then
                Catraca8x = True
            Else
                Catraca8x = False
            End If


            Pega_Dados_Proprietario()

            cfg.Tipo_Treino = Retorna_Consulta("select tipo_treino from cad_clientes_config", "")

            Resultado = Retorna_Consulta("select recebimento_simples from cad_clientes_config", "")
            ' Retorna_Consulta returns text, so flags are compared against "True" or "False".
            ' Recebimento_Simples needs exactly "True", while Usar_Foto below is True unless the
            ' text is exactly "False", so an empty result turns photos on.
            If Resultado = "True" Then
                Recebimento_Simples = True
            Else
                Recebimento_Simples = False
            End If

            Recado = Retorna_Consulta("select recado from cad_dono", "")

            cfg.VarPublica1 = Retorna_Consulta("select limitar_acesso from cad_clientes_Config", "")
            If cfg.VarPublica1 = "True" Then
                cfg.Controlar_Acesso_Livre = True
            End If

            Resultado = Retorna_Consulta("select tirar_foto from cad_clientes_config", "")
            If Resultado = "False" Then
                Usar_Foto = False
            Else
                Usar_Foto = True
            End If
            tolVerificarTarefas.Visible = True

            ' When the clock is off, tmrRelogio is not touched and Intervalo_Relogio keeps its
            ' previous value, which tolRelogio still shows if Mostrar_Relogio is on.
            If My.Settings.Ativar_Relogio = True Then
                tmrRelogio.Enabled = True
                Intervalo_Relogio = My.Settings.Intervalo_Relogio
            End If

            If My.Settings.Mostrar_Relogio = True Then
                tolRelogio.Visible = True
                tolRelogio.Text = Intervalo_Relogio
            Else
                tolRelogio.Visible = False
                tolRelogio.Text = 0
            End If

            ' Without the thermal printer, the overdue-fee notice is forced to "N" instead of
            ' being read from cad_dono.
            If cfg.Utilizar_Impressora_Termica Then
                Aviso_Mensalidade_Atrasada = Retorna_Consulta("select impressao_treino_mensalidade_atrasada from cad_dono", "")
            Else
                Aviso_Mensalidade_Atrasada = "N"
            End If


            ' Training type "M" fills lstTreinos with the active, non-pathology models in id
            ' order, labelled by position. For example, ids 4, 7 and 9 become TREINO 1, TREINO 2
            ' and TREINO 3, each paired with its id_exercicio.
            If cfg.Tipo_Treino = "M" Then

                Dim cn As New SqlConnection(StringConexao)
                Try
                    cfg.SQL = "select id_exercicio from cad_modelo_dia_semana where ativo = 1 and especifico_patologia = 0 order by id_Exercicio"
                    Dim cm As New SqlCommand(cfg.SQL, cn)
                    cm.Connection.Open()
                    ' CloseConnection closes the connection together with the reader, and the
                    ' Finally close still runs when Open or a read fails.
                    Dim dtr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim Contador As Integer = 0

                    While dtr.Read
                        Contador = Contador + 1
                        lstTreinos.Items.Add(New clsComboBox("TREINO " & Contador, dtr("id_exercicio")))
                    End While


                    dtr.Close()
                Catch ex As Exception
                    MsgBox(Err.Description)
                Finally
                    cn.Close()
                End Try
            End If

            tolLiberarCatraca.Visible = My.Settings.Botao_Liberar_Catraca

            If My.Settings.Mostrar_Local = True Then
                tolLocalCatraca.Visible = True
                tolLocalCatraca.Text = My.Settings.Nome_Local
            Else
                tolLocalCatraca.Visible = False
            End If

            ' Format keeps only the date and drops the time. The loop then steps back one day at a
            ' time until Monday: a Thursday goes back three days, and a Monday stays as it is.
            Dia_Segunda_Feira = Format(Date.Now, "dd/MM/yyyy")

            Do While Dia_Segunda_Feira.DayOfWeek <> DayOfWeek.Monday
                Dia_Segunda_Feira = Dia_Segunda_Feira.AddDays(-1)
            Loop

        Catch ex As Exception
            MsgBox(Err.Description)

        End Try
    End Sub


End Class
End Namespace
