Namespace BELVIFEN
''' <summary>
''' One shared instance, cfg, holds the current client and the settings, and Pega_Dados_Cliente and
''' Pega_Dados_Proprietario overwrite its fields on each call.
''' </summary>
Public Class clsConfiguracao
    ' Cliente atual (vem da catraca ou do cartão)
    Public Cod_Cli As Integer = 0
    Public Nome_Cli As String = ""
    ''' <summary>
    ''' Holds the end date of the last payment as dd/MM/yyyy text, and stays "" when
    ''' Pesquisa_UltimoRecebimento finds none.
    ''' </summary>
    Public Pago_Ate As String = ""
    ''' <summary>
    ''' These flags are set by comparing the column text with "True", so a null column reads as
    ''' False.
    ''' </summary>
    Public Acesso_Livre As Boolean = False
    Public Qtd_Dias_Restricao As Integer = 0
    Public Restricao_Por_Horario As Boolean = False
    Public Restricao_Por_Qtd_Acesso As Boolean = False

    ' Dados do proprietário (cad_dono)
    Public NomeProprietario As String = ""
    Public IP_Catraca As String = ""
    Public Nome_Impressora As String = ""
    ''' <summary>
    ''' The default of 32 stays when the stored value is not numeric, as with the other numeric
    ''' settings.
    ''' </summary>
    Public Qtd_Carecteres_por_Linhas As Integer = 32
    Public Utilizar_Impressora_Termica As Boolean = False
    Public Imprimir_Treino As Boolean = False
    Public Imprimir_A_Vontade As Boolean = False
    Public Nao_Imprimir_Treino As Boolean = False
    Public Imprimir_Aviso_De_Aluno_Sem_Treino As Boolean = False
    Public Imprimir_Data_Proxima_Avaliacao As Boolean = False
    Public Imprimir_Propaganda As Boolean = False
    Public Agrupar_Exercicios As Boolean = False

    ' Configuração dos clientes (cad_clientes_config)
    Public Tipo_Treino As String = ""
    Public Qtd_Acessos_Permitidos As Integer = 0
    Public Intervalo_Acessos As Integer = 0
    Public Permitir_Carencia As Boolean = False
    Public Qtd_Carencia As Integer = 0
    Public Mostrar_Codigo As Boolean = False
    Public Utiliza_Cartao As Boolean = False
    Public Controlar_Acesso_Livre As Boolean = False

    ' Uso geral
    Public SQL As String = ""
    Public VarPublica1 As String = ""
    Public VarPublica2 As String = ""
    Public VarPublica3 As String = ""
    Public SenhaDigitadaCorretamente As String = ""
    Public CodErroExclusao As Integer = 0
End Class

''' <summary>
''' Holds the delete function, "ED" or "EF", which is set before the delete command goes to the
''' turnstile.
''' </summary>
Public Class clsFuncoes
    ' "ED" apaga digital, "EF" apaga face
    Public ApagaDigital As String = ""
End Class
End Namespace
