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
        Dim escuta As New TcpListener(IPAddress.Loopback, 0)
        escuta.Start()

        ' The program's own settings, pointed at the stand-ins.
        Dim ajustes As ApplicationSettingsBase = GetType(frmPrincipal).Assembly.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing)
        ajustes("StringConexao") = StringConexao
        ajustes("Porta_Catraca") = CType(escuta.LocalEndpoint, IPEndPoint).Port
        Executa_Comando("insert into cad_dono (cod_modelo_catraca, recado, liberacao_manual, nomeproprietario, ip_catraca) values (1, 'Bem-vindo', 'T', 'ACADEMIA', '127.0.0.1')", "")
        Executa_Comando("insert into cad_clientes_config (tipo_treino, tirar_foto) values ('C', 1)", "")

        ' Every message box is recorded and closed without "Yes".
        Dim perguntas As New List(Of String)
        Dim relogio As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler relogio.Tick, Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         If TypeOf f Is frmPrincipal Then Continue For
                                         Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                         perguntas.Add(If(texto Is Nothing, f.Text, texto.GetValue(f)))
                                         f.Close()
                                     Next
                                 End Sub
        relogio.Start()

        Dim form As New frmPrincipal
        Try
            form.Show()
            Dim limite As Date = Date.Now.AddSeconds(30)
            Do Until form.Text.Contains("IP catraca") OrElse Date.Now > limite
                Application.DoEvents()
                Thread.Sleep(20)
            Loop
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
