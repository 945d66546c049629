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

    Public Sub New(banco As BancoFixture)
    End Sub

    <Fact>
    Public Sub Giro_Da_Catraca_Imprime_O_Treino_Do_Dia_Na_Impressora_PDF()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        Dim escuta As TcpListener = CatracaDeTeste.Escuta()
        Executa_Comando("insert into cad_dono (cod_modelo_catraca, recado, nomeproprietario, ip_catraca, nome_impressora, qtd_carecteres_por_linhas, utilizar_impressora_termica, imprimir_treino, imprimir_a_vontade, impressao_treino_mensalidade_atrasada) values (1, 'Bem-vindo', 'ACADEMIA', '127.0.0.1', 'PDF', 32, 1, 1, 1, 'N')", "")
        Executa_Comando("insert into cad_clientes_config (tipo_treino, tirar_foto) values ('C', 0)", "")
        Executa_Comando("insert into cad_clientes (cod_cli, nome, qtd_dias_treino, obs_treino) values (5, 'JOAO PEDRO SILVA', 20, 'BEBER AGUA')", "")
        Executa_Comando("insert into mov_recebimento (cod_cli, de, ate) values (5, '" & Format(Date.Now.AddDays(-1), "dd/MM/yyyy") & "', '" & Format(Date.Now.AddDays(30), "dd/MM/yyyy") & "')", "")
        Executa_Comando("insert into cad_exercicio_grupo (cod_gp_ex, nome) values (1, 'PEITO')", "")
        Executa_Comando("insert into cad_exercicio (cod_exercicio, cod_gp_ex, nome, tipo, ativo) values (1, 1, 'SUPINO RETO', 'S', 1), (2, 1, 'ESTEIRA', 'T', 1)", "")
        Executa_Comando("insert into cad_clientes_treinos (id, cod_cli, dia, cod_exercicio, qtd, series, peso) values (1, 5, 2, 1, 12, 3, 20), (2, 5, 2, 2, 15, 0, 0), (3, 5, 3, 1, 8, 4, 30)", "")

        Dim perguntas As New List(Of String)
        Dim relogio As System.Windows.Forms.Timer = Dialogos(perguntas)

        Dim pasta As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim inicio As Date = Date.Now.AddSeconds(-1)
        Dim form As New frmPrincipal
        Try
            form.Show()
            Catraca = escuta.AcceptSocket()
            ' Access request, then rotation done: the visit is recorded and the first circuit day printed.
            Envia(Catraca, "01+REON+000+0]5]" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "]")
            Espera(Function() Catraca.Available > 0, 60)
            Catraca.Receive(New Byte(1023) {})
            Envia(Catraca, "01+REON+000+81]]" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "]")

            Dim texto As String = ""
            Dim limite As Date = Date.Now.AddSeconds(60)
            Do Until texto.Contains("ESTEIRA") OrElse Date.Now > limite
                Application.DoEvents()
                Thread.Sleep(200)
                Dim pdf = If(Directory.Exists(pasta), Directory.GetFiles(pasta, "*.pdf").Where(Function(f) File.GetLastWriteTime(f) > inicio).FirstOrDefault(), Nothing)
                If pdf IsNot Nothing Then
                    Dim p As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    texto = p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                End If
            Loop

            Assert.Contains("ALUNO: 5 - JOAO SILVA", texto)
            Assert.Contains("SEG", texto)
            Assert.Contains("*SUPINO RETO 12X3 de 20 kg", texto)
            Assert.Contains("*ESTEIRA 15 minutos", texto)
            Assert.DoesNotContain("8X4", texto)
            Assert.Equal("2", Retorna_Consulta("select dia from cad_clientes_controle_treino where cod_cli = 5", ""))

            ' A printer name CUPS does not know.
            cfg.Nome_Impressora = "NAO_EXISTE"
            form.ImpressaoTreino(5)
            Assert.Contains("Impressora não disponivel", perguntas)
        Finally
            form.Dispose()
            relogio.Stop()
            escuta.Stop()
        End Try
    End Sub
End Class
