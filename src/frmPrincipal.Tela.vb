Imports System.Data.SqlClient
Imports System.Threading

Namespace BELVIFEN
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Signature shared by ChamaMetodo and MostraFoto, so both can be marshalled onto the UI thread
    ''' through Control.Invoke with a single string argument.
    ''' </summary>
    Public Delegate Sub Delegando(ByVal texto As String)

    ''' <summary>
    ''' Matches HabilitaBotao so it can re-invoke itself on the thread that owns ToolStrip1.
    ''' </summary>
    Public Delegate Sub HabilitandoBotao(ByVal Visibilidade As Boolean)


    Private strRec As String

    ''' <summary>
    ''' Holds one receive buffer; field initializers run in declaration order, so BufferSize is
    ''' already set when buffer is created.
    ''' </summary>
    Public Class SocketClass
        Public BufferSize As Integer = 8192 'size of receive buffer
        ''' <summary>
        ''' A VB array bound is the upper index, so this allocates BufferSize + 1 bytes (8193 with
        ''' the default).
        ''' </summary>
        Public buffer() As Byte = New [Byte](BufferSize) {}
    End Class

    ''' <summary>
    ''' Gate for Button1_Click_1: while False the handler does nothing at all.
    ''' </summary>
    Private Continuar As Boolean

    ''' <summary>
    ''' Set from the first ']'-separated field of the reader response; trimmed to two characters
    ''' when that field contains '+'.
    ''' </summary>
    Private CodigoCatraca8x As String

    ''' <summary>
    ''' One instance for the form, so its buffer is reused by every receive rather than reallocated.
    ''' </summary>
    Private State As New SocketClass
    Private quantBytesRec As Integer
    Private response As String
    Private idxByte As Integer
    Private preCommand As String
    Private i As Integer
    Private Conectado As Boolean

    ''' <summary>
    ''' Mostra o texto em lblMensagem; chamada da thread EsperaDigital passa pelo Delegando.
    ''' Com a janela já fechada não há onde mostrar.
    ''' </summary>
    Public Sub ChamaMetodo(ByVal texto As String)
        ' Checked before InvokeRequired because calling Invoke on a disposed label would throw;
        ' the worker thread can still be running after the form closes.
        If IsDisposed OrElse Disposing Then Exit Sub
        If lblMensagem.InvokeRequired Then
            lblMensagem.Invoke(New Delegando(AddressOf ChamaMetodo), texto)
        Else
            lblMensagem.Text = texto
        End If
    End Sub

    ''' <summary>
    ''' Mostra ou esconde tolLiberarAluno (aluno com mensalidade em atraso).
    ''' </summary>
    Public Sub HabilitaBotao(ByVal Visibilidade As Boolean)
        ' Same marshalling pattern as ChamaMetodo, keyed on ToolStrip1 because tolLiberarAluno is
        ' a ToolStrip item and has no InvokeRequired of its own.
        If ToolStrip1.InvokeRequired Then
            ToolStrip1.Invoke(New HabilitandoBotao(AddressOf HabilitaBotao), Visibilidade)
        Else
            tolLiberarAluno.Visible = Visibilidade
        End If
    End Sub

    ''' <summary>
    ''' Thread do segundo relógio: depois do intervalo do relógio tira a foto e volta ao recado.
    ''' </summary>
    Public Sub LimparFoto()
        Try
            ' Intervalo_Relogio is in seconds; for example a setting of 5 blocks this worker
            ' thread for 5000 ms.
            Thread.Sleep(My.Settings.Intervalo_Relogio * 1000)
            ' Passing "" takes the early-exit branch of MostraFoto; Invoke is required because
            ' this runs off the UI thread, and any exception it raises, including a disposed form,
            ' is swallowed by the Catch below.
            Imagem.Invoke(New Delegando(AddressOf MostraFoto), "")
            ChamaMetodo(Recado)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mostra a foto do arquivo Caminho, que fica em PastaServidor ("" deixa a área em branco).
    ''' O arquivo é achado sem distinguir maiúsculas: quem chama passa imagens\clientes, e o
    ''' arquivo que File.Exists achou está em Imagens\Clientes.
    ''' </summary>
    Private Sub MostraFoto(ByVal Caminho As String)
        If Caminho = "" Then
            Imagem.Image = Nothing
            Exit Sub
        End If
        Dim Arquivo As String = PastaServidor
        ' Caminho must start with PastaServidor; the rest is split on both '\' and '/', with empty
        ' pieces dropped, so leading or doubled separators are harmless.
        For Each Parte As String In Caminho.Substring(PastaServidor.Length).Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            ' Resolves one path segment at a time against the real directory listing, ignoring
            ' case; First throws if a segment has no match.
            Arquivo = IO.Directory.GetFileSystemEntries(Arquivo).First(Function(Item) String.Compare(IO.Path.GetFileName(Item), Parte, True) = 0)
        Next
        ' Loading from an in-memory copy means the Image does not keep the file itself open.
        Imagem.Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(Arquivo)))
    End Sub

    Private Sub Button1_Click_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Conn As New SqlConnection(StringConexao)
        Dim Dados() As String
        Try
            If Continuar = True Then
                strRec = "2230]2230]]]]"
                ' The fixed sample "2230]2230]]]]" splits into six fields: "2230", "2230" and four
                ' empty strings.
                Dados = Split(strRec, "]")
                If Dados.Count > 1 Then
                    CodigoCatraca8x = Dados(0)
                    ' For example "01+81" becomes "01".
                    If CodigoCatraca8x.LastIndexOf("+") <> -1 Then CodigoCatraca8x = CodigoCatraca8x.Substring(0, 2)
                    ' A numeric second field is treated as a card or client code; anything else is
                    ' handled as a turnstile status in Dados(0).
                    If Valida_Numero(Dados(1)) Then
                        Try
                            If cfg.Utiliza_Cartao Then
                                ' Converting to Int64 drops leading zeros, so "002230" is looked
                                ' up as 2230; when the lookup does not return a number, the raw
                                ' field is used as the client code.
                                cfg.VarPublica2 = Retorna_Consulta("select cod_cli from cad_clientes where cod_cartao = " & Convert.ToInt64(Dados(1)).ToString, "")
                                If Valida_Numero(cfg.VarPublica2) Then
                                    cfg.Cod_Cli = cfg.VarPublica2
                                Else
                                    cfg.Cod_Cli = Dados(1)
                                End If
                            Else
                                cfg.Cod_Cli = Dados(1)
                            End If
                        Catch ex As Exception
                            ChamaMetodo("Erro ao pegar o código do cliente: " & Err.Description)
                        End Try
                        Try
                            ' Runs even if resolving the code failed above, using whatever
                            ' cfg.Cod_Cli already held.
                            Pega_Dados_Cliente()
                        Catch ex As Exception
                            ChamaMetodo("Erro ao chamar pega_dados_cliente: " & Err.Description)
                        End Try
                        ImpressaoTreino(cfg.Cod_Cli)
                        ' The code-reading path ends here and never reaches the turnstile branch.
                        Exit Sub
                    Else
                        Try
                            ' A status must be longer than three characters, so a bare "+81" goes
                            ' to the final Else.
                            If Dados(0).Length > 3 Then
                                If Strings.Right(Dados(0), 3) = "+81" Then
                                    ' A "+81" with no client read first is only reported, not
                                    ' recorded.
                                    If cfg.Cod_Cli <> 0 Then
                                        Grava_Frequencia(0)

                                        Try
                                            If cfg.Utilizar_Impressora_Termica Then
                                                If cfg.Imprimir_Treino Then
                                                    If cfg.Imprimir_A_Vontade Then
                                                        ImpressaoTreino(cfg.Cod_Cli)
                                                    Else
                                                        ' Counts today's rows for this client, matching the
                                                        ' date as a dd/MM/yyyy string; the workout prints
                                                        ' only when exactly one row exists.
                                                        cfg.VarPublica1 = Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = " & cfg.Cod_Cli.ToString & " and data='" & Format(Date.Now, "dd/MM/yyyy") & "'", "")
                                                        If Valida_Numero(cfg.VarPublica1) Then
                                                            If Convert.ToInt32(cfg.VarPublica1) = 1 Then
                                                                ImpressaoTreino(cfg.Cod_Cli)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ChamaMetodo("Erro ao chamar impressao treino dentro do acesso livre: " & Err.Description)
                                        End Try

                                        ' Reset so that a repeated "+81" without a fresh code read
                                        ' falls into the "Cliente = 0" branch.
                                        cfg.Cod_Cli = 0

                                    Else
                                        If mnuMostrarResultado.Checked Then
                                            ChamaMetodo("Cliente = 0: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca: " & Dados(0).ToString)
                                            ' Accumulates across calls, one entry per line, and
                                            ' only while mnuMostrarResultado is checked.
                                            MensagemErroS4 &= "Cliente = 0: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca: " & Dados(0).ToString & vbNewLine
                                        End If
                                    End If
                                Else
                                    If mnuMostrarResultado.Checked Then
                                        ChamaMetodo("Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca <> +81: " & Dados(0).ToString)
                                        MensagemErroS4 &= "Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca <> +81: " & Dados(0).ToString & vbNewLine
                                    End If
                                End If
                            Else
                                If mnuMostrarResultado.Checked Then
                                    ChamaMetodo("Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca lenght menor que 3: " & Dados(0).ToString)
                                    MensagemErroS4 &= "Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca lenght menor que 3: " & Dados(0).ToString & vbNewLine
                                End If
                            End If
                        Catch ex As Exception
                            ChamaMetodo("Erro ao girar a catraca: " & Err.Description)
                        End Try
                    End If
                Else
                    ' Reached when the response has no ']' and so yields a single field; the idle
                    ' message is restored.
                    ChamaMetodo(Recado)
                End If
            End If
        Catch ex As Exception
            ChamaMetodo("Erro Terceiro bloco: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Diagnostic log appended by Button1_Click_1; nothing in this class clears it.
    ''' </summary>
    Private MensagemErroS4 As String
End Class
End Namespace
