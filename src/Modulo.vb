Imports System.Data.SqlClient

Namespace BELVIFEN
Public Module Modulo

    Public cfg As New clsConfiguracao
    Public Funcoes As New clsFuncoes

    Public StringConexao As String = ""
    Public PastaServidor As String = ""
    Public Catraca8x As Boolean = False
    Public Recebimento_Simples As Boolean = False
    Public Usar_Foto As Boolean = True
    Public Intervalo_Relogio As Integer = 0
    Public Dia_Segunda_Feira As Date
    Public ExecutandoTarefaParalela As Boolean = False
    Public DigitalDravara As String = ""

    ''' <summary>
    ''' Primeira coluna da primeira linha como texto; "" quando não há linha ou o valor é nulo.
    ''' Conexao vazia usa StringConexao. Os erros sobem para quem chamou.
    ''' </summary>
    Public Function Retorna_Consulta(ByVal SQL As String, ByVal Conexao As String) As String
        Dim cn As New SqlConnection(IIf(Conexao <> "", Conexao, StringConexao))
        Try
            Dim cmd As New SqlCommand(SQL, cn)
            cmd.Connection.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Retorna_Consulta = ""
            If dr.Read Then
                If Not IsDBNull(dr(0)) Then Retorna_Consulta = dr(0).ToString
            End If
            dr.Close()
        Finally
            cn.Close()
        End Try
    End Function

    Public Sub Executa_Comando(ByVal SQL As String, ByVal Conexao As String)
        Dim cn As New SqlConnection(IIf(Conexao <> "", Conexao, StringConexao))
        Try
            Dim cmd As New SqlCommand(SQL, cn)
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
        Finally
            cn.Close()
        End Try
    End Sub

    Public Function Valida_Numero(ByVal Valor As String) As Boolean
        Return IsNumeric(Valor)
    End Function

    ''' <summary>
    ''' Verdadeiro para uma data válida na cultura atual (dd/MM/yyyy). Vazio vale AceitarVazio.
    ''' </summary>
    Public Function Valida_Data(ByVal Valor As String, ByVal MostrarMensagem As Boolean, ByVal Controle As Object, ByVal AceitarVazio As Boolean) As Boolean
        If Valor Is Nothing OrElse Valor.Trim = "" Then Return AceitarVazio
        If IsDate(Valor) Then Return True
        If MostrarMensagem Then MsgBox("Data inválida: " & Valor, MsgBoxStyle.Critical)
        If Controle IsNot Nothing Then Controle.Focus()
        Return False
    End Function

    ''' <summary>
    ''' Número escrito para o SQL, com ponto no lugar da vírgula. Ex.: 12,5 dá "12.5".
    ''' </summary>
    Public Function Retorna_ValorSemVirgula(ByVal Valor As Object) As String
        Return Valor.ToString.Replace(",", ".")
    End Function

    ''' <summary>
    ''' Verdadeiro quando o programa roda dentro do ambiente de desenvolvimento.
    ''' </summary>
    Public Function Retorna_IDE() As Boolean
        Return System.Diagnostics.Debugger.IsAttached
    End Function

    ''' <summary>
    ''' Próximo código da tabela: o maior valor do campo mais um, ou 1 na tabela vazia.
    ''' </summary>
    Public Function Dados_Ultimo(ByVal Tabela As String, ByVal Campo As String) As Integer
        Dim Resultado As String = Retorna_Consulta("select max(" & Campo & ") from " & Tabela, "")
        If Valida_Numero(Resultado) Then
            Return Convert.ToInt32(Resultado) + 1
        End If
        Return 1
    End Function

    Public Function Retorna_ValorCombo(ByVal Combo As ComboBox) As Integer
        If Combo.SelectedIndex = -1 Then Return 0
        Return CType(Combo.SelectedItem, clsComboBox).ItemData
    End Function

    ''' <summary>
    ''' Nome curto do dia (1 = domingo ... 7 = sábado) para o título do treino impresso.
    ''' </summary>
    Public Function Retorna_Dia2(ByVal Dia As Integer) As String
        Select Case Dia
            Case 1 : Return "DOM"
            Case 2 : Return "SEG"
            Case 3 : Return "TER"
            Case 4 : Return "QUA"
            Case 5 : Return "QUI"
            Case 6 : Return "SEX"
            Case 7 : Return "SAB"
        End Select
        Return Dia.ToString
    End Function

    ''' <summary>
    ''' Próximo dia de treino do circuito do cliente depois de Dia ("0" quando não há).
    ''' Dia = 0 dá o primeiro.
    ''' </summary>
    Public Function Pega_Proximo_Treino(ByVal Cod_Cli As Integer, ByVal Dia As Integer) As String
        Dim cn As New SqlConnection(StringConexao)
        Try
            Dim cmd As New SqlCommand("select min(dia) from cad_clientes_treinos where cod_cli = @cod_cli and dia > @dia", cn)
            cmd.Parameters.AddWithValue("@cod_cli", Cod_Cli)
            cmd.Parameters.AddWithValue("@dia", Dia)
            cmd.Connection.Open()
            Dim Resultado As Object = cmd.ExecuteScalar()
            If Resultado Is Nothing OrElse IsDBNull(Resultado) Then Return "0"
            Return Resultado.ToString
        Finally
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Treino do pacote funcional (id_exercicio de cad_modelo_dia_semana, ativos e não de
    ''' patologia, como lstTreinos). Pacote novo começa pelo primeiro treino; senão vem o seguinte
    ''' a treino_atual e, depois do último, volta ao primeiro somando uma repetição.
    ''' </summary>
    Public Function Retorna_Treino_Pacote_Funcional(ByVal Cod_Cli As Integer, ByVal PacoteNovo As Boolean) As String
        Dim cn As New SqlConnection(StringConexao)
        Try
            Dim cmd As SqlCommand
            cn.Open()
            If Not PacoteNovo Then
                cmd = New SqlCommand("select min(id_exercicio) from cad_modelo_dia_semana where ativo = 1 and especifico_patologia = 0 and id_exercicio > (select treino_atual from cad_clientes_controle_treino where cod_cli = @cod_cli)", cn)
                cmd.Parameters.AddWithValue("@cod_cli", Cod_Cli)
                Dim Treino As Object = cmd.ExecuteScalar()
                If Treino IsNot Nothing AndAlso Not IsDBNull(Treino) Then Return Treino.ToString
                ' Passou do último treino: volta ao primeiro e conta mais uma repetição
                cmd = New SqlCommand("update cad_clientes_controle_treino set repeticao_atual = repeticao_atual + 1 where cod_cli = @cod_cli", cn)
            Else
                cmd = New SqlCommand("update cad_clientes_controle_treino set pacote_atual = 1, repeticao_atual = 1 where cod_cli = @cod_cli", cn)
            End If
            cmd.Parameters.AddWithValue("@cod_cli", Cod_Cli)
            cmd.ExecuteNonQuery()
        Finally
            cn.Close()
        End Try
        Return Retorna_Consulta("select min(id_exercicio) from cad_modelo_dia_semana where ativo = 1 and especifico_patologia = 0", "")
    End Function

    ''' <summary>
    ''' Carrega em cfg os dados do cliente cfg.Cod_Cli. Cliente não encontrado fica sem nome e
    ''' sem pagamento.
    ''' </summary>
    Public Sub Pega_Dados_Cliente()
        Dim cn As New SqlConnection(StringConexao)
        Try
            cfg.Nome_Cli = ""
            cfg.Pago_Ate = ""
            cfg.Acesso_Livre = False
            cfg.Qtd_Dias_Restricao = 0
            cfg.Restricao_Por_Horario = False
            cfg.Restricao_Por_Qtd_Acesso = False

            Dim cmd As New SqlCommand("select nome, acesso_livre, qtd_dias_restricao, restricao_por_horario, restricao_por_qtd_acesso from cad_clientes where cod_cli = @cod_cli", cn)
            cmd.Parameters.AddWithValue("@cod_cli", cfg.Cod_Cli)
            cmd.Connection.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If dr.Read Then
                cfg.Nome_Cli = dr("nome").ToString
                cfg.Acesso_Livre = (dr("acesso_livre").ToString = "True")
                If Valida_Numero(dr("qtd_dias_restricao").ToString) Then cfg.Qtd_Dias_Restricao = dr("qtd_dias_restricao")
                cfg.Restricao_Por_Horario = (dr("restricao_por_horario").ToString = "True")
                cfg.Restricao_Por_Qtd_Acesso = (dr("restricao_por_qtd_acesso").ToString = "True")
            End If
            dr.Close()

            ' Pago até: fim do período do último pagamento
            Dim objRec As New clsRecebimentoCliente
            objRec.Cod_Cli = cfg.Cod_Cli
            If objRec.Pesquisa_UltimoRecebimento Then
                cfg.Pago_Ate = Format(objRec.Ate, "dd/MM/yyyy")
            End If
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Carrega em cfg os dados do proprietário (cad_dono) e a configuração de acesso dos
    ''' clientes (cad_clientes_config). Valor vazio deixa o campo como está.
    ''' </summary>
    Public Sub Pega_Dados_Proprietario()
        Dim Resultado As String

        cfg.NomeProprietario = Retorna_Consulta("select nomeproprietario from cad_dono", "")
        cfg.IP_Catraca = Retorna_Consulta("select ip_catraca from cad_dono", "")
        cfg.Nome_Impressora = Retorna_Consulta("select nome_impressora from cad_dono", "")
        Resultado = Retorna_Consulta("select qtd_carecteres_por_linhas from cad_dono", "")
        If Valida_Numero(Resultado) Then cfg.Qtd_Carecteres_por_Linhas = Resultado
        cfg.Utilizar_Impressora_Termica = (Retorna_Consulta("select utilizar_impressora_termica from cad_dono", "") = "True")
        cfg.Imprimir_Treino = (Retorna_Consulta("select imprimir_treino from cad_dono", "") = "True")
        cfg.Imprimir_A_Vontade = (Retorna_Consulta("select imprimir_a_vontade from cad_dono", "") = "True")
        cfg.Nao_Imprimir_Treino = (Retorna_Consulta("select nao_imprimir_treino from cad_dono", "") = "True")
        cfg.Imprimir_Aviso_De_Aluno_Sem_Treino = (Retorna_Consulta("select imprimir_aviso_de_aluno_sem_treino from cad_dono", "") = "True")
        cfg.Imprimir_Data_Proxima_Avaliacao = (Retorna_Consulta("select imprimir_data_proxima_avaliacao from cad_dono", "") = "True")
        cfg.Imprimir_Propaganda = (Retorna_Consulta("select imprimir_propaganda from cad_dono", "") = "True")
        cfg.Agrupar_Exercicios = (Retorna_Consulta("select agrupar_exercicios from cad_dono", "") = "True")

        Resultado = Retorna_Consulta("select qtd_acessos_permitidos from cad_clientes_config", "")
        If Valida_Numero(Resultado) Then cfg.Qtd_Acessos_Permitidos = Resultado
        Resultado = Retorna_Consulta("select intervalo_acessos from cad_clientes_config", "")
        If Valida_Numero(Resultado) Then cfg.Intervalo_Acessos = Resultado
        cfg.Permitir_Carencia = (Retorna_Consulta("select permitir_carencia from cad_clientes_config", "") = "True")
        Resultado = Retorna_Consulta("select qtd_carencia from cad_clientes_config", "")
        If Valida_Numero(Resultado) Then cfg.Qtd_Carencia = Resultado
        cfg.Mostrar_Codigo = (Retorna_Consulta("select mostrar_codigo from cad_clientes_config", "") = "True")
        cfg.Utiliza_Cartao = (Retorna_Consulta("select utiliza_cartao from cad_clientes_config", "") = "True")
    End Sub

End Module
End Namespace
