Imports System.Configuration
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports BELVIFEN

''' <summary>
''' Menu items and buttons of frmPrincipal, each clicked in the started program. The test's socket
''' is the turnstile: it reads the frames the program sends and sends the replies.
''' </summary>
Public Class MenuTests
    Implements IClassFixture(Of BancoFixture), IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own listener, form and
    ''' accepted connection, and Dispose tears them down afterwards.
    ''' </summary>
    Private ReadOnly escuta As TcpListener = CatracaDeTeste.Escuta()
    ''' <summary>
    ''' Not ReadOnly because the reconnect test replaces it with the socket accepted on the second
    ''' connection, so Dispose closes the live one.
    ''' </summary>
    Private Catraca As Socket
    Private ReadOnly form As New frmPrincipal
    ' Message boxes seen; Responder answers the other dialogs (and may answer a message box).
    Private ReadOnly Mensagens As New List(Of String)
    ''' <summary>
    ''' The default answers no dialog; tests assign their own before clicking the menu that opens
    ''' one.
    ''' </summary>
    Private Responder As Func(Of Form, Boolean) = Function(f) False
    Private ReadOnly relogio As System.Windows.Forms.Timer

    ''' <summary>
    ''' The culture is set before any date text is formatted or the form starts. The seed runs only
    ''' while cad_dono is empty, so the shared database gets the rows once rather than once per
    ''' test.
    ''' </summary>
    Public Sub New(banco As BancoFixture)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        If Retorna_Consulta("select count(*) from cad_dono", "") = "0" Then
            Executa_Comando("insert into cad_dono (cod_modelo_catraca, recado, liberacao_manual, nomeproprietario, ip_catraca) values (1, 'Bem-vindo', 'A', 'ACADEMIA', '127.0.0.1')", "")
            Executa_Comando("insert into cad_clientes_config (tipo_treino, tirar_foto) values ('C', 0)", "")
            Executa_Comando("insert into cad_funcionario (cod_fun, nome, senha, ativo, adm, usuario) values (1, 'GERENTE', '123', 1, 1, 1)", "")
            Executa_Comando("insert into cad_clientes (cod_cli, nome) values (7, 'ANA MARIA')", "")
            ' The payment period runs from two months ago to one month ago, so it has already
            ' ended today. For example, on 15/06 it covers 15/04 to 15/05, which makes client 7
            ' late for the denied-access test.
            Executa_Comando("insert into mov_recebimento (cod_cli, de, ate) values (7, '" & Format(Now.AddMonths(-2), "dd/MM/yyyy") & "', '" & Format(Now.AddMonths(-1), "dd/MM/yyyy") & "')", "")
        End If
        ' The lambda reads the field on each call, so a Responder assigned later in a test still
        ' takes effect after the timer was created here.
        relogio = Dialogos(Mensagens, Function(f) Responder(f))
        form.Show()
        ' The title shows the turnstile IP only after the form has read its settings. AcceptSocket
        ' then blocks until the program connects.
        Espera(Function() form.Text.Contains("IP catraca"))
        Catraca = escuta.AcceptSocket()
        ' A blocking receive that waits for a frame that never comes fails after 10 seconds
        ' instead of hanging the run.
        Catraca.ReceiveTimeout = 10000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Catraca.Close()
        relogio.Stop()
        escuta.Stop()
    End Sub

    ''' <summary>
    ''' Looks up a property by name, public or not, because the form's controls are reached as
    ''' properties. A wrong name yields Nothing from GetProperty and fails at GetValue.
    ''' </summary>
    Private Function Item(Of T)(nome As String) As T
        Return form.GetType().GetProperty(nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form)
    End Function

    Private Function Mensagem() As String
        ' Searches nested containers as well; the index throws if no control has that name.
        Return form.Controls.Find("lblMensagem", True)(0).Text
    End Function

    Private Function Campo(f As Form, nome As String) As Control
        Return f.Controls.Find(nome, True)(0)
    End Function

    <Fact>
    Public Sub Login_Errado_Mantem_Liberacao_Manual_Desabilitada_E_Certo_Libera()
        Dim liberar = Item(Of ToolStripButton)("tolLiberarCatraca")
        Dim senha As String = "errada"
        ' Handles only the login window: it picks the first user, types the current value of senha
        ' and returns True to mark the dialog as answered.
        Responder = Function(f)
                        If Not TypeOf f Is frmUtilLogin Then Return False
                        CType(Campo(f, "cmbUsuario"), ComboBox).SelectedIndex = 0
                        Campo(f, "txtSenha").Text = senha
                        ' Posted, so the message box it shows is answered by the next tick; still
                        ' open after it (wrong password), the window is closed: "0" stays.
                        f.BeginInvoke(New MethodInvoker(Sub()
                                                            CType(Campo(f, "btnEntrar"), Button).PerformClick()
                                                            If f.Visible Then f.Close()
                                                        End Sub))
                        Return True
                    End Function
        ' Manual release starts disabled and stays so until a login succeeds.
        Assert.False(liberar.Enabled)
        Item(Of ToolStripMenuItem)("mnuLogin").PerformClick()
        Assert.Contains("Senha digitada incorretamente", Mensagens)
        Assert.Equal("0", cfg.SenhaDigitadaCorretamente)
        Assert.False(liberar.Enabled)
        ' Spaces are part of the password.
        senha = " 123"
        Item(Of ToolStripMenuItem)("mnuLogin").PerformClick()
        Assert.False(liberar.Enabled)

        senha = "123"
        Item(Of ToolStripMenuItem)("mnuLogin").PerformClick()
        Assert.True(liberar.Enabled)
        ' Releasing sends the release frame for the selected client and then clears Cod_Cli back
        ' to 0.
        cfg.Cod_Cli = 7
        liberar.PerformClick()
        Assert.Equal("11+REON+00+1]10]Acesso liberado!]", Quadro(Catraca))
        Assert.Equal(0, cfg.Cod_Cli)
    End Sub

    <Fact>
    Public Sub Aluno_Em_Atraso_Negado_E_Liberado_Grava_Visita_Manual()
        ' The access request for client 7 is denied because the seeded payment has expired, which
        ' then reveals the button for releasing the student.
        Envia(Catraca, "01+REON+000+0]7]" & Format(Now, "dd/MM/yyyy HH:mm:ss") & "]")
        Assert.Equal("11+REON+00+30]10]Mensalidade Vencida]", Quadro(Catraca))
        Dim aluno = Item(Of ToolStripButton)("tolLiberarAluno")
        Espera(Function() aluno.Visible)
        aluno.PerformClick()
        Assert.Equal("11+REON+00+1]10]Acesso liberado!]", Quadro(Catraca))
        ' The visit row written by the release is flagged as manual.
        Assert.Equal("1", Retorna_Consulta("select liberacao_manual from mov_frequencia where cod_cli = 7", ""))
        Assert.False(aluno.Visible)
        ' The rotation after the release records no second visit.
        Envia(Catraca, "01+REON+000+81]]" & Format(Now, "dd/MM/yyyy HH:mm:ss") & "]")
        ' No frame comes back for the rotation, so there is nothing to wait on; the pause gives
        ' the program's receiving thread time to act before the count is checked.
        Thread.Sleep(500)
        Assert.Equal("1", Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = 7", ""))
    End Sub

    <Fact>
    Public Sub Recado_Fixo_Alterado_Pelo_Formulario()
        ' Checks that the form opens with the stored message, then replaces it and posts the
        ' Gravar click so the recording dialog can be answered.
        Responder = Function(f)
                        If Not TypeOf f Is frmAlteraTexto Then Return False
                        Assert.Equal("Bem-vindo", Campo(f, "txtRecado").Text)
                        Campo(f, "txtRecado").Text = "Boa tarde"
                        f.BeginInvoke(New MethodInvoker(AddressOf CType(Campo(f, "btnGravar"), Button).PerformClick))
                        Return True
                    End Function
        Item(Of ToolStripMenuItem)("AlterarRecadoFixoToolStripMenuItem").PerformClick()
        Assert.Contains("Gravação de dados OK", Mensagens)
        Assert.Equal("Boa tarde", Retorna_Consulta("select recado from cad_dono", ""))
        Assert.Equal("Boa tarde", Mensagem())
        ' Restores the seeded message, because the seed is not repeated for later tests.
        Executa_Comando("update cad_dono set recado = 'Bem-vindo'", "")
    End Sub

    <Fact>
    Public Sub Tarefa_Pendente_Verificada_Executada_E_Excluida()
        ' A pending 'RD' task for client 7 shows as "Ler digital: 7". Running it sends the
        ' request, and the reply carrying a 384-character template deletes the task and stores the
        ' template in dd0.
        Executa_Comando("insert into mov_funcao_sf (id_catraca, funcao, cod_cli) values (1, 'RD', 7)", "")
        Dim tarefa = Item(Of ToolStripButton)("tolTarefaAtual")
        Item(Of ToolStripButton)("tolVerificarTarefas").PerformClick()
        Assert.True(tarefa.Visible)
        Assert.Equal("Ler digital: 7", tarefa.Text)
        tarefa.PerformClick()
        Assert.True(Item(Of ContextMenuStrip)("ContextMenuStrip1").Visible)
        Item(Of ToolStripMenuItem)("ExecutarTarefaToolStripMenuItem").PerformClick()
        Assert.Equal("00+RD+00+D]7", Quadro(Catraca))
        Dim digital As New String("A"c, 384)
        Envia(Catraca, "01+RD+000+D]7}1}0{" & digital & "}")
        Espera(Function() Retorna_Consulta("select count(*) from mov_funcao_sf", "") = "0")
        Assert.Equal(digital, Retorna_Consulta("select dd0 from cad_clientes where cod_cli = 7", ""))
        Assert.False(ExecutandoTarefaParalela)

        ' An 'EF' task is deleted from the menu without being run: the row disappears and the task
        ' button hides.
        Executa_Comando("insert into mov_funcao_sf (id_catraca, funcao, cod_cli) values (1, 'EF', 7)", "")
        Item(Of ToolStripButton)("tolVerificarTarefas").PerformClick()
        Assert.Equal("Apagar face: 7", tarefa.Text)
        Item(Of ToolStripMenuItem)("ExcluirTarefaToolStripMenuItem").PerformClick()
        Assert.Equal("0", Retorna_Consulta("select count(*) from mov_funcao_sf", ""))
        Assert.False(tarefa.Visible)
    End Sub

    <Fact>
    Public Sub Menus_Da_Catraca_Enviam_Os_Comandos()
        Item(Of ToolStripMenuItem)("AcertarDataEHoraToolStripMenuItem").PerformClick()
        ' Only the date prefix is compared, since the time sent can differ from the moment of the
        ' check.
        Assert.StartsWith("00+EH+00+" & Format(Now, "dd/MM/yy"), Quadro(Catraca))
        Item(Of ToolStripMenuItem)("ToolStripMenuItem5").PerformClick()
        Assert.Equal("00+EC+00+MENSAGEM_PADRAO[ACADEMIA]", Quadro(Catraca))
        Item(Of ToolStripMenuItem)("LiberarParaAEsquerdaToolStripMenuItem").PerformClick()
        Assert.Equal("11+REON+00+2]10]Liberado para sair]", Quadro(Catraca))
        Item(Of ToolStripMenuItem)("BloquearAmbosOsLadosToolStripMenuItem").PerformClick()
        Assert.Equal("11+REON+00+30]10]Bloqueado]", Quadro(Catraca))

        ' Deleting every face asks first; "Yes" sends it and the reply is shown.
        Responder = Function(f)
                        f.DialogResult = DialogResult.Yes
                        Return True
                    End Function
        Item(Of ToolStripMenuItem)("ApagarTodasAsFacesToolStripMenuItem").PerformClick()
        Assert.Contains("Confirma apagar todas as faces da catraca?", Mensagens)
        Assert.Equal("00+EF+00+T]", Quadro(Catraca))
        ' The turnstile's reply is what produces the success text on the label.
        Envia(Catraca, "01+ED+000")
        Espera(Function() Mensagem().StartsWith("Exclusão da FACE"))
        Assert.Equal("Exclusão da FACE: 0 - TODAS AS FACES realizada com sucesso!!!", Mensagem())
    End Sub

    <Fact>
    Public Sub Conexao_Perdida_Mostra_O_Botao_Que_Reconecta()
        Dim conectar = Item(Of ToolStripButton)("tolConectarCatraca")
        ' Closing the test side drops the program's connection, which brings up the reconnect
        ' button.
        Catraca.Close()
        Espera(Function() conectar.Visible)
        Assert.True(conectar.Visible)
        conectar.PerformClick()
        ' The program connects again on the same listener.
        Catraca = escuta.AcceptSocket()
        Assert.False(conectar.Visible)
        Item(Of ToolStripButton)("tolLocalCatraca").PerformClick()
        ' The location message holds the IP followed by a colon, with text after it.
        Assert.Contains(Mensagens, Function(m) m.Contains("IP catraca: 127.0.0.1:"))
    End Sub
End Class
