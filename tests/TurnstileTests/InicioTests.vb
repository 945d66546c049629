Imports System.Configuration
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports BELVIFEN

' The forms and the program's module state (StringConexao, cfg) are shared: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class InicioTests
    Implements IClassFixture(Of BancoFixture)

    ' The turnstile side stays open: the program's EsperaDigital thread waits on it.
    Private Shared Catraca As Socket

    Public Sub New(banco As BancoFixture)
    End Sub

    <Fact>
    Public Sub Inicio_Le_O_Dono_Conecta_E_Escape_Grava_Tamanho_E_Pergunta()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        ' The program's own settings, pointed at the stand-ins.
        Dim escuta As TcpListener = CatracaDeTeste.Escuta()
        Executa_Comando("insert into cad_dono (cod_modelo_catraca, recado, liberacao_manual, nomeproprietario, ip_catraca) values (1, 'Bem-vindo', 'T', 'ACADEMIA', '127.0.0.1')", "")
        Executa_Comando("insert into cad_clientes_config (tipo_treino, tirar_foto) values ('C', 1)", "")

        ' Every message box is recorded and closed without "Yes".
        Dim perguntas As New List(Of String)
        Dim relogio As System.Windows.Forms.Timer = Dialogos(perguntas)

        Dim form As New frmPrincipal
        Try
            form.Show()
            Espera(Function() form.Text.Contains("IP catraca"), 30)
            Catraca = escuta.AcceptSocket()

            Assert.Equal("ACADEMIA", cfg.NomeProprietario)
            Assert.EndsWith("IP catraca: 127.0.0.1", form.Text)
            Assert.Equal("Bem-vindo", form.Controls.Find("lblMensagem", True)(0).Text)
            Assert.Empty(perguntas)

            ' Escape closes through Close: size saved, then the exit question; not "Yes" keeps it open.
            form.Width = 900
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {New KeyEventArgs(Keys.Escape)})
            Assert.Equal("900", Retorna_Consulta("select largura from cad_formularios_tamanho where id_catraca = 1", ""))
            Assert.Contains(perguntas, Function(p) p.Contains("Confirma mesmo sair deste programa?"))
            Assert.True(form.Visible)
        Finally
            form.Dispose()
            relogio.Stop()
            escuta.Stop()
        End Try
    End Sub
End Class
