' Keeps the form linked to the turnstile over TCP: it connects, frames and sends commands, records
' visits and runs the biometric tasks queued in mov_funcao_sf. The Shown handler stops a second
' copy, connects (under the IDE only if the user agrees), clears this turnstile's tasks, restores
' the saved size and position, and starts EsperaDigital on its own thread before setting the title
' and the release buttons. Every outgoing command passes through Envia_Catraca and then Send, over
' the socket that Conectar_Catraca opens. The handlers share cfg.Cod_Cli and
' ExecutandoTarefaParalela with EsperaDigital: releases zero the student code, while task and
' delete commands load the student and raise the flag before sending.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Data.SqlClient

Namespace BELVIFEN
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Socket opened by Conectar_Catraca and used by every Envia_Catraca call; each reconnect
    ''' replaces it with a new socket.
    ''' </summary>
    Dim client As Socket
    ''' <summary>
    ''' Set to False before the duplicate-instance close and to True only after Shown has finished
    ''' its setup.
    ''' </summary>
    Dim PerguntarFechamento As Boolean
    ''' <summary>
    ''' Value of cad_dono.liberacao_manual; "", "A"/"E" and "T" each pick a different visibility for
    ''' the release button and the login menu.
    ''' </summary>
    Dim TipoLiberacao As String
    ''' <summary>
    ''' Text handed to ChamaMetodo after setup, at the end of each clock cycle and after a
    ''' reconnect.
    ''' </summary>
    Dim Recado As String


    Private Sub frmPrincipal_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim Conexao As New System.Data.SqlClient.SqlConnection(StringConexao)
        Try
            ' The single-instance check runs only when one turnstile is configured. The process
            ' list includes this copy, so a count above 1 means another copy is already running.
            If My.Settings.Qtd_Catracas = 1 Then
                Dim Programas() As Process = Process.GetProcessesByName("BELVIFEN")
                Dim lintQtdProcessos As Integer = 0
                For Each Prog As Process In Programas
                    lintQtdProcessos += 1
                Next

                If lintQtdProcessos > 1 Then
                    Me.PerguntarFechamento = False
                    Me.Close()
                    Exit Sub
                End If
            End If


            Dim catraca As Boolean
            catraca = False
            ' Under the IDE the connection is optional; anywhere else a failed connection closes
            ' the form. catraca records whether it connected, so the listener thread below starts
            ' only in that case.
            If Retorna_IDE() Then
                If MsgBox("Deseja conectar na catraca?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    If Not Conectar_Catraca() Then
                        MsgBox("Nâo foi possivel conectar com a catraca", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                        Me.Close()
                        Exit Sub
                    End If
                    catraca = True
                End If
            Else
                If Not Conectar_Catraca() Then
                    MsgBox("Nâo foi possivel conectar com a catraca", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Me.Close()
                    Exit Sub
                End If
            End If


            ' Tasks left for this turnstile are deleted at every start, so tolVerificarTarefas
            ' only sees tasks queued after this start.
            Executa_Comando("delete mov_funcao_sf where id_catraca = " & My.Settings.ID_Catraca.ToString, "")

            Try
                ' Only positive height and width replace the designer values. The location is set
                ' only when both stored coordinates are positive, and is offset from the origin of
                ' the first screen in AllScreens.
                Dim Comando As New SqlCommand("select * from cad_formularios_tamanho where id_catraca = " & My.Settings.ID_Catraca.ToString, Conexao)
                Comando.Connection.Open()
                ' CloseConnection makes data.Close also close Conexao; the outer Finally closes it
                ' again, which does no harm.
                Dim data As SqlDataReader = Comando.ExecuteReader(CommandBehavior.CloseConnection)
                If data.Read Then
                    If data!altura > 0 Then
                        Me.Height = data!altura
                    End If
                    If data!largura > 0 Then
                        Me.Width = data!largura
                    End If
                    Dim mainScreen As Screen = System.Windows.Forms.Screen.AllScreens(0)
                    If data!posicao_x > 0 And data!posicao_y > 0 Then
                        Me.Location = mainScreen.Bounds.Location + New Point(data!posicao_y, data!posicao_x)
                    End If
                End If
                data.Close()
            Catch ex As Exception
                MsgBox(Err.Description)
            End Try

            ' Outside the IDE the form only gets here connected, so the listener always starts.
            ' Under the IDE it starts only if the user chose to connect.
            If Not Retorna_IDE() Then
                Dim myThread As Thread
                myThread = New Thread(AddressOf EsperaDigital)
                myThread.Start()
            Else
                If catraca Then
                    Dim myThread As Thread
                    myThread = New Thread(AddressOf EsperaDigital)
                    myThread.Start()
                End If
            End If
            Me.Text = Me.Text & " Versão: " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Revision.ToString & " IP catraca: " & cfg.IP_Catraca

            ' "" hides both controls. "A" or "E" shows the release button disabled and shows the
            ' login menu. "T" enables the button and hides the login menu. Any other value leaves
            ' the designer visibility.
            If My.Settings.Botao_Liberar_Catraca Then
                Me.TipoLiberacao = Retorna_Consulta("select liberacao_manual from cad_dono", "")
                If Me.TipoLiberacao = "" Then
                    tolLiberarCatraca.Visible = False
                    mnuLogin.Visible = False
                ElseIf Me.TipoLiberacao = "A" Or Me.TipoLiberacao = "E" Then
                    tolLiberarCatraca.Visible = True
                    tolLiberarCatraca.Enabled = False
                    mnuLogin.Visible = True
                ElseIf Me.TipoLiberacao = "T" Then
                    tolLiberarCatraca.Visible = True
                    tolLiberarCatraca.Enabled = True
                    mnuLogin.Visible = False
                End If
            End If

            Me.PerguntarFechamento = True
            ChamaMetodo(Recado)
        Catch ex As Exception
            MsgBox(Err.Description)
        Finally
            Conexao.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Both events are created anew by Conectar_Catraca. ConnectCallback sets connectDone, and
    ''' SendCallback sets sendDone after each send.
    ''' </summary>
    Public Shared connectDone As ManualResetEvent
    Public Shared sendDone As ManualResetEvent

    ''' <summary>
    ''' Runs on a thread-pool thread. If the connect failed, EndConnect throws, connectDone stays
    ''' unset, and the five-second wait in Conectar_Catraca runs out.
    ''' </summary>
    Private Shared Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try
            Dim client As Socket = CType(ar.AsyncState, Socket)
            client.EndConnect(ar)
            Console.WriteLine("Socket connected to {0}", client.RemoteEndPoint.ToString())
            connectDone.Set()
        Catch ex As Exception
            MsgBox("Erro funçao ConnectCallback: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Conecta na catraca em cfg.IP_Catraca (cad_dono) e na porta My.Settings.Porta_Catraca.
    ''' Sem conexão em 5 segundos mostra tolConectarCatraca.
    ''' </summary>
    Public Function Conectar_Catraca() As Boolean
        Try
            ' Fresh unsignalled events on every attempt, so a signal left over from an earlier
            ' connection cannot end this wait early.
            connectDone = New ManualResetEvent(False)
            sendDone = New ManualResetEvent(False)
            client = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            client.BeginConnect(cfg.IP_Catraca, My.Settings.Porta_Catraca, New AsyncCallback(AddressOf ConnectCallback), client)
            ' WaitOne returns True only if ConnectCallback signals within 5000 ms; on a timeout
            ' the socket is closed and the call reports failure.
            Conectado = connectDone.WaitOne(5000)
            If Not Conectado Then client.Close()
        Catch ex As Exception
            Conectado = False
        End Try
        ' The reconnect button is shown exactly while there is no connection.
        tolConectarCatraca.Visible = Not Conectado
        Return Conectado
    End Function

    ''' <summary>
    ''' Contagem regressiva em tolRelogio; ao chegar a zero tira a foto, volta ao recado e
    ''' recomeça do intervalo.
    ''' </summary>
    Private Sub tmrRelogio_Tick(sender As Object, e As EventArgs) Handles tmrRelogio.Tick
        Try
            ' Val turns text that is not a number into 0, which falls to the reset branch. With an
            ' interval of 3 the label reads "3", "2", "1", and on the next tick it goes back to 3.
            If Val(tolRelogio.Text) > 1 Then
                tolRelogio.Text = Val(tolRelogio.Text) - 1
            Else
                tolRelogio.Text = Intervalo_Relogio
                MostraFoto("")
                ChamaMetodo(Recado)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' XOR of every character code. For "AB" that is 0x41 Xor 0x42 = 0x03, and an empty string
    ''' gives 0. A character above 255 makes Convert.ToByte throw, so the function returns 0.
    ''' </summary>
    Public Function calcCheckSumString(data As String) As Byte
        Try
            Dim Temp As Byte = 0
            For Cont As Integer = 0 To data.Length - 1
                Temp = Temp Xor Convert.ToByte(data.ElementAt(Cont))
            Next
            Return Temp
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' ISO-8859-1 maps each character from 0 to 255 to the single byte of the same value, so the
    ''' length, zero and checksum characters of a frame go out unchanged. BeginSend returns at once;
    ''' completion is reported in SendCallback.
    ''' </summary>
    Private Shared Sub Send(client As Socket,
        data As String)
        Try
            Dim byteData As Byte() = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(data)
            client.BeginSend(byteData, 0, byteData.Length, 0, _
                New AsyncCallback(AddressOf SendCallback), client)
        Catch ex As Exception
            MsgBox("Erro na função Send: " & Err.Description)
        End Try
    End Sub

    Private Shared Sub SendCallback(ByVal ar As IAsyncResult)
        Try
            Dim client As Socket = CType(ar.AsyncState, Socket)
            Dim bytesSent As Integer = client.EndSend(ar)
            Console.WriteLine("Sent {0} bytes to server.", bytesSent)
            sendDone.Set()
        Catch ex As Exception
            MsgBox("Erro na função SendCallback: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Returns without writing when cfg.Cod_Cli is not in CAD_CLIENTES, which covers the 0 left by
    ''' manual releases unless a client 0 exists.
    ''' </summary>
    Public Sub Grava_Frequencia(Optional Liberacao_Manual As Integer = 0)
        Try
            Dim varUltimoID As Integer = 0
            If Retorna_Consulta("SELECT COD_CLI FROM CAD_CLIENTES WHERE COD_CLI = " & cfg.Cod_Cli.ToString, "") = "" Then Exit Sub
            ' The value from Dados_Ultimo for mov_frequencia.id is used as it is for the new row's
            ' id.
            varUltimoID = Dados_Ultimo("mov_frequencia", "id")
            cfg.SQL = "insert into mov_frequencia"
            cfg.SQL = cfg.SQL & "(id, cod_cli, data, hora, liberacao_manual)"
            cfg.SQL = cfg.SQL & "values"
            ' The date is written with ToShortDateString. The count below matches days with a
            ' dd/MM/yyyy string, so it counts this row only when both formats agree.
            cfg.SQL = cfg.SQL & " (" & varUltimoID.ToString & ", " & cfg.Cod_Cli.ToString & ",'" & Now.Date.ToShortDateString & "','" & Format(TimeOfDay, "HH:mm") & "', " & Liberacao_Manual.ToString & ")"
            Executa_Comando(cfg.SQL, "")

            cfg.VarPublica1 = Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = " & cfg.Cod_Cli.ToString & " and data='" & Format(Date.Now, "dd/MM/yyyy") & "'", "")
            ' qtd_dias_feito goes up only when the count is exactly 1, which is the first visit of
            ' the day. A second visit counts 2 and leaves it unchanged.
            If Valida_Numero(cfg.VarPublica1) Then
                If Convert.ToInt32(cfg.VarPublica1) = 1 Then
                    Executa_Comando("update cad_clientes set qtd_dias_feito = qtd_dias_feito + 1 where cod_cli = " & cfg.Cod_Cli.ToString, "")
                End If
            End If
        Catch ex As Exception
            ' Quotes are removed from the description and doubled in the SQL so that the logged
            ' text stays one SQL literal.
            Executa_Comando("insert into mov_erros (erro, cod_fun) values ('ERRO BELVIFEN: " & Err.Description.Replace("'", "") & vbCrLf & cfg.SQL.Replace("'", "''") & vbCrLf & "', 1)", "")
            MsgBox("Erro na função Grava_Frequencia: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Monta o quadro como EsperaDigital (STX, tamanho, 0, dados, checksum, ETX) e o envia à
    ''' catraca. Indice é o da catraca comum ("00" comandos, "11" liberação); na 8x vale o código
    ''' que ela mandou.
    ''' </summary>
    Private Sub Envia_Catraca(ByVal Indice As String, ByVal Comando As String)
        ' On the 8x model the code it sent replaces the index given by the caller.
        If Catraca8x And CodigoCatraca8x <> "" Then Indice = CodigoCatraca8x
        Dim frame1 As String = Indice & Comando
        preCommand = ""
        Dim preCommand2 As String = ""
        ' Trace with Indice "00" and Comando "+X": the frame is 02, 04, 00, "00+X", checksum, 03.
        ' The checksum covers the length, the zero and the data but not STX: 0x04 Xor 0x00 Xor
        ' 0x30 Xor 0x30 Xor 0x2B Xor 0x58 = 0x77.
        preCommand2 += Chr(&H2)
        ' The length takes a single character, followed by a zero high byte.
        preCommand += Chr(frame1.Length)
        preCommand += Chr(&H0) ' lenght High
        preCommand += frame1 ' dados - Comando (tudo em maiusculo)
        Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
        preCommand2 += preCommand
        preCommand2 += Convert.ToChar(checksum)
        preCommand2 += Chr(&H3)
        Send(client, preCommand2) ' envia via texto
    End Sub

    Private Sub tolConectarCatraca_Click(sender As Object, e As EventArgs) Handles tolConectarCatraca.Click
        Try
            ' Each successful reconnect starts another EsperaDigital thread on the new socket.
            If Conectar_Catraca() Then
                Dim myThread As Thread
                myThread = New Thread(AddressOf EsperaDigital)
                myThread.Start()
                ChamaMetodo(Recado)
            Else
                MsgBox("Nâo foi possivel conectar com a catraca", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Liberação manual, sem aluno: cfg.Cod_Cli fica 0 para o giro que vem depois não gravar
    ''' visita.
    ''' </summary>
    Private Sub tolLiberarCatraca_Click(sender As Object, e As EventArgs) Handles tolLiberarCatraca.Click
        Try
            cfg.Cod_Cli = 0
            Envia_Catraca("11", "+REON+00+1]10]Acesso liberado!]")
            ChamaMetodo("Catraca liberada manualmente")
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Libera o aluno barrado por mensalidade vencida (cfg.Cod_Cli). A visita é gravada aqui como
    ''' liberação manual, antes do envio, e o giro que vem depois não grava outra.
    ''' </summary>
    Private Sub tolLiberarAluno_Click(sender As Object, e As EventArgs) Handles tolLiberarAluno.Click
        Try
            ' Order matters here: the visit must be written and the name shown while cfg.Cod_Cli
            ' still holds the student, and only then is the code zeroed before the turnstile is
            ' released.
            Grava_Frequencia(1)
            ChamaMetodo(cfg.Nome_Cli & vbNewLine & "Liberado manualmente")
            cfg.Cod_Cli = 0
            Envia_Catraca("11", "+REON+00+1]10]Acesso liberado!]")
            ' HabilitaBotao(False) runs once the release is sent, so the same student cannot be
            ' released twice.
            HabilitaBotao(False)
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    ' Sentidos: 1 entrada, 2 saída, 3 ambos, 30 bloqueia (o mesmo código da negação).
    Private Sub LiberarParaADireitaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LiberarParaADireitaToolStripMenuItem.Click
        ' Zeroed for the same reason as in the manual release, so the turn that follows writes no
        ' visit.
        cfg.Cod_Cli = 0
        Envia_Catraca("11", "+REON+00+1]10]Liberado para entrar]")
    End Sub

    Private Sub LiberarParaAEsquerdaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LiberarParaAEsquerdaToolStripMenuItem.Click
        cfg.Cod_Cli = 0
        Envia_Catraca("11", "+REON+00+2]10]Liberado para sair]")
    End Sub

    Private Sub LiberarAmbosOsLadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LiberarAmbosOsLadosToolStripMenuItem.Click
        cfg.Cod_Cli = 0
        Envia_Catraca("11", "+REON+00+3]10]Liberado]")
    End Sub

    Private Sub BloquearAmbosOsLadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BloquearAmbosOsLadosToolStripMenuItem.Click
        ' Blocking sends no release, so cfg.Cod_Cli is left as it is.
        Envia_Catraca("11", "+REON+00+30]10]Bloqueado]")
    End Sub

    ''' <summary>
    ''' Acerta o relógio da catraca pelo do computador. O botão FACE (oculto) tem o mesmo ícone
    ''' de relógio e faz o mesmo.
    ''' </summary>
    Private Sub AcertarDataEHoraToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AcertarDataEHoraToolStripMenuItem.Click, ToolStripButton5.Click
        Envia_Catraca("00", "+EH+00+" & Format(Now, "dd/MM/yy HH:mm:ss") & "]00/00/00]00/00/00")
        ChamaMetodo("Data e hora da catraca: " & Format(Now, "dd/MM/yyyy HH:mm"))
    End Sub

    ''' <summary>
    ''' Põe no display da catraca o nome da academia (cad_dono.nomeproprietario).
    ''' </summary>
    Private Sub ToolStripMenuItem5_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem5.Click
        Envia_Catraca("00", "+EC+00+MENSAGEM_PADRAO[" & cfg.NomeProprietario & "]")
        ChamaMetodo("Nome no display da catraca: " & cfg.NomeProprietario)
    End Sub

    ''' <summary>
    ''' Apaga biometrias na catraca depois de confirmar. Funcao "ED" (digital) ou "EF" (face) vai
    ''' em Funcoes.ApagaDigital; a resposta (01+ED+000 ou 026) é tratada em EsperaDigital, que
    ''' mostra cfg.Cod_Cli e cfg.Nome_Cli.
    ''' </summary>
    Private Sub Apaga_Na_Catraca(ByVal Funcao As String, ByVal Parametro As String, ByVal Descricao As String)
        Try
            ' Cancelling returns before any shared state changes.
            If MsgBox("Confirma apagar " & Descricao.ToLower & " da catraca?", vbYesNo + vbQuestion) <> vbYes Then Exit Sub
            ' Cod_Cli, Nome_Cli, ApagaDigital and the flag are all set before sending, so they are
            ' in place when the reply is handled.
            cfg.Cod_Cli = 0
            cfg.Nome_Cli = Descricao
            Funcoes.ApagaDigital = Funcao
            ExecutandoTarefaParalela = True
            Envia_Catraca("00", "+" & Funcao & "+00+" & Parametro)
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub ApagarDigitaisToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ApagarDigitaisToolStripMenuItem.Click
        ' The parameter picks the scope: "T]" for every record of the chosen kind, "A]500" for the
        ' oldest 500, and "D]" plus a code for one student.
        Apaga_Na_Catraca("ED", "T]", "TODAS AS DIGITAIS")
    End Sub

    Private Sub ApagarTodasAsFacesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ApagarTodasAsFacesToolStripMenuItem.Click
        Apaga_Na_Catraca("EF", "T]", "TODAS AS FACES")
    End Sub

    Private Sub Apagar500BiometriasMaisAntigasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Apagar500BiometriasMaisAntigasToolStripMenuItem.Click
        Apaga_Na_Catraca("ED", "A]500", "AS 500 BIOMETRIAS MAIS ANTIGAS")
    End Sub

    Private Sub ApagarUmaBiometriaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ApagarUmaBiometriaToolStripMenuItem.Click
        Try
            Dim Codigo As String = InputBox("Código do aluno:", "Apagar uma biometria")
            ' An entry that Valida_Numero rejects, including a cancelled InputBox, returns without
            ' sending anything.
            If Not Valida_Numero(Codigo) Then Exit Sub
            cfg.Cod_Cli = Codigo
            ' Loads the student's data for cfg.Cod_Cli, including the name that the reply handling
            ' shows.
            Pega_Dados_Cliente()
            Funcoes.ApagaDigital = "ED"
            ExecutandoTarefaParalela = True
            Envia_Catraca("00", "+ED+00+D]" & cfg.Cod_Cli.ToString)
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    ' Tarefa pendente (mov_funcao_sf) mostrada em tolTarefaAtual: "CB" cadastrar digital, "RD" ler
    ' digital, "ED" apagar digital, "EF" apagar face.
    Private TarefaFuncao As String = ""
    ''' <summary>
    ''' Student code of the loaded task; it is meaningful only while TarefaFuncao is not empty.
    ''' </summary>
    Private TarefaCodCli As Integer

    Private Sub tolVerificarTarefas_Click(sender As Object, e As EventArgs) Handles tolVerificarTarefas.Click
        Dim cn As New SqlConnection(StringConexao)
        Try
            ' Cleared first, so an empty result or a failed query leaves no task loaded and the
            ' button hidden.
            TarefaFuncao = ""
            Dim cmd As New SqlCommand("select top 1 funcao, cod_cli from mov_funcao_sf where id_catraca = @id_catraca", cn)
            cmd.Parameters.AddWithValue("@id_catraca", My.Settings.ID_Catraca)
            cmd.Connection.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If dr.Read Then
                TarefaFuncao = dr("funcao").ToString
                TarefaCodCli = dr("cod_cli")
            End If
            dr.Close()
            If TarefaFuncao = "" Then
                tolTarefaAtual.Visible = False
                ChamaMetodo("Nenhuma tarefa para esta catraca")
                Exit Sub
            End If
            Select Case TarefaFuncao
                Case "CB" : tolTarefaAtual.Text = "Cadastrar digital"
                Case "RD" : tolTarefaAtual.Text = "Ler digital"
                Case "ED" : tolTarefaAtual.Text = "Apagar digital"
                Case "EF" : tolTarefaAtual.Text = "Apagar face"
                Case Else : tolTarefaAtual.Text = TarefaFuncao
            End Select
            ' For example, "CB" with code 42 shows "Cadastrar digital: 42".
            tolTarefaAtual.Text &= ": " & TarefaCodCli.ToString
            tolTarefaAtual.Visible = True
            ChamaMetodo("Tarefa: " & tolTarefaAtual.Text)
        Catch ex As Exception
            MsgBox(Err.Description)
        Finally
            cn.Close()
        End Try
    End Sub

    Private Sub tolTarefaAtual_Click(sender As Object, e As EventArgs) Handles tolTarefaAtual.Click
        ' Opens the task menu just below the button on the tool strip.
        ContextMenuStrip1.Show(ToolStrip1, New Point(tolTarefaAtual.Bounds.Left, tolTarefaAtual.Bounds.Bottom))
    End Sub

    ''' <summary>
    ''' Envia o comando da tarefa; a resposta da catraca é tratada em EsperaDigital
    ''' (ExecutandoTarefaParalela), que também apaga a tarefa de mov_funcao_sf.
    ''' </summary>
    Private Sub ExecutarTarefaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExecutarTarefaToolStripMenuItem.Click
        Try
            If TarefaFuncao = "" Then Exit Sub
            cfg.Cod_Cli = TarefaCodCli
            Pega_Dados_Cliente()
            ExecutandoTarefaParalela = True
            Select Case TarefaFuncao
                Case "CB"
                    ' Enrolment uses ECAR; reading and deleting send "D]" followed by the student
                    ' code.
                    Envia_Catraca("00", "+ECAR+00+1+I[" & cfg.Cod_Cli.ToString & "[")
                Case "RD"
                    Envia_Catraca("00", "+RD+00+D]" & cfg.Cod_Cli.ToString)
                Case "ED", "EF"
                    Funcoes.ApagaDigital = TarefaFuncao
                    Envia_Catraca("00", "+" & TarefaFuncao & "+00+D]" & cfg.Cod_Cli.ToString)
                Case Else
                    ' For an unknown function nothing is sent and the flag is cleared again; the
                    ' status message and the local clearing below still happen.
                    ExecutandoTarefaParalela = False
            End Select
            ChamaMetodo("Executando: " & tolTarefaAtual.Text & " - " & cfg.Nome_Cli)
            ' With TarefaFuncao cleared, Executar and Excluir do nothing until tolVerificarTarefas
            ' loads a task again.
            TarefaFuncao = ""
            tolTarefaAtual.Visible = False
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub ExcluirTarefaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExcluirTarefaToolStripMenuItem.Click
        Dim cn As New SqlConnection(StringConexao)
        Try
            If TarefaFuncao = "" Then Exit Sub
            ' The delete matches turnstile, function and student, so it also removes duplicate
            ' rows of the same task.
            Dim cmd As New SqlCommand("delete from mov_funcao_sf where id_catraca = @id_catraca and funcao = @funcao and cod_cli = @cod_cli", cn)
            cmd.Parameters.AddWithValue("@id_catraca", My.Settings.ID_Catraca)
            cmd.Parameters.AddWithValue("@funcao", TarefaFuncao)
            cmd.Parameters.AddWithValue("@cod_cli", TarefaCodCli)
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
            ChamaMetodo("Tarefa excluída: " & tolTarefaAtual.Text)
            TarefaFuncao = ""
            tolTarefaAtual.Visible = False
        Catch ex As Exception
            MsgBox(Err.Description)
        Finally
            cn.Close()
        End Try
    End Sub

    Private Sub lblMensagem_Click(sender As Object, e As EventArgs) Handles lblMensagem.Click

    End Sub

End Class
End Namespace
