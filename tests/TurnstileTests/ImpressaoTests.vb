Imports System.Configuration
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports BELVIFEN

' Needs the CUPS printer "PDF" (printer-driver-cups-pdf, output in ~/PDF) and pdftotext; see README.
Public Class ImpressaoTests
    Implements IClassFixture(Of BancoFixture)

    ' The turnstile side stays open: the program's EsperaDigital thread waits on it.
    Private Shared Catraca As Socket
    ''' <summary>
    ''' The folder is HOME joined with PDF; Impressos lists the *.pdf files in it.
    ''' </summary>
    Private Shared ReadOnly Pasta As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    Public Sub New(banco As BancoFixture)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        ' Each test class gets its own fixture and database, so seeding happens once per class and
        ' later tests in the class return here.
        If Retorna_Consulta("select count(*) from cad_dono", "") <> "0" Then Return
        ' The program prints to the CUPS queue named PDF at 32 characters a line, and the workout
        ' printing options are turned on.
        Executa_Comando("insert into cad_dono (cod_modelo_catraca, recado, nomeproprietario, ip_catraca, nome_impressora, qtd_carecteres_por_linhas, utilizar_impressora_termica, imprimir_treino, imprimir_a_vontade, impressao_treino_mensalidade_atrasada) values (1, 'Bem-vindo', 'ACADEMIA', '127.0.0.1', 'PDF', 32, 1, 1, 1, 'N')", "")
        Executa_Comando("insert into cad_clientes_config (tipo_treino, tirar_foto) values ('C', 0)", "")
        Executa_Comando("insert into cad_clientes (cod_cli, nome, qtd_dias_treino, obs_treino) values (5, 'JOAO PEDRO SILVA', 20, 'BEBER AGUA'), (6, 'RITA', 0, '')", "")
        For c As Integer = 5 To 6
            Executa_Comando("insert into mov_recebimento (cod_cli, de, ate) values (" & c & ", '" & Format(Date.Now.AddDays(-1), "dd/MM/yyyy") & "', '" & Format(Date.Now.AddDays(30), "dd/MM/yyyy") & "')", "")
        Next
        Executa_Comando("insert into cad_exercicio_grupo (cod_gp_ex, nome) values (1, 'PEITO')", "")
        Executa_Comando("insert into cad_exercicio (cod_exercicio, cod_gp_ex, nome, tipo, ativo) values (1, 1, 'SUPINO RETO', 'S', 1), (2, 1, 'ESTEIRA', 'T', 1)", "")
        ' Member 6 has no workout.
        Executa_Comando("insert into cad_clientes_treinos (id, cod_cli, dia, cod_exercicio, qtd, series, peso) values (1, 5, 2, 1, 12, 3, 20), (2, 5, 2, 2, 15, 0, 0), (3, 5, 3, 1, 8, 4, 30)", "")
    End Sub

    ''' <summary>PDFs printed, but for those in antes.</summary>
    Private Shared Function Impressos(antes As String()) As String()
        ' Paths already listed in antes are dropped, and a missing folder gives an empty list.
        Return If(Directory.Exists(Pasta), Directory.GetFiles(Pasta, "*.pdf").Except(antes).ToArray(), {})
    End Function

    ''' <summary>Text of a new PDF that holds esperado (60 s at most; else the last one read).</summary>
    Private Shared Function Texto_Impresso(antes As String(), esperado As String) As String
        ' Because texto starts empty, the loop runs the full 60 seconds if no new PDF holds
        ' esperado, then returns either an empty string or the last file read.
        Dim texto As String = ""
        Dim limite As Date = Date.Now.AddSeconds(60)
        Do Until texto.Contains(esperado) OrElse Date.Now > limite
            Application.DoEvents()
            ' Each pass pumps the form's messages before rereading every new PDF.
            Thread.Sleep(200)
            For Each pdf As String In Impressos(antes)
                ' -raw keeps the text in content order, and "-" sends it to standard output.
                Dim p As Process = Process.Start(New ProcessStartInfo("pdftotext", "-raw """ & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                texto = p.StandardOutput.ReadToEnd()
                ' Reading the output to the end before waiting keeps a full pipe from stalling the
                ' process.
                p.WaitForExit()
                If texto.Contains(esperado) Then Exit For
            Next
        Loop
        Return texto
    End Function

    <Fact>
    Public Sub Giro_Da_Catraca_Imprime_O_Treino_Do_Dia_Na_Impressora_PDF()
        Dim escuta As TcpListener = CatracaDeTeste.Escuta()
        Dim perguntas As New List(Of String)
        Dim relogio As System.Windows.Forms.Timer = Dialogos(perguntas)

        ' This snapshot lists the PDFs already present, so output from earlier runs is ignored.
        Dim antes As String() = Impressos({})
        Dim form As New frmPrincipal
        Try
            form.Show()
            Catraca = escuta.AcceptSocket()
            ' Access request, then rotation done: the visit is recorded and the first circuit day printed.
            Envia(Catraca, "01+REON+000+0]5]" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "]")
            ' This waits up to 60 seconds for the release answer, then reads and discards it
            ' without parsing.
            Espera(Function() Catraca.Available > 0, 60)
            Catraca.Receive(New Byte(1023) {})
            Envia(Catraca, "01+REON+000+81]]" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "]")

            Dim texto As String = Texto_Impresso(antes, "ESTEIRA")

            Assert.Contains("ALUNO: 5 - JOAO SILVA", texto)
            Assert.Contains("SEG", texto)
            ' A type S exercise prints reps X series and the weight: qtd 12, series 3, peso 20.
            Assert.Contains("*SUPINO RETO 12X3 de 20 kg", texto)
            ' A type T exercise prints its qtd, 15, as minutes.
            Assert.Contains("*ESTEIRA 15 minutos", texto)
            ' 8X4 comes from the day-3 row, which must not print when day 2 is the day due.
            Assert.DoesNotContain("8X4", texto)
            ' Day 2, the first day with a workout, is stored as member 5's current circuit day.
            Assert.Equal("2", Retorna_Consulta("select dia from cad_clientes_controle_treino where cod_cli = 5", ""))

            ' A printer name CUPS does not know.
            cfg.Nome_Impressora = "NAO_EXISTE"
            ' Called directly, this reports the unknown printer in a message box, which the
            ' Dialogos timer records and closes.
            form.ImpressaoTreino(5)
            Assert.Contains("Impressora não disponivel", perguntas)
        Finally
            form.Dispose()
            relogio.Stop()
            escuta.Stop()
        End Try
    End Sub

    ' A member without a workout: the visit is recorded and the turnstile answers at once;
    ' "TREINO NÃO ENCONTRADO" is printed only when imprimir_aviso_de_aluno_sem_treino is set.
    <Fact>
    Public Sub Aluno_Sem_Treino_Grava_A_Visita_E_So_O_Aviso_Se_Imprime()
        Dim escuta As TcpListener = CatracaDeTeste.Escuta()
        Dim perguntas As New List(Of String)
        Dim relogio As System.Windows.Forms.Timer = Dialogos(perguntas)
        Dim antes As String() = Impressos({})
        Dim form As New frmPrincipal
        Try
            form.Show()
            Catraca = escuta.AcceptSocket()
            Catraca.ReceiveTimeout = 10000
            Envia(Catraca, "01+REON+000+0]6]" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "]")
            ' The answer to the first request is read only to keep the frames in step.
            Quadro(Catraca)
            Envia(Catraca, "01+REON+000+81]]" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "]")
            ' The rotation frame makes the program record exactly one visit.
            Espera(Function() Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = 6", "") = "1")
            Envia(Catraca, "01+REON+000+0]6]" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "]")
            ' A second request is answered at once, and since no rotation follows, the visit count
            ' stays at 1.
            Assert.StartsWith("11+REON+00+", Quadro(Catraca))
            Assert.Empty(perguntas)
            Assert.Equal("1", Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = 6", ""))

            cfg.Imprimir_Aviso_De_Aluno_Sem_Treino = True
            ' With the notice enabled, calling ImpressaoTreino directly prints the notice page for
            ' member 6.
            form.ImpressaoTreino(6)
            Dim texto As String = Texto_Impresso(antes, "TREINO NÃO ENCONTRADO")
            Assert.Contains("ALUNO: 6 - RITA", texto)
            Assert.Contains("TREINO NÃO ENCONTRADO", texto)
            ' The first visit printed nothing, so the notice is the only new PDF.
            Assert.Single(Impressos(antes))
        Finally
            form.Dispose()
            relogio.Stop()
            escuta.Stop()
        End Try
    End Sub

    ' Package mode, a workout with no exercises: nothing is printed without
    ' imprimir_aviso_de_aluno_sem_treino, and its notice with it. Each print closes its package read,
    ' so a pool of two connections serves them all.
    <Fact>
    Public Sub Pacote_Sem_Exercicios_So_Imprime_O_Aviso_E_Fecha_A_Conexao()
        Dim escuta As TcpListener = CatracaDeTeste.Escuta()
        Dim perguntas As New List(Of String)
        Dim relogio As System.Windows.Forms.Timer = Dialogos(perguntas)
        Dim conexao As String = StringConexao
        Dim antes As String() = Impressos({})
        Dim form As New frmPrincipal
        Try
            form.Show()
            Catraca = escuta.AcceptSocket()
            Executa_Comando("insert into cad_clientes (cod_cli, nome, qtd_dias_treino, obs_treino) values (9, 'CARLA', 0, '')", "")
            ' Package mode reads this active model row, which has no exercises attached.
            Executa_Comando("insert into cad_modelo_dia_semana (id_exercicio, ativo, especifico_patologia) values (10, 1, 0)", "")
            cfg.Tipo_Treino = "P"
            cfg.Cod_Cli = 9
            cfg.Imprimir_Aviso_De_Aluno_Sem_Treino = False
            ' The fixture's string ends with ';', so these keywords append cleanly; the three
            ' calls below share a pool of two, and each connection open waits at most three
            ' seconds.
            StringConexao = conexao & "Max Pool Size=2;Connect Timeout=3;"
            form.ImpressaoTreino(9)
            form.ImpressaoTreino(9)
            ' The two calls made without the notice printed nothing and showed no message box.
            Assert.Empty(perguntas)

            cfg.Imprimir_Aviso_De_Aluno_Sem_Treino = True
            form.ImpressaoTreino(9)
            Assert.Contains("TREINO NÃO ENCONTRADO", Texto_Impresso(antes, "TREINO NÃO ENCONTRADO"))
            Assert.Empty(perguntas)
            Assert.Single(Impressos(antes))
        Finally
            ' cfg and StringConexao are shared by the whole process, so they are put back for
            ' later tests.
            StringConexao = conexao
            cfg.Tipo_Treino = "C"
            form.Dispose()
            relogio.Stop()
            escuta.Stop()
        End Try
    End Sub
End Class
