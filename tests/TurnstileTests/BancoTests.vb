Imports System.Globalization
Imports System.Threading
Imports BELVIFEN

Public Class BancoTests
    Implements IClassFixture(Of BancoFixture)

    ''' <summary>
    ''' Taking the fixture as a parameter makes xUnit start the database for this class.
    ''' </summary>
    Public Sub New(banco As BancoFixture)
    End Sub

    <Fact>
    Public Sub Visita_Gravada_E_Dados_Do_Cliente_Pelo_Programa()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        Executa_Comando("insert into cad_clientes (cod_cli, nome) values (7, 'ANA MARIA')", "")
        Executa_Comando("insert into mov_recebimento (cod_cli, de, ate) values (7, '01/12/2026', '31/12/2026')", "")
        cfg.Cod_Cli = 7

        Dim form As New frmPrincipal
        Try
            ' This records a visit for cfg.Cod_Cli (7) dated today, after which qtd_dias_feito is
            ' expected to read 1.
            form.Grava_Frequencia(0)
        Finally
            form.Dispose()
        End Try

        Assert.Equal("1", Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = 7 and data='" & Format(Date.Now, "dd/MM/yyyy") & "'", ""))
        Assert.Equal("1", Retorna_Consulta("select qtd_dias_feito from cad_clientes where cod_cli = 7", ""))

        ' Parameterized query for the member, stored procedure for the last payment.
        Pega_Dados_Cliente()
        Assert.Equal("ANA MARIA", cfg.Nome_Cli)
        Assert.Equal("31/12/2026", cfg.Pago_Ate)
    End Sub
End Class
