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
''' A member presents a code at the turnstile (the test's socket): EsperaDigital's rules release or
''' deny with the program's frames and messages.
''' </summary>
Public Class AcessoTests
    Implements IClassFixture(Of BancoFixture), IDisposable

    ''' <summary>
    ''' Escuta binds this to a loopback port chosen by the system and writes that port into the
    ''' program's settings, so the form connects here.
    ''' </summary>
    Private ReadOnly escuta As TcpListener
    ''' <summary>
    ''' This is the accepted connection from the program, and every frame the tests send or read
    ''' travels on it.
    ''' </summary>
    Private ReadOnly Catraca As Socket
    Private ReadOnly form As New frmPrincipal
    Private ReadOnly relogio As System.Windows.Forms.Timer
    ''' <summary>
    ''' The Dialogos timer fills this with the text of each message box or other window it closes.
    ''' </summary>
    Private ReadOnly Mensagens As New List(Of String)

    Public Sub New(banco As BancoFixture)
        ' The program runs under pt-BR (README), its EsperaDigital thread too.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("pt-BR")
        ' Setting only the default would leave this test thread on its previous culture, and the
        ' "/" in the dd/MM/yyyy formats below follows the current culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        escuta = CatracaDeTeste.Escuta()
        ' xUnit builds this class once per test but the fixture and its database once per class,
        ' so the rows are seeded only by the first test to run.
        If Retorna_Consulta("select count(*) from cad_dono", "") = "0" Then
            Dim hoje As String = Format(Now, "dd/MM/yyyy")
            Executa_Comando("insert into cad_dono (cod_modelo_catraca, recado, nomeproprietario, ip_catraca) values (1, 'Bem-vindo', 'ACADEMIA', '127.0.0.1')", "")
            ' Each member gets at most two visits a day and an interval of 30. Members 3 and 4
            ' below are set up to break these limits.
            Executa_Comando("insert into cad_clientes_config (tipo_treino, tirar_foto, qtd_acessos_permitidos, intervalo_acessos) values ('C', 0, 2, 30)", "")
            Executa_Comando("insert into cad_clientes (cod_cli, nome, restricao_por_horario) values (1, 'CARLOS SOUZA', 0), (2, 'BIA', 0), (3, 'LIA', 0), (4, 'IVO', 0), (5, 'HUGO', 1), (6, 'DORA', 1)", "")
            For c As Integer = 1 To 6
                ' Every member has paid from yesterday to 30 days ahead, so the "PAGO ATE" day and
                ' month in the frames is today plus 30.
                Executa_Comando("insert into mov_recebimento (cod_cli, de, ate) values (" & c & ", '" & Format(Now.AddDays(-1), "dd/MM/yyyy") & "', '" & Format(Now.AddDays(30), "dd/MM/yyyy") & "')", "")
            Next
            Executa_Comando("insert into cad_clientes_bloqueados (cod_cli, mensagem) values (2, 'Procure a recepção')", "")
            ' Member 3 already has two visits today, which reaches the limit of 2. Member 4 came
            ' five minutes ago, inside the interval of 30.
            Executa_Comando("insert into mov_frequencia (id, cod_cli, data, hora, liberacao_manual) values (901, 3, '" & hoje & "', '06:00', 0), (902, 3, '" & hoje & "', '07:00', 0), (903, 4, '" & hoje & "', '" & Format(Now.AddMinutes(-5), "HH:mm") & "', 0)", "")
            ' DayOfWeek counts Sunday as 0, so dia runs from 1 to 7; on a Wednesday, 3 + 1 gives
            ' 4.
            Dim dia As Integer = Now.DayOfWeek + 1
            ' These rows cover only today: member 5 may enter from 00:00 to 00:01, and member 6
            ' all day.
            Executa_Comando("insert into cad_clientes_controle_acesso (cod_cli, dia, hora_i, hora_f) values (5, " & dia & ", '00:00', '00:01'), (6, " & dia & ", '00:00', '23:59')", "")
        End If
        ' Message boxes (errors) are recorded and closed.
        relogio = Dialogos(Mensagens)
        form.Show()
        ' Espera pumps messages so the shown form can start up; a title mentioning the turnstile
        ' IP is taken as the sign it is ready before the blocking accept.
        Espera(Function() form.Text.Contains("IP catraca"))
        Catraca = escuta.AcceptSocket()
        ' With ten seconds, a Receive that gets no frame fails the test instead of blocking it.
        Catraca.ReceiveTimeout = 10000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Threads started later fall back to the system culture instead of keeping pt-BR.
        CultureInfo.DefaultThreadCurrentCulture = Nothing
        form.Dispose()
        Catraca.Close()
        relogio.Stop()
        escuta.Stop()
    End Sub

    Private Function Mensagem() As String
        ' The search includes nested controls, and indexing (0) throws if the label is not found.
        Return form.Controls.Find("lblMensagem", True)(0).Text
    End Function

    Private Sub Apresenta(codigo As String)
        ' This builds the access request frame. For code 1 the data is 14 + 1 + 1 + 19 + 1 = 36
        ' bytes, which Envia wraps as 2, 36, 0, the data, the XOR checksum and 3.
        Envia(Catraca, "01+REON+000+0]" & codigo & "]" & Format(Now, "dd/MM/yyyy HH:mm:ss") & "]")
    End Sub

    <Fact>
    Public Sub Aluno_Pago_Liberado_Mostra_O_Nome_E_O_Giro_Grava_A_Visita()
        Apresenta("1")
        Assert.Equal("11+REON+00+1]10]PAGO ATE " & Format(Now.AddDays(30), "dd/MM") & "]", Quadro(Catraca))
        Espera(Function() Mensagem().Contains("Pago até"))
        Assert.Equal("CARLOS SOUZA" & vbNewLine & "Pago até:" & Format(Now.AddDays(30), "dd/MM/yyyy"), Mensagem())
        ' Code 81 with an empty code field reports the rotation as done, which leads the program
        ' to record the visit.
        Envia(Catraca, "01+REON+000+81]]" & Format(Now, "dd/MM/yyyy HH:mm:ss") & "]")
        Espera(Function() Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = 1", "") = "1")
        ' The rotation's handling ends by clearing cfg.Cod_Cli, which the next test's form shares.
        Espera(Function() cfg.Cod_Cli = 0)
        Assert.Equal("0", Retorna_Consulta("select liberacao_manual from mov_frequencia where cod_cli = 1", ""))
    End Sub

    <Fact>
    Public Sub Regras_Negam_Ou_Liberam_Com_Quadro_E_Mensagem()
        Dim pago As String = Format(Now.AddDays(30), "dd/MM")
        ' Code, frame after "11+REON+00+", message: EsperaDigital's denials in order, then a member in his time window.
        For Each caso As String() In {
                ({"99", "30]10] Nenhum Recebimento]", "Nenhum recebimento encontrado"}),
                ({"2", "30]10] Cliente bloqueado!]", "Procure a recepção"}),
                ({"3", "30]10] Acesso negado!]", "Limite de acessos alcançado."}),
                ({"4", "30]10] Entrou recentemente]", "Intervalo de acesso inferior ao permitido."}),
                ({"5", "30]10] HORÁRIO INVÁLIDO!]", "Horário permitido para o aluno entrar não é este!"}),
                ({"6", "1]10]PAGO ATE " & pago & "]", "Pago até:"})}
            Apresenta(caso(0))
            ' Every denial answers with 30]10], and the release answers with 1]10].
            Assert.Equal("11+REON+00+" & caso(1), Quadro(Catraca))
            Espera(Function() Mensagem().Contains(caso(2)))
            Assert.Contains(caso(2), Mensagem())
        Next
        ' No message box appeared in any of the six cases.
        Assert.Empty(Mensagens)
    End Sub

    <Fact>
    Public Sub Horario_Ilegivel_Nao_Trava_O_Seguinte_E_Cartao_Usa_O_Horario_Do_Aluno()
        ' RUI's hours can't be read; then DORA, by her card, is in her own time window.
        Dim dia As Integer = Now.DayOfWeek + 1
        Executa_Comando("insert into cad_clientes (cod_cli, nome, restricao_por_horario) values (8, 'RUI', 1)", "")
        Executa_Comando("insert into mov_recebimento (cod_cli, de, ate) values (8, '" & Format(Now.AddDays(-1), "dd/MM/yyyy") & "', '" & Format(Now.AddDays(30), "dd/MM/yyyy") & "')", "")
        ' '8h' and '9h' are not in HH:mm form, so checking member 8's window ends in the error
        ' awaited below.
        Executa_Comando("insert into cad_clientes_controle_acesso (cod_cli, dia, hora_i, hora_f) values (8, " & dia & ", '8h', '9h')", "")
        Executa_Comando("update cad_clientes set cod_cartao = 6006 where cod_cli = 6", "")
        Apresenta("8")
        Espera(Function() Mensagem().Contains("Erro ao verificar horario permitido"))
        ' cfg is shared with the form, so from here on the code presented is looked up as a card
        ' number.
        cfg.Utiliza_Cartao = True
        Apresenta("6006")
        ' Card 6006 belongs to member 6, whose window spans the whole day, so a release frame
        ' shows that member 8's failed check left nothing behind.
        Assert.Equal("11+REON+00+1]10]PAGO ATE " & Format(Now.AddDays(30), "dd/MM") & "]", Quadro(Catraca))
    End Sub
End Class
