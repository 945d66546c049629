Imports System.IO
Imports System.Threading
Imports System.Data.SqlClient

Namespace BELVIFEN
Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Runs a blocking receive loop on the turnstile socket. Each reply is unwrapped from its
    ''' framing and then handled in one of two ways. When ExecutandoTarefaParalela is set, the reply
    ''' is treated as the answer to a pending device command. Otherwise, if the reply carries an
    ''' identified client, it goes through a chain of access rules, and each rule may answer with a
    ''' REON frame that releases or denies. The method returns when Conectado is false on entry,
    ''' when the connection is found closed, or when an exception reaches the outer handler.
    ''' </summary>
    Public Sub EsperaDigital()
        ' olconeq is opened only by the time-window lookup further down, and the final Finally
        ' closes it. It lives outside the loop, so every pass reuses the same SqlConnection.
        Dim olconeq As New SqlConnection(StringConexao)
        Try
            ' Returns at once unless Conectado is already set, so the socket in client must be
            ' connected before this is called.
            If Conectado = False Then
                Exit Sub
            End If

            ' Endless loop in which one pass handles one Receive result. The loop is left only
            ' through Exit Sub on a closed connection, or through the outer Catch.
            Do
                Try

                    ' Continuar starts each message as True. It is cleared by the pending-command
                    ' handling or by any access rule that denies, and later sections test it to
                    ' decide whether they run.
                    Continuar = True
                    ' Socket.Receive blocks until data arrives and returns the byte count, which
                    ' is 0 when the peer has closed. The code treats the bytes of one Receive as
                    ' one frame.
                    quantBytesRec = client.Receive(State.buffer)

                    ' response gets one Char per received byte, with the byte value as the
                    ' character code, so each framing byte keeps its position for the trimming
                    ' below.
                    response = ""
                    For i = 0 To quantBytesRec - 1
                        response += Convert.ToChar(State.buffer.ElementAt(i))
                    Next

                    idxByte = 0
                    strRec = ""

                    ' Drops the first 3 and the last 2 characters, matching the 3-character head
                    ' (STX, length, zero high byte) and the 2-character tail (checksum, ETX) of
                    ' the frames this method sends. With quantBytesRec = 10, indices 0–2 and 8–9
                    ' are dropped and strRec holds characters 3 to 7. Fewer than 6 bytes leave
                    ' strRec empty.
                    While idxByte < quantBytesRec
                        If idxByte < 3 Then
                        ElseIf idxByte > (quantBytesRec - 3) Then
                        Else
                            strRec += response.ElementAt(idxByte)
                        End If
                        idxByte += 1
                    End While
                Catch ex As Exception
                    ChamaMetodo("Erro primeiro bloco: " & Err.Description)
                    ' Forcing the count to zero makes the check below treat any receive failure
                    ' like a closed connection, so the loop ends instead of retrying.
                    quantBytesRec = 0
                End Try
                If quantBytesRec = 0 Or Not client.Connected Then
                    ' Conexão fechada (pela catraca ou pela janela) ou erro ao receber: mostra tolConectarCatraca e para
                    ' de esperar.
                    Conectado = False
                    client.Close()
                    ' IsDisposed keeps Invoke from being called on a form that is already gone.
                    ' Invoke runs the visibility change on the toolbar's UI thread, because this
                    ' loop is not running on it.
                    If Not IsDisposed Then ToolStrip1.Invoke(New MethodInvoker(Sub() tolConectarCatraca.Visible = True))
                    Exit Sub
                End If
                Try
                    ' When ExecutandoTarefaParalela is set, this reply is taken as the answer to a
                    ' pending command and compared as text. A reply containing "01+ED+012" leaves
                    ' the flag set, so the next reply is still treated as an answer. Any other
                    ' unrecognised reply clears the flag.
                    If (ExecutandoTarefaParalela) Then

                        ' Clearing Continuar here keeps the access-rule section further down from
                        ' also reading this reply as a client identification.
                        Continuar = False

                        ' An exact match on this reply makes the method answer with a CB command
                        ' that carries cfg.Cod_Cli, then clear the pending functions and the flag.
                        If strRec = "05+ECAR+000+1+192" Then
                            Dim s As String = ""
                            preCommand = ""
                            ' Without Catraca8x the prefix is the fixed "00". With it,
                            ' CodigoCatraca8x is used. That value is only assigned from an
                            ' identification reply further down, so one must have passed through
                            ' before this frame is correct.
                            If Catraca8x = False Then
                                s = "00+CB+00+" & cfg.Cod_Cli.ToString()
                            Else
                                s = CodigoCatraca8x & "+CB+00+" & cfg.Cod_Cli.ToString()
                            End If
                            preCommand = ""
                            Dim preCommand2 = ""
                            ' Frames are STX (Chr(&H2)), one length byte, a zero high length byte,
                            ' the command text, the checksum and ETX (Chr(&H3)). For s =
                            ' "00+CB+00+15" (11 characters, Cod_Cli 15), the frame is 16
                            ' characters: STX, Chr(11), Chr(0), the 11 command characters, the
                            ' checksum and ETX. Every REON frame below is built with the same
                            ' steps.
                            preCommand2 += Chr(&H2)
                            preCommand += Chr(s.Length)
                            preCommand += Chr(&H0) ' lenght High
                            preCommand += s ' dados - Comando (tudo em maiusculo)
                            ' The checksum is computed by calcCheckSumString over preCommand only,
                            ' that is the two length bytes plus the command. STX and ETX are
                            ' excluded, so preCommand must be complete before it is copied into
                            ' preCommand2.
                            Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                            preCommand2 += preCommand
                            preCommand2 += Convert.ToChar(checksum)
                            preCommand2 += Chr(&H3)
                            Send(client, preCommand2)
                            Try
                                ' Clears the mov_funcao_sf rows for this My.Settings.ID_Catraca. A
                                ' failure here is only reported, and the flag is still cleared
                                ' below.
                                Executa_Comando("delete mov_funcao_sf where id_catraca = " & My.Settings.ID_Catraca.ToString, "")
                            Catch ex As Exception
                                ChamaMetodo("Erro ao executar comando para apagar função sf para cadastrar digital: " & Err.Description)
                            End Try
                            ChamaMetodo(Recado)
                            ExecutandoTarefaParalela = False ' Termina
                        ElseIf strRec = "01+ED+000" Then


                            Try
                                ' Unlike the other answers, this delete is limited to rows whose
                                ' funcao equals Funcoes.ApagaDigital.
                                Executa_Comando("delete mov_funcao_sf where funcao = '" & Funcoes.ApagaDigital & "' and id_catraca = " & My.Settings.ID_Catraca.ToString, "")
                            Catch ex As Exception
                                ChamaMetodo("Erro ao executar comando para apagar função sf da exclusao da digital: " & Err.Description)
                            End Try
                            ' Only the "ED" case resets CodErroExclusao to 0. For "EF" the field
                            ' keeps whatever value it had before.
                            If Funcoes.ApagaDigital = "ED" Then
                                ChamaMetodo("Exclusão da DIGITAL: " & cfg.Cod_Cli.ToString & " - " & cfg.Nome_Cli & " realizada com sucesso!!!")
                                cfg.CodErroExclusao = 0
                            ElseIf Funcoes.ApagaDigital = "EF" Then
                                ChamaMetodo("Exclusão da FACE: " & cfg.Cod_Cli.ToString & " - " & cfg.Nome_Cli & " realizada com sucesso!!!")
                            End If
                            ExecutandoTarefaParalela = False ' Termina

                        ElseIf strRec = "01+ED+026" Then
                            ChamaMetodo("Não foi encontrada a digital para excluir: " & cfg.Cod_Cli.ToString)
                            ' CodErroExclusao = 1 records the not-found result. All mov_funcao_sf
                            ' rows for this catraca are still cleared, just as on success.
                            cfg.CodErroExclusao = 1
                            Try
                                Executa_Comando("delete mov_funcao_sf where id_catraca = " & My.Settings.ID_Catraca.ToString, "")
                            Catch ex As Exception
                                ChamaMetodo("Erro ao executar comando para apagar função sf da exclusao da digital, digital não encontrada: " & Err.Description)
                            End Try
                            ExecutandoTarefaParalela = False ' Termina

                        ElseIf strRec.LastIndexOf("01+RD+000+D") <> -1 Then ' é uma digital
                            ' dd0 is cleared before any parsing. If the parsing or a save fails
                            ' afterwards, the client is left with dd0 null.
                            Executa_Comando("update cad_clientes set dd0 = null where cod_cli = " & cfg.Cod_Cli.ToString, "")
                            Dim TotalPacotesString As Integer = 0
                            Dim indice As Integer = 0
                            Dim TotalPacotes As Integer = 0
                            Dim contador As Integer = 0
                            Dim DigitalTemp As String = ""
                            Dim indiceDigital As Integer = 0
                            Dim falhaGravacaoDigital As Boolean = False
                            ' IndexOfAny receives the string as a Char array, so it finds the
                            ' first "}". If strRec holds "...}2}{...", the first "}" is at p and
                            ' the second at p+2. Substring(p+1, 1) then yields "2". A missing
                            ' second "}" makes indice -1, the Substring throws, and the flag stays
                            ' set.
                            TotalPacotesString = strRec.IndexOfAny("}") ' descobre posição do primeiro } que vem logo depois da quantidade de pacotes
                            indice = strRec.IndexOf("}", TotalPacotesString + 1) ' descobre o indice do segundo } 
                            ' The substring is converted implicitly to Integer, so a non-numeric
                            ' count throws into the "segundo bloco" handler before any template is
                            ' saved.
                            TotalPacotes = strRec.Substring(TotalPacotesString + 1, (indice - TotalPacotesString - 1)) ' coloca e quantidade de pacotes inteiro na variavel TotalPacotes
                            ' assume a variável total de pacotes para ter um ponto final e não dar erros
                            For contador = 1 To TotalPacotes
                                ' Each search starts at indiceDigital, so the packets are taken in
                                ' the order their "{" characters appear in strRec.
                                indiceDigital = strRec.IndexOf("{", indiceDigital)
                                ' Each template is taken as exactly 384 characters following its
                                ' "{". With "{" at index 40, it copies indices 41 through 424. If
                                ' fewer than 384 characters remain, Substring throws and the whole
                                ' branch is abandoned.
                                DigitalTemp = strRec.Substring(indiceDigital + 1, 384)
                                ' DigitalDravara ends up holding the last template read.
                                DigitalDravara = DigitalTemp
                                ' salva no banco de dados.
                                Dim cnx As New SqlClient.SqlConnection(StringConexao)
                                Try
                                    ' Each template goes to its own call of the stored procedure
                                    ' cad_clientes_atualiza_digital, with @cod_cli as SmallInt and
                                    ' @digital as Text. Each call uses a fresh connection that the
                                    ' Finally closes.
                                    Dim reg As New SqlClient.SqlCommand("cad_clientes_atualiza_digital", cnx)
                                    reg.CommandType = CommandType.StoredProcedure
                                    reg.Parameters.Add(New SqlClient.SqlParameter("@cod_cli", SqlDbType.SmallInt))
                                    reg.Parameters("@cod_cli").Value = cfg.Cod_Cli 'Passagem dos parâmetros
                                    reg.Parameters.Add(New SqlClient.SqlParameter("@digital", SqlDbType.Text))
                                    reg.Parameters("@digital").Value = DigitalTemp 'Passagem dos parâmetros

                                    reg.Connection.Open()
                                    reg.ExecuteNonQuery()
                                    reg.Connection.Close()
                                    ' Moving one past the found "{" lets the next IndexOf reach
                                    ' the following template. This advance happens only after a
                                    ' successful save, so after a failed save the next pass reads
                                    ' the same template again.
                                    indiceDigital += 1
                                Catch ex As Exception
                                    falhaGravacaoDigital = True
                                    ' MsgBox is modal, so this receive loop stops until the dialog
                                    ' is dismissed.
                                    MsgBox(Err.Description)
                                Finally
                                    cnx.Close()
                                End Try
                            Next
                            If TotalPacotesString <> -1 Then

                            End If
                            ' FIM
                            If Not falhaGravacaoDigital Then
                                ' Pending functions for this catraca are cleared only when every
                                ' template was saved.
                                Executa_Comando("delete mov_funcao_sf where id_catraca = " & My.Settings.ID_Catraca.ToString, "")
                            End If
                            ' The flag is cleared even when a save failed, so the next reply goes
                            ' through the identification path.
                            ExecutandoTarefaParalela = False
                        ElseIf strRec.LastIndexOf("01+ED+012") <> -1 Then
                        Else
                            ' Termina e tenta esperando digital
                            ExecutandoTarefaParalela = False
                        End If

                    End If
                Catch ex As Exception
                    ' An exception in the pending-command handling is reported and the loop goes
                    ' on. Continuar keeps the False set above, so the reply is not reread as an
                    ' identification.
                    ChamaMetodo("Erro segundo bloco: " & Err.Description)
                End Try
                Try

                    If Continuar Then
                        ' Splits on "]". For example, "AB+XYZ]123]" gives vetor(0) "AB+XYZ",
                        ' vetor(1) "123" and an empty last item. Count > 1 only requires at least
                        ' one "]".
                        Dim vetor As String() = Split(strRec, "]")
                        If vetor.Count > 1 Then
                            ' CodigoCatraca8x is refreshed from every such reply. If vetor(0)
                            ' contains "+", only its first two characters are kept, so "AB+XYZ"
                            ' gives "AB"; without "+" the whole part is kept. Every frame built
                            ' while Catraca8x is set uses this value.
                            CodigoCatraca8x = vetor(0)
                            If CodigoCatraca8x.LastIndexOf("+") <> -1 Then
                                CodigoCatraca8x = CodigoCatraca8x.Substring(0, 2)
                            End If
                            Dim mensagemBloqueio As String
                            Dim sql As String
                            ' A numeric vetor(1) is handled as an identification and runs the rule
                            ' chain. A non-numeric one goes to the Else branch at the end, which
                            ' handles the reply ending in "+81".
                            If Valida_Numero(vetor(1)) Then 'Devolveu o Código do Cliente
                                Try
                                    If cfg.Utiliza_Cartao Then
                                        ' With Utiliza_Cartao, vetor(1) is first taken as a card
                                        ' number and mapped to cod_cli through cod_cartao. If the
                                        ' lookup returns nothing numeric, vetor(1) itself becomes
                                        ' the client code. Convert.ToInt64 drops leading zeros, so
                                        ' "00123" is searched as 123.
                                        sql = "select cod_cli from cad_clientes where cod_cartao = " & Convert.ToInt64(vetor(1)).ToString()
                                        cfg.VarPublica2 = Retorna_Consulta(sql, "")
                                        If Valida_Numero(cfg.VarPublica2) Then
                                            cfg.Cod_Cli = cfg.VarPublica2
                                        Else
                                            cfg.Cod_Cli = vetor(1)
                                        End If
                                    Else
                                        cfg.Cod_Cli = vetor(1)
                                    End If
                                Catch ex As Exception
                                    ChamaMetodo("Erro ao pegar o código do cliente: " & Err.Description)
                                End Try

                                Try
                                    ' Runs before every rule below, and all of those rules read
                                    ' cfg for the current Cod_Cli. A failure here is only
                                    ' reported, so the rules then run on whatever cfg already
                                    ' holds.
                                    Pega_Dados_Cliente()

                                Catch ex As Exception
                                    ChamaMetodo("Erro ao chamar pega_dados_cliente: " & Err.Description)
                                End Try
                                Try
                                    If cfg.Mostrar_Codigo Then
                                        ChamaMetodo(cfg.Cod_Cli.ToString & " - " & cfg.Nome_Cli)
                                    Else
                                        ChamaMetodo(cfg.Nome_Cli)
                                    End If
                                Catch ex As Exception
                                    ChamaMetodo("Erro ao mostrar o nome do cliente na tela: " & Err.Description)
                                End Try

                                Try
                                    ' With Usar_Foto, the photo path is
                                    ' PastaServidor\Imagens\Clientes\<Cod_Cli>\<Cod_Cli>.jpg. An
                                    ' empty path is passed to MostraFoto when the file is absent
                                    ' or when vetor(1) contains "8888888". Imagem.Invoke runs
                                    ' MostraFoto on the control's UI thread.
                                    If Usar_Foto Then
                                        If Valida_Numero(vetor(1)) Then
                                            If vetor(1).LastIndexOf("8888888") = -1 Then
                                                Dim codigo_cliente_para_foto As String = cfg.Cod_Cli.ToString
                                                If System.IO.File.Exists(PastaServidor & "\Imagens\Clientes\" & codigo_cliente_para_foto & "\" & codigo_cliente_para_foto & ".jpg") Then
                                                    Imagem.Invoke(New Delegando(AddressOf MostraFoto), PastaServidor & "\imagens\clientes\" & codigo_cliente_para_foto & "\" & codigo_cliente_para_foto & ".jpg")
                                                Else
                                                    Imagem.Invoke(New Delegando(AddressOf MostraFoto), "")
                                                End If
                                            Else
                                                Imagem.Invoke(New Delegando(AddressOf MostraFoto), "")
                                            End If
                                        Else
                                            Imagem.Invoke(New Delegando(AddressOf MostraFoto), "")
                                        End If
                                    End If
                                Catch ex As Exception
                                    ChamaMetodo("Erro ao carregar a foto do aluno: " & Err.Description)
                                End Try
                                '
                                ' Parte para exibir informação ao usuário ====================================================================================================================================

                                If My.Settings.Segundo_Relogio Then
                                    ' With Segundo_Relogio, LimparFoto runs on a new thread that
                                    ' is not waited for, so the checks below continue at once.
                                    Dim td As New Thread(AddressOf LimparFoto)
                                    td.Start()
                                End If

                                Try
                                    ' Counts today's mov_frequencia rows for the client. With
                                    ' Qtd_Acessos_Permitidos 2 and two rows today, the count is 2
                                    ' >= 2, so Continuar is cleared and a deny frame is sent. A
                                    ' limit of 0 or Acesso_Livre skips the check.
                                    If cfg.Qtd_Acessos_Permitidos > 0 And cfg.Acesso_Livre = False Then
                                        cfg.VarPublica1 = Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = " & cfg.Cod_Cli.ToString & " and data='" & Now.Date().ToShortDateString & "'", "")
                                        If Valida_Numero(cfg.VarPublica1) Then
                                            If Convert.ToInt32(cfg.VarPublica1) >= cfg.Qtd_Acessos_Permitidos Then
                                                Continuar = False
                                                ChamaMetodo(lblMensagem.Text & vbNewLine & "Limite de acessos alcançado.")

                                                i = 0
                                                Dim frame1 = ""
                                                If Catraca8x = False Then
                                                    ' In this method, deny frames put "+30]" after
                                                    ' "REON+00+" and release frames put "+1]". The text
                                                    ' after "10]" changes per rule, and the framing
                                                    ' steps are those of the CB command above.
                                                    frame1 = "11+REON+00+30]10] Acesso negado!]"
                                                Else
                                                    frame1 = CodigoCatraca8x & "+REON+00+30]10] Acesso negado!]"
                                                End If
                                                preCommand = ""
                                                Dim preCommand2 As String = ""
                                                preCommand2 += Chr(&H2)
                                                preCommand += Chr(frame1.Length)
                                                preCommand += Chr(&H0) ' lenght High
                                                preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                preCommand2 += preCommand
                                                preCommand2 += Convert.ToChar(checksum)
                                                preCommand2 += Chr(&H3)
                                                Send(client, preCommand2) ' envia via texto
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ChamaMetodo("Erro ao verificar qtd de acessos permitidos: " & Err.Description)
                                End Try

                                ' This lookup runs whether or not the previous rule already
                                ' denied. A non-empty mensagem in cad_clientes_bloqueados is what
                                ' marks the client as blocked, and it is also shown on screen.
                                mensagemBloqueio = Retorna_Consulta("select mensagem from cad_clientes_bloqueados where cod_cli = " & cfg.Cod_Cli.ToString, "")
                                If mensagemBloqueio <> "" Then
                                    Continuar = False
                                    ChamaMetodo(lblMensagem.Text & vbNewLine & mensagemBloqueio)

                                    i = 0
                                    Dim frame1 = ""
                                    If Catraca8x = False Then
                                        frame1 = "11+REON+00+30]10] Cliente bloqueado!]"
                                    Else
                                        frame1 = CodigoCatraca8x & "+REON+00+30]10] Cliente bloqueado!]"
                                    End If
                                    preCommand = ""
                                    Dim preCommand2 As String = ""
                                    preCommand2 += Chr(&H2)
                                    preCommand += Chr(frame1.Length)
                                    preCommand += Chr(&H0) ' lenght High
                                    preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                    Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                    preCommand2 += preCommand
                                    preCommand2 += Convert.ToChar(checksum)
                                    preCommand2 += Chr(&H3)
                                    Send(client, preCommand2) ' envia via texto
                                End If
                                Try
                                    If Continuar = True Then
                                        If cfg.Intervalo_Acessos > 0 And cfg.Acesso_Livre = False Then
                                            Dim datatempIntervalo As String = ""
                                            ' Takes the hora of the latest row today, ordered by
                                            ' id, so the interval counts from the most recently
                                            ' recorded entry. If there is no row today, there is
                                            ' no interval check.
                                            datatempIntervalo = Retorna_Consulta("select top 1 hora from mov_Frequencia where cod_cli = " & cfg.Cod_Cli.ToString & " and data ='" & Now.Date.ToShortDateString & "' order by id desc", "")
                                            If datatempIntervalo <> "" Then
                                                Dim horaInicial As String = datatempIntervalo
                                                ' datatempIntervalo is reused to hold the next
                                                ' allowed moment. A last entry at 10:00 with
                                                ' Intervalo_Acessos 30 gives 10:30, and at 10:15 the
                                                ' comparison below denies.
                                                datatempIntervalo = Convert.ToDateTime(datatempIntervalo).AddMinutes(cfg.Intervalo_Acessos)

                                                ' The current time of day and the next allowed
                                                ' moment are both parsed from text by
                                                ' Convert.ToDateTime before they are compared.
                                                If Convert.ToDateTime(Now.TimeOfDay.ToString) < Convert.ToDateTime(datatempIntervalo) Then
                                                    Continuar = False

                                                    ChamaMetodo(lblMensagem.Text & vbNewLine & "Intervalo de acesso inferior ao permitido." & vbNewLine & "Último acesso: " & horaInicial & ", próxima autorização às: " & Convert.ToDateTime(datatempIntervalo).ToShortTimeString)

                                                    i = 0
                                                    Dim frame1 = ""
                                                    If Catraca8x = False Then
                                                        frame1 = "11+REON+00+30]10] Entrou recentemente]"
                                                    Else
                                                        frame1 = CodigoCatraca8x & "+REON+00+30]10] Entrou recentemente]"
                                                    End If
                                                    preCommand = ""
                                                    Dim preCommand2 As String = ""
                                                    preCommand2 += Chr(&H2)
                                                    preCommand += Chr(frame1.Length)
                                                    preCommand += Chr(&H0) ' lenght High
                                                    preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                    Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                    preCommand2 += preCommand
                                                    preCommand2 += Convert.ToChar(checksum)
                                                    preCommand2 += Chr(&H3)
                                                    Send(client, preCommand2) ' envia via texto
                                                End If
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ChamaMetodo("Erro ao verificar tempo desde o ultimo acesso: " & Err.Description)
                                End Try
                                Try

                                    If Continuar Then
                                        Dim cnx As New SqlClient.SqlConnection(StringConexao)
                                        Try
                                            Dim dr As SqlClient.SqlDataReader

                                            ' Looks for a row in mov_acessos_especificos whose
                                            ' data_i to data_f range includes today. A match
                                            ' settles the decision, because Continuar is cleared
                                            ' whether it releases or denies.
                                            Dim sqlc As New SqlCommand("select * from mov_acessos_especificos where cod_cli = " & cfg.Cod_Cli.ToString & " and '" & Now.Date().ToShortDateString & "' between data_i and data_f", cnx)
                                            sqlc.Connection.Open()
                                            dr = sqlc.ExecuteReader(CommandBehavior.CloseConnection)
                                            ' Only the first matching row is read.
                                            If dr.Read Then
                                                Continuar = False

                                                ' A tipo_mov of 0 or 1 releases. Any other value
                                                ' denies.
                                                If dr.Item("tipo_mov") = 0 Or dr.Item("tipo_mov") = 1 Then
                                                    ChamaMetodo(lblMensagem.Text & vbNewLine & "Entrada permitida por meio de controle de acesso")
                                                    cfg.VarPublica1 = Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = " & cfg.Cod_Cli.ToString & " and data='" & Format(System.DateTime.Now, "dd/MM/yyyy") & "'", "")

                                                    If Valida_Numero(cfg.VarPublica1) Then

                                                        ' qtd_dias_feito is incremented only when today's
                                                        ' mov_frequencia count is exactly 1.
                                                        If Convert.ToInt32(cfg.VarPublica1) = 1 Then
                                                            Executa_Comando("update cad_clientes set qtd_dias_feito = qtd_dias_feito + 1 where cod_cli = " & cfg.Cod_Cli.ToString, "")
                                                        End If
                                                    End If
                                                    ' Libera acesso direto
                                                    i = 0
                                                    Dim frame1 = ""
                                                    If Catraca8x = False Then
                                                        frame1 = "11+REON+00+1]10]Acesso liberado]"
                                                    Else
                                                        frame1 = CodigoCatraca8x & "+REON+00+1]10]Acesso liberado]"
                                                    End If
                                                    preCommand = ""
                                                    Dim preCommand2 As String = ""
                                                    preCommand2 += Chr(&H2)
                                                    preCommand += Chr(frame1.Length)
                                                    preCommand += Chr(&H0) ' lenght High
                                                    preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                    Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                    preCommand2 += preCommand
                                                    preCommand2 += Convert.ToChar(checksum)
                                                    preCommand2 += Chr(&H3)
                                                    Send(client, preCommand2) ' envia via texto
                                                Else
                                                    ChamaMetodo(lblMensagem.Text & vbNewLine & "Acesso negado.")

                                                    ' Bloqueia
                                                    i = 0
                                                    Dim frame1 = ""
                                                    If Catraca8x = False Then
                                                        frame1 = "11+REON+00+30]10] Acesso negado!]"
                                                    Else
                                                        frame1 = CodigoCatraca8x & "+REON+00+30]10] Acesso negado!]"
                                                    End If
                                                    preCommand = ""
                                                    Dim preCommand2 As String = ""
                                                    preCommand2 += Chr(&H2)
                                                    preCommand += Chr(frame1.Length)
                                                    preCommand += Chr(&H0) ' lenght High
                                                    preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                    Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                    preCommand2 += preCommand
                                                    preCommand2 += Convert.ToChar(checksum)
                                                    preCommand2 += Chr(&H3)
                                                    Send(client, preCommand2) ' envia via texto
                                                End If

                                            End If
                                            ' Closing the reader also closes cnx, through
                                            ' CommandBehavior.CloseConnection. The Finally closes
                                            ' it again when reading failed.
                                            dr.Close()

                                        Catch ex As Exception
                                            MsgBox(Err.Description)
                                        Finally
                                            cnx.Close()
                                        End Try
                                    End If
                                Catch ex As Exception
                                    ChamaMetodo("Erro ao verificar se cliente tem acesso livre ou bloqueio: " & Err.Description)
                                End Try

                                ' This rule does not test Continuar. Whenever
                                ' Restricao_Por_Qtd_Acesso is set and Acesso_Livre is not, it
                                ' denies and sends its own frame, even after an earlier rule
                                ' already denied.
                                If cfg.Restricao_Por_Qtd_Acesso = True And Not cfg.Acesso_Livre Then
                                    Continuar = False

                                    Try
                                        ChamaMetodo(lblMensagem.Text & vbNewLine & "Negado. Atingiu limite diario")

                                        i = 0
                                        Dim frame1 = ""
                                        If Catraca8x = False Then
                                            frame1 = "11+REON+00+30]10] Atingiu limite dia]"
                                        Else
                                            frame1 = CodigoCatraca8x & "+REON+00+30]10] Atingiu limite dia]"
                                        End If
                                        preCommand = ""
                                        Dim preCommand2 As String = ""
                                        preCommand2 += Chr(&H2)
                                        preCommand += Chr(frame1.Length)
                                        preCommand += Chr(&H0) ' lenght High
                                        preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                        Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                        preCommand2 += preCommand
                                        preCommand2 += Convert.ToChar(checksum)
                                        preCommand2 += Chr(&H3)
                                        Send(client, preCommand2) ' envia via texto
                                    Catch ex As Exception
                                        ChamaMetodo("Erro ao dar o bloqueio na catraca por qtd de limite de entradas diarias" & Err.Description)
                                    End Try

                                End If

                                Try

                                    ' Runs only when Recebimento_Simples is set and nothing has
                                    ' denied yet. The bloquear_acesso value is compared to the
                                    ' exact text "True", so any other text counts as not blocked.
                                    If Continuar And Recebimento_Simples Then
                                        Dim BloquearAcesso As String = ""

                                        If Retorna_Consulta("select bloquear_acesso from cad_clientes where cod_cli = " & cfg.Cod_Cli.ToString, "") = "True" Then
                                            Continuar = False
                                            ChamaMetodo(lblMensagem.Text & vbNewLine & "Acesso bloqueado.")

                                            ' Bloqueia
                                            i = 0
                                            Dim frame1 = ""
                                            If Catraca8x = False Then
                                                frame1 = "11+REON+00+30]10] Acesso bloqueado]"
                                            Else
                                                frame1 = CodigoCatraca8x & "+REON+00+30]10] Acesso bloqueado]"
                                            End If
                                            preCommand = ""
                                            Dim preCommand2 As String = ""
                                            preCommand2 += Chr(&H2)
                                            preCommand += Chr(frame1.Length)
                                            preCommand += Chr(&H0) ' lenght High
                                            preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                            Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                            preCommand2 += preCommand
                                            preCommand2 += Convert.ToChar(checksum)
                                            preCommand2 += Chr(&H3)
                                            Send(client, preCommand2) ' envia via texto
                                        End If


                                    End If

                                Catch ex As Exception
                                    ChamaMetodo("Erro ao verificar tempo desde o ultimo acesso: " & Err.Description)
                                End Try

                                ' Final decision, reached only if no earlier rule cleared
                                ' Continuar. Acesso_Livre releases directly; otherwise the
                                ' paid-until date, the weekly day limit and the time windows
                                ' decide.
                                If Continuar Then
                                    ' tem mensalidade em dia
                                    If cfg.Acesso_Livre = True Then

                                        ' In this section, the free-access and paid-up routes hide
                                        ' the button, and the overdue route shows it through
                                        ' HabilitaBotao(True).
                                        If My.Settings.Botao_Para_Liberar_Aluno_Em_Atraso Then
                                            HabilitaBotao(False)
                                        End If

                                        ChamaMetodo(lblMensagem.Text & vbNewLine & "Acesso livre")
                                        ' Libera acesso direto
                                        i = 0
                                        Dim frame1 = ""
                                        If Catraca8x = False Then
                                            frame1 = "11+REON+00+1]10]Acesso liberado]"
                                        Else
                                            frame1 = CodigoCatraca8x & "+REON+00+1]10]Acesso liberado]"
                                        End If
                                        preCommand = ""
                                        Dim preCommand2 As String = ""
                                        preCommand2 += Chr(&H2)
                                        preCommand += Chr(frame1.Length)
                                        preCommand += Chr(&H0) ' lenght High
                                        preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                        Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                        preCommand2 += preCommand
                                        preCommand2 += Convert.ToChar(checksum)
                                        preCommand2 += Chr(&H3)
                                        Send(client, preCommand2) ' envia via texto

                                    Else
                                        ' Verifica mensalidade em dia
                                        Try
                                            ' When Valida_Data rejects Pago_Ate, the client is
                                            ' denied as having no payment, in the Else below.
                                            If Valida_Data(cfg.Pago_Ate, False, Nothing, False) Then
                                                ChamaMetodo(lblMensagem.Text & vbNewLine & "Pago até:" & Format(Convert.ToDateTime(cfg.Pago_Ate), "dd/MM/yyyy"))

                                                Dim carencia As Integer = 0

                                                If cfg.Permitir_Carencia Then
                                                    carencia = cfg.Qtd_Carencia
                                                End If

                                                ' Entry is allowed up to and including Pago_Ate plus
                                                ' the grace days. With Pago_Ate on the 10th and
                                                ' Qtd_Carencia 5, entry is allowed through the 15th
                                                ' and denied from the 16th. Without
                                                ' Permitir_Carencia, the cutoff is the 10th itself.
                                                If (System.DateTime.Now.Date) <= (Convert.ToDateTime(cfg.Pago_Ate).AddDays(carencia)) Then
                                                    If My.Settings.Botao_Para_Liberar_Aluno_Em_Atraso Then
                                                        HabilitaBotao(False)
                                                    End If

                                                    'Ver quantidade de dias feitos na semana
                                                    If cfg.Qtd_Dias_Restricao <> 0 Then
                                                        ' Grouping by data makes each row read below one
                                                        ' distinct day with an entry since
                                                        ' Dia_Segunda_Feira, however many entries that day
                                                        ' has.
                                                        cfg.SQL = "Select Data"
                                                        cfg.SQL = cfg.SQL & " FROM mov_frequencia"
                                                        cfg.SQL = cfg.SQL & " where (cod_cli = " & cfg.Cod_Cli.ToString & ") and (data >= '" & Dia_Segunda_Feira.ToString & "')"
                                                        cfg.SQL = cfg.SQL & " group by data"

                                                        Dim qtdE As Integer = 0
                                                        Dim cnx As New SqlClient.SqlConnection(StringConexao)
                                                        Try
                                                            Dim dr As SqlClient.SqlDataReader
                                                            Dim sqlc As New SqlCommand(cfg.SQL, cnx)
                                                            sqlc.Connection.Open()
                                                            dr = sqlc.ExecuteReader(CommandBehavior.CloseConnection)
                                                            While dr.Read
                                                                qtdE += 1
                                                            End While
                                                            ' With Qtd_Dias_Restricao 3 and entries on three
                                                            ' distinct days since Dia_Segunda_Feira, qtdE is 3
                                                            ' and the client is denied. A limit of 0 skips this
                                                            ' block.
                                                            If qtdE >= cfg.Qtd_Dias_Restricao Then
                                                                Continuar = False

                                                                i = 0
                                                                Dim frame1 = ""
                                                                If Catraca8x = False Then
                                                                    frame1 = "11+REON+00+30]10] Fim do limite!]"
                                                                Else
                                                                    frame1 = CodigoCatraca8x & "+REON+00+30]10] Fim do limite!]"
                                                                End If
                                                                preCommand = ""
                                                                Dim preCommand2 As String = ""
                                                                preCommand2 += Chr(&H2)
                                                                preCommand += Chr(frame1.Length)
                                                                preCommand += Chr(&H0) ' lenght High
                                                                preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                                Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                                preCommand2 += preCommand
                                                                preCommand2 += Convert.ToChar(checksum)
                                                                preCommand2 += Chr(&H3)
                                                                Send(client, preCommand2) ' envia via texto
                                                                ChamaMetodo(lblMensagem.Text & vbNewLine & "Aluno já treinou o limite semanal permitido para seu plano.")
                                                            End If
                                                        Catch ex As Exception
                                                            MsgBox(Err.Description)
                                                        Finally
                                                            cnx.Close()

                                                        End Try

                                                    End If

                                                    ' Verifica se bloqueia por horario
                                                    If cfg.Restricao_Por_Horario = False And Continuar Then

                                                        ' Reached when Restricao_Por_Horario is off and
                                                        ' nothing has denied. It releases and shows the day
                                                        ' and month of Pago_Ate as "PAGO ATE dd/MM".
                                                        Try

                                                            i = 0
                                                            Dim frame1 = ""
                                                            If Catraca8x = False Then
                                                                frame1 = "11+REON+00+1]10]PAGO ATE " & Format(Convert.ToDateTime(cfg.Pago_Ate), "dd/MM") & "]"
                                                            Else
                                                                frame1 = CodigoCatraca8x & "+REON+00+1]10]PAGO ATE " & Format(Convert.ToDateTime(cfg.Pago_Ate), "dd/MM") & "]"
                                                            End If
                                                            preCommand = ""
                                                            Dim preCommand2 As String = ""
                                                            preCommand2 += Chr(&H2)
                                                            preCommand += Chr(frame1.Length)
                                                            preCommand += Chr(&H0) ' lenght High
                                                            preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                            Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                            preCommand2 += preCommand
                                                            preCommand2 += Convert.ToChar(checksum)
                                                            preCommand2 += Chr(&H3)
                                                            Send(client, preCommand2) ' envia via texto

                                                        Catch ex As Exception
                                                            ChamaMetodo("Erro ao liberar catraca dentro ad mensalidade em dia e semhorairo definido: " & Err.Description)
                                                        End Try
                                                    Else
                                                        ' Taken when Restricao_Por_Horario is on or when
                                                        ' Continuar is already cleared. The inner Continuar
                                                        ' test keeps an already denied client from getting a
                                                        ' second frame here.
                                                        Try
                                                            If Continuar Then

                                                                ' Reads the client's allowed time windows for today.
                                                                ' DateAndTime.Weekday with FirstDayOfWeek.Sunday
                                                                ' numbers Sunday 1 through Saturday 7, so a Monday
                                                                ' looks up dia = 2.
                                                                Dim CmdHorasPermitidas As New SqlCommand("select hora_i, hora_F from cad_clientes_controle_acesso " & "where cod_cli = @cod_cli and dia = @dia", olconeq)
                                                                CmdHorasPermitidas.Parameters.AddWithValue("@cod_cli", cfg.Cod_Cli.ToString)
                                                                CmdHorasPermitidas.Parameters.AddWithValue("@dia", DateAndTime.Weekday(Now.Date(), FirstDayOfWeek.Sunday))
                                                                CmdHorasPermitidas.Connection.Open()
                                                                Dim drHoras As SqlDataReader
                                                                drHoras = CmdHorasPermitidas.ExecuteReader(CommandBehavior.CloseConnection)
                                                                Dim Controle As Boolean = False
                                                                Do While drHoras.Read 'Leitura do resultado do SELECT
                                                                    Dim horaAtual As TimeSpan = System.DateTime.Now.TimeOfDay
                                                                    ' hora_i and hora_f are read as text in "HH:mm"
                                                                    ' form. "08:30" gives hours from "08" and minutes
                                                                    ' from index 3 onward, "30", for a TimeSpan of 8:30.
                                                                    ' Both ends of a window are inclusive, and the first
                                                                    ' matching window ends the loop.
                                                                    If horaAtual >= New TimeSpan(drHoras.Item("hora_i").ToString.Substring(0, 2), drHoras.Item("hora_i").ToString.Substring(3), 0) AndAlso
                                                                      horaAtual <= New TimeSpan(drHoras.Item("hora_f").ToString.Substring(0, 2), drHoras.Item("hora_f").ToString.Substring(3), 0) Then
                                                                        Controle = True
                                                                        Exit Do
                                                                    End If
                                                                Loop
                                                                ' Closing the reader also closes olconeq through
                                                                ' CommandBehavior.CloseConnection, so the next pass
                                                                ' can open it again.
                                                                drHoras.Close()

                                                                Try
                                                                    If Controle = False Then
                                                                        ' BLOQUEAR NO HORARIO INVALIDO
                                                                        Dim temHoje As Boolean = False
                                                                        ' Outside every window, or when no window is stored
                                                                        ' for today, the client is still released if
                                                                        ' mov_frequencia already has a row for them today.
                                                                        ' Only a first visit of the day is denied as HORÁRIO
                                                                        ' INVÁLIDO.
                                                                        sql = "select id from mov_frequencia where data='" & Now.Date.ToShortDateString & "' and cod_cli = " & cfg.Cod_Cli.ToString
                                                                        If Retorna_Consulta(sql, "") <> "" Then
                                                                            temHoje = True
                                                                        End If
                                                                        If temHoje = False Then
                                                                            i = 0
                                                                            Dim frame1 = ""
                                                                            If Catraca8x = False Then
                                                                                frame1 = "11+REON+00+30]10] HORÁRIO INVÁLIDO!]"
                                                                            Else
                                                                                frame1 = CodigoCatraca8x & "+REON+00+30]10] HORÁRIO INVÁLIDO!]"
                                                                            End If
                                                                            preCommand = ""
                                                                            Dim preCommand2 As String = ""
                                                                            preCommand2 += Chr(&H2)
                                                                            preCommand += Chr(frame1.Length)
                                                                            preCommand += Chr(&H0) ' lenght High
                                                                            preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                                            Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                                            preCommand2 += preCommand
                                                                            preCommand2 += Convert.ToChar(checksum)
                                                                            preCommand2 += Chr(&H3)
                                                                            Send(client, preCommand2) ' envia via texto
                                                                            ChamaMetodo(lblMensagem.Text & vbNewLine & "Horário permitido para o aluno entrar não é este!")
                                                                        Else
                                                                            i = 0
                                                                            Dim frame1 = ""
                                                                            If Catraca8x = False Then
                                                                                frame1 = "11+REON+00+1]10]PAGO ATE " & Format(Convert.ToDateTime(cfg.Pago_Ate), "dd/MM") & "]"
                                                                            Else
                                                                                frame1 = CodigoCatraca8x & "+REON+00+1]10]PAGO ATE " & Format(Convert.ToDateTime(cfg.Pago_Ate), "dd/MM") & "]"
                                                                            End If
                                                                            preCommand = ""
                                                                            Dim preCommand2 As String = ""
                                                                            preCommand2 += Chr(&H2)
                                                                            preCommand += Chr(frame1.Length)
                                                                            preCommand += Chr(&H0) ' lenght High
                                                                            preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                                            Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                                            preCommand2 += preCommand
                                                                            preCommand2 += Convert.ToChar(checksum)
                                                                            preCommand2 += Chr(&H3)
                                                                            Send(client, preCommand2) ' envia via texto
                                                                        End If
                                                                    Else
                                                                        ' LIberar
                                                                        i = 0
                                                                        Dim frame1 = ""
                                                                        If Catraca8x = False Then
                                                                            frame1 = "11+REON+00+1]10]PAGO ATE " & Format(Convert.ToDateTime(cfg.Pago_Ate), "dd/MM") & "]"
                                                                        Else
                                                                            frame1 = CodigoCatraca8x & "+REON+00+1]10]PAGO ATE " & Format(Convert.ToDateTime(cfg.Pago_Ate), "dd/MM") & "]"
                                                                        End If
                                                                        preCommand = ""
                                                                        Dim preCommand2 As String = ""
                                                                        preCommand2 += Chr(&H2)
                                                                        preCommand += Chr(frame1.Length)
                                                                        preCommand += Chr(&H0) ' lenght High
                                                                        preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                                        Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                                        preCommand2 += preCommand
                                                                        preCommand2 += Convert.ToChar(checksum)
                                                                        preCommand2 += Chr(&H3)
                                                                        Send(client, preCommand2) ' envia via texto

                                                                    End If
                                                                Catch ex As Exception
                                                                    ChamaMetodo("Erro ao liverar ou bloquear a catraca no horario permitido: " & Err.Description)

                                                                End Try

                                                            End If
                                                        Catch ex As Exception
                                                            ' SqlConnection.Open throws on a connection that is
                                                            ' already open. Closing olconeq here after a failure
                                                            ' lets the next pass open it again.
                                                            olconeq.Close()
                                                            ChamaMetodo("Erro ao verificar horario permitido: " & Err.Description)
                                                        End Try
                                                    End If

                                                Else
                                                    ' The date is past Pago_Ate plus the grace days, so
                                                    ' the client is denied with Mensalidade Vencida. If
                                                    ' the setting allows, the release button is shown.
                                                    Try
                                                        i = 0
                                                        Dim frame1 = ""
                                                        If Catraca8x = False Then
                                                            frame1 = "11+REON+00+30]10]Mensalidade Vencida]"
                                                        Else
                                                            frame1 = CodigoCatraca8x & "+REON+00+30]10]Mensalidade Vencida]"
                                                        End If
                                                        preCommand = ""
                                                        Dim preCommand2 As String = ""
                                                        preCommand2 += Chr(&H2)
                                                        preCommand += Chr(frame1.Length)
                                                        preCommand += Chr(&H0) ' lenght High
                                                        preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                        Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                        preCommand2 += preCommand
                                                        preCommand2 += Convert.ToChar(checksum)
                                                        preCommand2 += Chr(&H3)
                                                        Send(client, preCommand2) ' envia via texto
                                                        If My.Settings.Botao_Para_Liberar_Aluno_Em_Atraso Then
                                                            HabilitaBotao(True)
                                                        End If
                                                    Catch ex As Exception
                                                        ChamaMetodo("Erro ao dar o bloqueio na catraca por mensalidade em atraso: " & Err.Description)
                                                    End Try
                                                End If
                                            Else
                                                ' Valida_Data rejected Pago_Ate, so the client has
                                                ' no usable payment date and is denied.
                                                Try
                                                    ChamaMetodo(lblMensagem.Text & vbNewLine & "Nenhum recebimento encontrado")

                                                    i = 0
                                                    Dim frame1 = ""
                                                    If Catraca8x = False Then
                                                        frame1 = "11+REON+00+30]10] Nenhum Recebimento]"
                                                    Else
                                                        frame1 = CodigoCatraca8x & "+REON+00+30]10] Nenhum Recebimento]"
                                                    End If
                                                    preCommand = ""
                                                    Dim preCommand2 As String = ""
                                                    preCommand2 += Chr(&H2)
                                                    preCommand += Chr(frame1.Length)
                                                    preCommand += Chr(&H0) ' lenght High
                                                    preCommand += frame1 ' dados - Comando (tudo em maiusculo)
                                                    Dim checksum As Byte = calcCheckSumString(preCommand) ' checksum
                                                    preCommand2 += preCommand
                                                    preCommand2 += Convert.ToChar(checksum)
                                                    preCommand2 += Chr(&H3)
                                                    Send(client, preCommand2) ' envia via texto
                                                Catch ex As Exception
                                                    ChamaMetodo("Erro ao dar o bloqueio na catraca por mensalidade em atraso: " & Err.Description)
                                                End Try
                                            End If


                                        Catch ex As Exception
                                            ChamaMetodo("Erro ao verificar se tem mensalidade em dia: " & Err.Description)
                                        End Try
                                    End If
                                End If
                            Else ' Codigo 0+81 ou F1
                                Try
                                    ' 00+81
                                    If vetor(0).Length > 3 Then
                                        ' When vetor(1) is not numeric, vetor(0) is checked for a
                                        ' "+81" ending. For example, "00+81" is longer than 3
                                        ' characters and its last three characters match.
                                        If Microsoft.VisualBasic.Right(vetor(0), 3) = "+81" Then
                                            If cfg.Cod_Cli <> 0 Then
                                                ' Grava_Frequencia(0) runs only while Cod_Cli still
                                                ' holds a client identified earlier. Cod_Cli is set
                                                ' to 0 afterwards, so a second "+81" without a new
                                                ' identification goes to the diagnostic branch
                                                ' instead.
                                                Grava_Frequencia(0)
                                                Try
                                                    If cfg.Utilizar_Impressora_Termica Then
                                                        If cfg.Imprimir_Treino Then
                                                            If cfg.Imprimir_A_Vontade Then
                                                                ImpressaoTreino(cfg.Cod_Cli) ' IMPRIME A VONTADE
                                                            Else
                                                                ' Without Imprimir_A_Vontade, printing happens only
                                                                ' when today's mov_frequencia count is exactly 1.
                                                                ' That count is taken after Grava_Frequencia(0) has
                                                                ' run for this event.
                                                                cfg.VarPublica1 = Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = " & cfg.Cod_Cli.ToString & " and data='" & Format(System.DateTime.Now, "dd/MM/yyyy") & "'", "")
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


                                                cfg.Cod_Cli = 0
                                            Else
                                                ' Diagnostic only. When mnuMostrarResultado is
                                                ' checked, the text is shown and appended to
                                                ' MensagemErroS4; otherwise nothing happens for this
                                                ' reply.
                                                If mnuMostrarResultado.Checked Then
                                                    ChamaMetodo("Cliente = 0: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca: " & vetor(0).ToString)
                                                    MensagemErroS4 += "Cliente = 0: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca: " & vetor(0).ToString & vbNewLine
                                                End If
                                            End If
                                        Else
                                            If mnuMostrarResultado.Checked Then
                                                ChamaMetodo("Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca <> +81: " & vetor(0).ToString)
                                                MensagemErroS4 += "Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca <> +81: " & vetor(0).ToString & vbNewLine
                                            End If
                                        End If
                                    Else
                                        If mnuMostrarResultado.Checked Then
                                            ChamaMetodo("Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca lenght menor que 3: " & vetor(0).ToString)
                                            MensagemErroS4 += "Cliente: " & cfg.Cod_Cli.ToString & vbNewLine & "Retorno catraca lenght menor que 3: " & vetor(0).ToString & vbNewLine
                                        End If
                                    End If
                                Catch ex As Exception
                                    ChamaMetodo("Erro ao girar a catraca: " & Err.Description)
                                End Try

                            End If

                        Else ' não deve ter acontecido, esperando resposta e deu comando mais rápido, não houve resposta

                            ' A reply with no "]" is not parsed, and only Recado is shown.
                            ChamaMetodo(Recado)

                        End If
                    End If
                Catch ex As Exception
                    ChamaMetodo("Erro Terceiro bloco: " & Err.Description)
                End Try
            Loop

        Catch ex As Exception
            ' An exception raised outside the inner Try blocks, such as one from closing the
            ' socket, ends the loop here after the message box.
            MsgBox("Erro funçao Espera digital: " & Err.Description)
        Finally
            ' The Finally closes olconeq on every exit path, including the Exit Sub on a closed
            ' connection.
            olconeq.Close()
        End Try
    End Sub

End Class
End Namespace
