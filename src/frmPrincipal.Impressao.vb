' Prints a client's workout slip on a receipt printer. ImpressaoTreino works out which workout is
' due today from the client's row in cad_clientes_controle_treino, using one of three schemes
' chosen by cfg.Tipo_Treino ("C", "M" or "P"), and writes the new position back. It then lists
' that workout's exercises as fixed-width text, with titles centred by Centralizar_Texto. It can
' add or substitute an overdue-fee notice and stores the result in ConteudoImpressao. Calling
' pdPrint.Print raises PrintPage, where pdPrint_Print draws a header for cfg.Cod_Cli and
' cfg.Nome_Cli, appends more sections to ConteudoImpressao and draws it, so the field must be
' filled before printing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic

Namespace BELVIFEN
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

#Region " Funções "
    ''' <summary>
    ''' Slip body shared by both methods: ImpressaoTreino resets and fills it, then pdPrint_Print
    ''' appends notes, rest intervals and the advert to it before drawing it.
    ''' </summary>
    Private ConteudoImpressao As String
    ''' <summary>
    ''' Overdue-fee notice text; empty when the check is off or no overdue payment was found.
    ''' </summary>
    Private Mensagem_Mensalidade_Atrasada As String
    ''' <summary>
    ''' Controls the overdue notice: "N" skips the check, "A" prints only the notice instead of the
    ''' workout when a fee is overdue, and any other value appends the notice after the workout.
    ''' </summary>
    Private Aviso_Mensalidade_Atrasada As String


    ''' <summary>
    ''' Picks the client's next workout, advances the stored position, builds the slip text and
    ''' sends it to cfg.Nome_Impressora; any exception is caught, shown in a message box and copied
    ''' into cfg.Nome_Cli.
    ''' </summary>
    Public Sub ImpressaoTreino(ByVal Codigo_Cliente As Integer)
        ' Imprime o treino do cliente
        Dim cn As New SqlClient.SqlConnection(StringConexao)
        ' The control-row reader opened on cn in circuit mode is still open when the exercises are
        ' read, so the exercise query gets its own connection; both are closed in Finally.
        Dim cn2 As New SqlClient.SqlConnection(StringConexao)

        Try
            ' Returns before any database access; Finally still runs and closes the two unopened
            ' connections.
            If cfg.Nao_Imprimir_Treino Then Exit Sub

            Dim Qtd_Dia_Treino As String = "0"
            Dim qtd_Series As String = "0"
            Dim Dia_Semana As String = ""
            Dim Conteudo_Impressao As String = ""
            Dim Exercicio_Impressao As String = ""
            Dim Digitacao As String = ""
            Dim Dia_Anterior As String = ""
            Dim Grupo_Ex As String = ""
            Dim Dia_Semana_Hoje As String

            ' Cleared on each call so a notice left from a previous client is not reused when the
            ' check below is skipped or finds nothing.
            Mensagem_Mensalidade_Atrasada = ""


            If Aviso_Mensalidade_Atrasada <> "N" Then
                '27/08/2010 - VERIFICA SE TEM MENSALIDADE ATRASADA
                Dim objRec As New clsRecebimentoCliente
                objRec.Cod_Cli = cfg.Cod_Cli
                ' Looks up the latest payment of the client held in cfg.Cod_Cli; the notice is
                ' built only when its paid-until date Ate is earlier than now.
                If objRec.Pesquisa_UltimoRecebimento Then
                    If objRec.Ate < Date.Now Then
                        Mensagem_Mensalidade_Atrasada = "     MENSALIDADE EM ATRASO     "
                        Mensagem_Mensalidade_Atrasada = Mensagem_Mensalidade_Atrasada & vbNewLine & " REGULARIZE ASSIM QUE POSSIVEL" & vbNewLine & vbNewLine
                    End If
                End If

            End If

            ' Dia_Semana_Hoje ends up holding the id of today's workout and stays empty when none
            ' can be determined.
            ConteudoImpressao = ""
            Dia_Semana_Hoje = ""
            ' Set in circuit mode when the stored date is not today, meaning the position must
            ' move on to the next workout.
            Dim blnIncrementar As Boolean = False
            'identificar qual o dia da proxima aula
            If cfg.Tipo_Treino = "C" Then
                ' Circuit mode: reads the stored position; when the client has no control row,
                ' Dia_Semana_Hoje stays empty and the block further down creates one.
                Dim cmd As New SqlClient.SqlCommand("select * from cad_clientes_controle_treino where cod_cli = " & Codigo_Cliente.ToString, cn)
                cmd.Connection.Open()
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                If dr.HasRows Then
                    If dr.Read Then
                        Dia_Semana_Hoje = dr.Item("dia")
                        ' A second print on the same day reuses the same workout because the flag
                        ' stays False.
                        If dr.Item("data") <> Now.Date Then
                            blnIncrementar = True
                        End If
                    End If
                End If
            ElseIf cfg.Tipo_Treino = "M" Then
                Dim Conn_Controle_Treino As New SqlClient.SqlConnection(StringConexao)
                ' Per-day mode: the counter in dia grows by one on the first print of each new day
                ' and is then mapped onto the workouts listed in lstTreinos.
                Dim SqlCmd_Controle_Treino As New SqlClient.SqlCommand("select * from cad_clientes_controle_treino where cod_cli = " & Codigo_Cliente.ToString, cn)
                Dim SqlDr_Controle_Treino As SqlClient.SqlDataReader
                Dim Dia_Recuperado As Integer = 0

                SqlCmd_Controle_Treino.Connection.Open()
                SqlDr_Controle_Treino = SqlCmd_Controle_Treino.ExecuteReader(CommandBehavior.CloseConnection)

                If SqlDr_Controle_Treino.Read Then
                    Dia_Recuperado = SqlDr_Controle_Treino.Item("dia")
                    Dia_Anterior = SqlDr_Controle_Treino.Item("dia") + 1
                    If SqlDr_Controle_Treino.Item("data") <> Now.Date Then
                        Dia_Recuperado = Dia_Recuperado + 1
                        ' Saving today's date makes later prints on the same day reuse this
                        ' counter instead of advancing again.
                        Executa_Comando("update cad_clientes_controle_treino set data='" & Now.Date.ToShortDateString & "', dia = " & Dia_Recuperado.ToString & " where cod_cli = " & Codigo_Cliente.ToString, "")
                    End If
                Else
                    ' First print for this client: the counter starts at 1, dated today.
                    Executa_Comando("insert into cad_clientes_controle_treino (cod_cli, dia, data) values (" & Codigo_Cliente.ToString & ", 1, '" & Now.Date.ToShortDateString & "')", "")
                    Dia_Recuperado = "1"
                    blnIncrementar = False
                End If

                SqlDr_Controle_Treino.Close()

                Dim Qtd_Dias_Treino_Cliente As Integer = lstTreinos.Items.Count

                ' Maps the counter to a list index, cycling through the workouts. With 3 workouts
                ' a counter of 2 selects index 1, 5 gives 5 Mod 3 - 1 = 1, 6 gives Mod 0 and so
                ' the last index 2, and 0 selects index 0. With an empty list the assignment or
                ' the Mod throws and the outer Catch reports it.
                If Dia_Recuperado <= Qtd_Dias_Treino_Cliente Then
                    If Dia_Recuperado > 0 Then
                        lstTreinos.SelectedIndex = Dia_Recuperado - 1
                    Else
                        lstTreinos.SelectedIndex = 0
                    End If
                Else
                    If Dia_Recuperado Mod Qtd_Dias_Treino_Cliente = 0 Then
                        lstTreinos.SelectedIndex = lstTreinos.Items.Count - 1
                    Else
                        lstTreinos.SelectedIndex = Dia_Recuperado Mod Qtd_Dias_Treino_Cliente - 1
                    End If
                End If

                Dim Objeto_Combo As New clsComboBox
                ' The selected item's ItemData is the workout id used by the exercise query below;
                ' setting SelectedIndex also changes the selection shown on the form.
                Objeto_Combo = CType(lstTreinos.Items.Item(lstTreinos.SelectedIndex), clsComboBox)
                Dia_Semana_Hoje = Objeto_Combo.ItemData.ToString

            ElseIf cfg.Tipo_Treino = "P" Then
                Dim Conn_Controle_Treino As New SqlClient.SqlConnection(StringConexao)
                ' Package mode: this lookup uses its own connection, Conn_Controle_Treino, and
                ' closes it through the reader.
                Dim SqlCmd_Controle_Treino As New SqlClient.SqlCommand("select * from cad_clientes_controle_treino where cod_cli = " & Codigo_Cliente.ToString, Conn_Controle_Treino)
                Dim SqlDr_Controle_Treino As SqlClient.SqlDataReader

                SqlCmd_Controle_Treino.Connection.Open()
                SqlDr_Controle_Treino = SqlCmd_Controle_Treino.ExecuteReader(CommandBehavior.CloseConnection)
                If SqlDr_Controle_Treino.Read Then
                    ' A zero in any of the three package counters is treated as a new package and
                    ' asks Retorna_Treino_Pacote_Funcional for its first workout, otherwise for
                    ' the next one; VB Or reads all three columns.
                    If SqlDr_Controle_Treino.Item("PACOTE_ATUAL") = 0 Or SqlDr_Controle_Treino.Item("repeticao_atual") = 0 Or SqlDr_Controle_Treino.Item("treino_atual") = 0 Then
                        'Caso seja um pacote novo, identificaria qual o primeiro será utilizado
                        Dia_Semana_Hoje = Retorna_Treino_Pacote_Funcional(Codigo_Cliente, True)
                    Else
                        'Se não for um pacote novo, identificaria qual o próximo exercício do pacote a ser feito
                        Dia_Semana_Hoje = Retorna_Treino_Pacote_Funcional(Codigo_Cliente, False)
                    End If
                Else
                    ' No control row yet: one is created with dia 0, and the package starts from
                    ' its first workout.
                    Executa_Comando("insert into cad_clientes_controle_treino (cod_cli, data, dia) values (" & Codigo_Cliente.ToString & ",'" & Format(Date.Now, "dd/MM/yyyy") & "', 0)", "")
                    Dia_Semana_Hoje = Retorna_Treino_Pacote_Funcional(Codigo_Cliente, True)
                End If
                SqlDr_Controle_Treino.Close()
            End If

            ' Writes the chosen workout back to the control row; per-day mode already saved its
            ' counter above.
            If cfg.Tipo_Treino = "C" Then   'circuito
                If Dia_Semana_Hoje = "" Then
                    ' No stored position: passing 0 requests the first workout, and a row is
                    ' inserted only when one is returned.
                    Dia_Semana_Hoje = Pega_Proximo_Treino(Codigo_Cliente, 0)
                    If Dia_Semana_Hoje <> "" Then
                        Executa_Comando("insert into cad_clientes_controle_treino (cod_cli, data, dia) values (" & Codigo_Cliente.ToString & ",'" & Format(Date.Now, "dd/MM/yyyy") & "'," & Dia_Semana_Hoje & ")", "")
                    End If
                Else
                    If blnIncrementar Then
                        ' New day: asks for the workout after the stored one; an empty or "0"
                        ' result falls back to the call with 0, the same one used for a client
                        ' with no row.
                        Dia_Semana_Hoje = Pega_Proximo_Treino(Codigo_Cliente, Convert.ToInt32(Dia_Semana_Hoje))
                        If Dia_Semana_Hoje = "" Or Dia_Semana_Hoje = "0" Then
                            Dia_Semana_Hoje = Pega_Proximo_Treino(Codigo_Cliente, 0)
                        End If
                    End If
                    If Dia_Semana_Hoje <> "" Then
                        ' Runs even when the position did not change, so the date is refreshed to
                        ' today; the id is concatenated into the statement and so has to be
                        ' numeric.
                        Executa_Comando("update cad_clientes_controle_treino set dia = " & Dia_Semana_Hoje & ", data='" & Format(Date.Now, "dd/MM/yyyy") & "' where cod_cli = " & Codigo_Cliente.ToString, "")
                    End If
                End If
            ElseIf cfg.Tipo_Treino = "P" Then
                If Dia_Semana_Hoje <> "" Then
                    ' Records the package workout chosen above as treino_atual.
                    Executa_Comando("update cad_clientes_controle_treino set treino_atual = " & Dia_Semana_Hoje & ", data='" & Format(Date.Now, "dd/MM/yyyy") & "' where cod_cli = " & Codigo_Cliente.ToString, "")
                End If
            End If


            ' Circuit mode lists through the stored procedure; per-day and package modes read the
            ' model exercises directly in the Else branch.
            If cfg.Tipo_Treino = "C" Then   'circuito
                'Faz o select dos exercícios consultando a grade horaria
                Dim cmdEx As New SqlClient.SqlCommand("cad_clientes_treinos_listar_especifico2", cn2)
                cmdEx.CommandType = CommandType.StoredProcedure

                ' Both parameters are declared SmallInt, so the client code and the textual
                ' workout id are converted when the command runs.
                cmdEx.Parameters.Add(New SqlClient.SqlParameter("@cod_cli", SqlDbType.SmallInt))
                cmdEx.Parameters("@cod_cli").Value = Codigo_Cliente
                cmdEx.Parameters.Add(New SqlClient.SqlParameter("@dia", SqlDbType.SmallInt))
                cmdEx.Parameters("@dia").Value = Dia_Semana_Hoje

                If cfg.Agrupar_Exercicios Then
                    cmdEx.Parameters.Add(New SqlClient.SqlParameter("@listar_grupo", SqlDbType.SmallInt))
                    ' Passed only when grouping is on; the group headers below read the grupo
                    ' column.
                    cmdEx.Parameters("@listar_grupo").Value = 1
                End If

                cmdEx.Connection.Open()

                Dim drEx As SqlClient.SqlDataReader = cmdEx.ExecuteReader(CommandBehavior.CloseConnection)

                If drEx.HasRows() Then
                    Do While drEx.Read
                        ' Dia_Anterior starts empty in circuit mode, so the first row always gets
                        ' a centred day title, and each later change of dia gets another.
                        If Dia_Anterior <> drEx.Item("dia").ToString Then
                            'INSERIR TITULO PARA NOME DO DIA , EX: SEG* (EXEMPLO)
                            Dia_Anterior = drEx.Item("dia").ToString
                            Conteudo_Impressao = Conteudo_Impressao & vbNewLine & Centralizar_Texto(Retorna_Dia2(CInt(drEx.Item("dia"))), cfg.Qtd_Carecteres_por_Linhas) & vbNewLine & vbNewLine
                        End If
                        If cfg.Agrupar_Exercicios Then
                            ' Group header on each change of grupo; a blank line separates groups
                            ' but none is added before the first header.
                            If Grupo_Ex <> drEx.Item("grupo") Then
                                If Grupo_Ex <> "" Then
                                    Conteudo_Impressao = Conteudo_Impressao & vbNewLine
                                End If
                                'INSERIR TITULO PARA NOMES DO GRUPOS
                                Grupo_Ex = drEx.Item("grupo")
                                Conteudo_Impressao = Conteudo_Impressao & Centralizar_Texto(CStr(drEx.Item("grupo")), cfg.Qtd_Carecteres_por_Linhas) & vbNewLine
                            End If
                        End If

                        'INSERIR O EXERCÍCIO
                        Exercicio_Impressao = "*" & drEx.Item("nome") & " "
                        ' Formats by exercise type: "T" as minutes, "S" as repetitions X series
                        ' with the weight added only when above zero, "D" as the free text in
                        ' digitacao, and any other type keeps just the name. Example: ROSCA with
                        ' qtd 12, series 3 and peso 0 gives "*ROSCA 12X3".
                        If drEx.Item("tipo") = "T" Then
                            Qtd_Dia_Treino = drEx.Item("qtd").ToString
                            Exercicio_Impressao = Exercicio_Impressao & drEx.Item("qtd") & " minutos"
                        ElseIf drEx.Item("tipo") = "S" Then
                            Qtd_Dia_Treino = drEx.Item("qtd").ToString
                            qtd_Series = drEx.Item("series")
                            Exercicio_Impressao = Exercicio_Impressao & drEx.Item("qtd").ToString & "X" & drEx.Item("series").ToString
                            If drEx.Item("peso") > 0 Then
                                Exercicio_Impressao = Exercicio_Impressao & " de " & drEx.Item("peso").ToString & " kg"
                            End If
                        ElseIf drEx.Item("tipo") = "D" Then
                            Digitacao = drEx.Item("digitacao")
                            Exercicio_Impressao = Exercicio_Impressao & drEx.Item("digitacao").ToString
                        End If

                        ' A line longer than the width is split once at exactly that many
                        ' characters, and the rest is indented by one space: with width 32, a
                        ' 40-character line becomes 32 characters, then " " and the last 8. A
                        ' remainder still over the width is not split again. The check uses the
                        ' trimmed length, which never exceeds the untrimmed one, so Substring
                        ' stays in range.
                        If Exercicio_Impressao.Trim.Length > cfg.Qtd_Carecteres_por_Linhas Then
                            'dividir em 2 e imprimir embaixo
                            Exercicio_Impressao = Exercicio_Impressao.Substring(0, cfg.Qtd_Carecteres_por_Linhas) & vbNewLine & " " & Exercicio_Impressao.Substring(cfg.Qtd_Carecteres_por_Linhas)
                        End If
                        Conteudo_Impressao = Conteudo_Impressao & Exercicio_Impressao & vbNewLine
                    Loop
                    drEx.Close()
                End If
                cn2.Close()
            Else
                ' Per-day and package modes: exercises of the model workout whose id_exercicio is
                ' Dia_Semana_Hoje, restricted to active exercises and ordered by DIA, then ID.
                cfg.SQL = "SELECT cad_modelo_dia_semana_exercicios.*, CAD_EXERCICIO_GRUPO.NOME AS GRUPO, "
                cfg.SQL = cfg.SQL & " CAD_EXERCICIO.NOME, CAD_EXERCICIO.TIPO"
                cfg.SQL = cfg.SQL & " FROM cad_modelo_dia_semana_exercicios"
                cfg.SQL = cfg.SQL & " INNER JOIN CAD_EXERCICIO ON cad_modelo_dia_semana_exercicios.COD_EXERCICIO = CAD_EXERCICIO.COD_EXERCICIO"
                cfg.SQL = cfg.SQL & " INNER JOIN CAD_EXERCICIO_GRUPO ON CAD_EXERCICIO.COD_GP_EX = CAD_EXERCICIO_GRUPO.COD_GP_EX"
                cfg.SQL = cfg.SQL & " WHERE (cad_modelo_dia_semana_exercicios.id_exercicio = @id_exercicio)"
                'Tratar Exercicio Inativo 12/05/2016
                cfg.SQL &= " and (cad_exercicio.ativo = 1)"
                cfg.SQL = cfg.SQL & " ORDER BY CAD_MODELO_DIA_SEMANA_EXERCICIOS.DIA, CAD_MODELO_DIA_SEMANA_EXERCICIOS.ID"
                Dim cmd3 As New SqlClient.SqlCommand(cfg.SQL, cn2)
                cmd3.Parameters.AddWithValue("@id_exercicio", Dia_Semana_Hoje)
                cmd3.Connection.Open()
                Dim dr3 As SqlClient.SqlDataReader = cmd3.ExecuteReader(CommandBehavior.CloseConnection)
                If dr3.HasRows() Then
                    ' These modes print no day title; two blank lines lead the list, and each row
                    ' is formatted as in the circuit loop above.
                    Conteudo_Impressao = Conteudo_Impressao & vbNewLine & vbNewLine
                    Do While dr3.Read
                        If cfg.Agrupar_Exercicios Then
                            If Grupo_Ex <> dr3.Item("grupo") Then
                                If Grupo_Ex <> "" Then
                                    Conteudo_Impressao = Conteudo_Impressao & vbNewLine
                                End If
                                'INSERIR TITULO PARA NOMES DO GRUPOS
                                Grupo_Ex = dr3.Item("grupo")
                                Conteudo_Impressao = Conteudo_Impressao & Centralizar_Texto(CStr(dr3.Item("grupo")), cfg.Qtd_Carecteres_por_Linhas) & vbNewLine
                            End If
                        End If

                        'INSERIR O EXERCÍCIO
                        Exercicio_Impressao = "*" & dr3.Item("nome") & " "
                        If dr3.Item("tipo") = "T" Then
                            Qtd_Dia_Treino = dr3.Item("qtd").ToString
                            Exercicio_Impressao = Exercicio_Impressao & dr3.Item("qtd") & " minutos"
                        ElseIf dr3.Item("tipo") = "S" Then
                            Qtd_Dia_Treino = dr3.Item("qtd").ToString
                            qtd_Series = dr3.Item("series")
                            Exercicio_Impressao = Exercicio_Impressao & dr3.Item("qtd").ToString & "X" & dr3.Item("series").ToString
                            If dr3.Item("peso") > 0 Then
                                Exercicio_Impressao = Exercicio_Impressao & " de " & dr3.Item("peso").ToString & " kg"
                            End If

                        ElseIf dr3.Item("tipo") = "D" Then
                            Digitacao = dr3.Item("digitacao")
                            Exercicio_Impressao = Exercicio_Impressao & dr3.Item("digitacao").ToString
                        End If

                        If Exercicio_Impressao.Trim.Length > cfg.Qtd_Carecteres_por_Linhas Then
                            'dividir em 2 e imprimir embaixo
                            Exercicio_Impressao = Exercicio_Impressao.Substring(0, cfg.Qtd_Carecteres_por_Linhas) & vbNewLine & " " & Exercicio_Impressao.Substring(cfg.Qtd_Carecteres_por_Linhas)
                        End If
                        Conteudo_Impressao = Conteudo_Impressao & Exercicio_Impressao & vbNewLine
                    Loop
                    dr3.Close()
                End If
                cn2.Close()
            End If


            ' Fallback text when nothing was listed; the local text is still what decides below
            ' whether anything prints.
            If Conteudo_Impressao <> "" Then
                ConteudoImpressao = Conteudo_Impressao
            Else
                ConteudoImpressao = "TREINO NÃO ENCONTRADO"
            End If

            'DETECTA SE A IMPRESSÃO É DO AVISO DE MENSALIDADE OU DO TREINO
            'PARA FAZER O APENDICE DO AVISO OU NÃO
            If Aviso_Mensalidade_Atrasada <> "N" Then
                ' "A" mode replaces the whole workout with the notice when a fee is overdue; with
                ' no overdue fee the workout is printed unchanged.
                If Aviso_Mensalidade_Atrasada = "A" Then
                    If Mensagem_Mensalidade_Atrasada <> "" Then
                        ConteudoImpressao = vbNewLine & Mensagem_Mensalidade_Atrasada
                    End If
                Else
                    If Mensagem_Mensalidade_Atrasada <> "" Then
                        ' Any other value except "N" appends the notice after the workout or the
                        ' fallback text.
                        ConteudoImpressao = ConteudoImpressao & vbNewLine & Mensagem_Mensalidade_Atrasada
                    End If
                End If
            End If

            ' Tests the local text, not ConteudoImpressao, so an empty workout, even one with an
            ' overdue notice, prints only when cfg.Imprimir_Aviso_De_Aluno_Sem_Treino is true.
            If Conteudo_Impressao <> "" Or cfg.Imprimir_Aviso_De_Aluno_Sem_Treino Then
                Dim impressora As String = cfg.Nome_Impressora


                'Instantiate the object of the PrintDocument class
                pdPrint = New PrintDocument()

                'Printer name
                Try
                    pdPrint.PrinterSettings.PrinterName = impressora
                Catch ex As NullReferenceException
                    ' Mono throws here for a printer CUPS does not know; the name is kept, so IsValid is False.
                End Try


                'Validate the printer settings before printing
                If pdPrint.PrinterSettings.IsValid Then

                    ' Print raises PrintPage, handled by pdPrint_Print, which draws
                    ' ConteudoImpressao and runs before Print returns.
                    pdPrint.DocumentName = "ACADEMIA"

                    'Call the print function specified
                    pdPrint.Print()
                Else
                    ' Nothing is printed, but the control-row updates made above are kept.
                    MessageBox.Show("Impressora não disponivel", "Informação do sistema", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If

            End If
        Catch ex As Exception
            ' The error text overwrites cfg.Nome_Cli, the name pdPrint_Print puts on the slip.
            cfg.Nome_Cli = Err.Description
            MsgBox("Erro na função Impressão_Treino: " & Err.Description)
        Finally
            cn.Close()
            cn2.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns cText trimmed and padded with spaces to nLen characters, with the odd extra space on
    ''' the right because Int floors the half. Example: "SEG" in 32 leaves 29 spaces, 14 before and
    ''' 15 after. Text as long as nLen or longer comes back trimmed and unpadded, since PadLeft
    ''' never shortens. An exception, such as one from a Nothing argument, yields an empty string.
    ''' </summary>
    Public Function Centralizar_Texto(ByVal cText As String, ByVal nLen As Integer) As String
        Dim nStart As Integer
        Dim nSpaceRamain As Integer
        Dim nEnd As Integer

        Try
            nSpaceRamain = nLen - cText.Trim.Length
            If nSpaceRamain > 0 Then
                nStart = Int(nSpaceRamain / 2)
                nEnd = nSpaceRamain - nStart
                Centralizar_Texto = Space(nStart) + Trim(cText) + Space(nEnd)
            Else
                Centralizar_Texto = cText.Trim.PadLeft(nLen)
            End If
        Catch ex As Exception
            Centralizar_Texto = ""
        End Try
    End Function


    ''' <summary>
    ''' Handles PrintPage for the single slip page: draws the gym name, client line and header at
    ''' fixed positions, then appends the client's notes, rest intervals and the advert to
    ''' ConteudoImpressao and draws it all.
    ''' </summary>
    Public Sub pdPrint_Print(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles pdPrint.PrintPage
        Dim cn As New SqlClient.SqlConnection(StringConexao)

        Try
            Dim SqlCmd As SqlClient.SqlCommand

            Dim fntTitle As New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Point)
            Dim fntAplName As New Font("Courier New", 10, FontStyle.Bold, GraphicsUnit.Point)
            Dim fntAplContent As New Font("Courier New", 10, FontStyle.Bold, GraphicsUnit.Point)
            Dim Header_Treino As String

            ' All coordinates below are in points: x 6 is the left margin and y is the top of each
            ' drawn block.
            e.Graphics.PageUnit = GraphicsUnit.Point

            e.Graphics.DrawString(cfg.NomeProprietario, fntTitle, Brushes.Black, 6, 4)

            ' Shortens the name to its first and last words: "ANA MARIA SOUZA" prints as "ANA
            ' SOUZA", and a single word prints as is; trimming first keeps the last element from
            ' being empty.
            Dim arrDadosAluno As String() = cfg.Nome_Cli.Trim.Split(" ")
            Dim Nome_Menor As String = ""

            If arrDadosAluno.Count > 0 Then
                Nome_Menor = arrDadosAluno(0)
                If arrDadosAluno.Count > 1 Then
                    Nome_Menor = Nome_Menor & " " & arrDadosAluno(arrDadosAluno.Count - 1)
                End If
            End If

            e.Graphics.DrawString("--------------------------------", fntAplName, Brushes.Black, 6, 14)
            e.Graphics.DrawString("ALUNO: " & cfg.Cod_Cli.ToString & " - " & Nome_Menor, fntAplName, Brushes.Black, 6, 21)
            Header_Treino = ""
            Header_Treino = "DATA: " & Now.Date.ToShortDateString & Space(2)

            SqlCmd = New SqlClient.SqlCommand("select qtd_dias_treino, qtd_dias_feito, intervalo_exercicio, intervalo_serie, obs_treino from cad_clientes where cod_cli = " & cfg.Cod_Cli.ToString, cn)
            SqlCmd.Connection.Open()
            Dim sqlDr As SqlClient.SqlDataReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
            If sqlDr.Read() Then

                If cfg.Tipo_Treino = "C" Then
                    If sqlDr("qtd_dias_treino") <> 0 Then
                        ' Circuit mode only: days done over days planned, with 0 done shown as 1,
                        ' so 0 of 12 prints "TREINO: 1/12"; with no plan it prints a count such as
                        ' "TREINO: 5º dia".
                        Header_Treino = Header_Treino & "TREINO: " & IIf(sqlDr("qtd_dias_feito") = 0, 1, sqlDr("qtd_dias_feito")).ToString.Trim & "/" & sqlDr("qtd_dias_treino").ToString.Trim
                    Else
                        Header_Treino = Header_Treino & "TREINO: " & IIf(sqlDr("qtd_dias_feito") = 0, 1, sqlDr("qtd_dias_feito")).ToString.Trim & "º dia"

                    End If
                End If

            End If


            'IMPRESSÃO DA DATA DO PROXIMA REVAVALIAÇÃO

            cfg.VarPublica2 = ""

            If cfg.Imprimir_Data_Proxima_Avaliacao Then
                ' Latest next-assessment date of the client, kept in cfg.VarPublica2 and left
                ' empty when the option is off or none is recorded.
                cfg.VarPublica2 = Retorna_Consulta("select max(proxima_avaliacao) from mov_avaliacoes where cod_cli = " & cfg.Cod_Cli.ToString, "")

                If cfg.VarPublica2 <> "" Then
                    Header_Treino = Header_Treino & vbNewLine & "PRÓX.AV.FÍSICA: " & cfg.VarPublica2
                End If
            End If

            ' The header takes a second line when the assessment date was added.
            e.Graphics.DrawString(Header_Treino, fntAplName, Brushes.Black, 6, 30)


            ' All three branches draw the same separator at y 35.
            If cfg.Imprimir_Data_Proxima_Avaliacao = False Then

                e.Graphics.DrawString("--------------------------------", fntAplName, Brushes.Black, 6, 35)
            Else
                If cfg.VarPublica2 <> "" Then
                    e.Graphics.DrawString("--------------------------------", fntAplName, Brushes.Black, 6, 35)
                Else
                    e.Graphics.DrawString("--------------------------------", fntAplName, Brushes.Black, 6, 35)
                End If
            End If


            ' Reads the cad_clientes row fetched above, so a client without a row makes this throw
            ' into the Catch. Notes are split on carriage returns; each piece starts on a new
            ' line, and one over the width is cut once at the width.
            If sqlDr("obs_treino").ToString.Trim <> "" Then
                Dim arrDados As String() = sqlDr("obs_treino").ToString.Split(vbCr)
                For Contador As Integer = 0 To arrDados.Count - 1
                    If arrDados(Contador).Length > cfg.Qtd_Carecteres_por_Linhas Then
                        ConteudoImpressao = ConteudoImpressao & vbNewLine & arrDados(Contador).Substring(0, cfg.Qtd_Carecteres_por_Linhas) & vbNewLine
                        ConteudoImpressao = ConteudoImpressao & arrDados(Contador).Substring(cfg.Qtd_Carecteres_por_Linhas)
                    Else
                        ConteudoImpressao = ConteudoImpressao & vbNewLine & arrDados(Contador).ToString
                    End If
                Next
                ConteudoImpressao = ConteudoImpressao & vbNewLine & "--------------------------------" & vbNewLine
            End If
            ' Adds the exercise and series rest intervals, each only when filled in, followed by a
            ' separator.
            If sqlDr("intervalo_exercicio").ToString.Trim <> "" Or sqlDr("intervalo_serie").ToString.Trim <> "" Then
                If sqlDr("intervalo_exercicio").ToString.Trim <> "" Or sqlDr("intervalo_serie").ToString.Trim <> "" Then
                    If sqlDr("intervalo_exercicio").ToString.Trim <> "" Then
                        ConteudoImpressao = ConteudoImpressao & "INT.EX.: " & sqlDr("intervalo_exercicio").ToString.Trim & Space(2)
                    End If
                    If sqlDr("intervalo_serie").ToString.Trim <> "" Then
                        ConteudoImpressao = ConteudoImpressao & "INT.SÉRIES: " & sqlDr("intervalo_serie").ToString.Trim
                    End If
                    ConteudoImpressao = ConteudoImpressao & vbNewLine & "--------------------------------" & vbNewLine
                End If
            End If

            ' Promotional lines, added only when cfg.Imprimir_Propaganda is on.
            If cfg.Imprimir_Propaganda = True Then
                ConteudoImpressao = ConteudoImpressao & vbNewLine & "BAIXE O APLICATIVO MEL FITNESS" & vbNewLine
                ConteudoImpressao = ConteudoImpressao & "NO CELULAR, TENHA SEU TREINO," & vbNewLine
                ConteudoImpressao = ConteudoImpressao & "AVALIAÇÃO E CONCORRA A PRÊMIOS" & vbNewLine
                ConteudoImpressao = ConteudoImpressao & "GRATUITAMENTE."
            End If

            ' The whole text goes out in one DrawString call, so this code neither wraps it nor
            ' splits it across pages.
            e.Graphics.DrawString(ConteudoImpressao, fntAplContent, Brushes.Black, 6, 33)

            ' Only this one page is printed; text running past the bottom of the page is cut off.
            e.HasMorePages = False

        Catch ex As Exception
            MsgBox("Erro pdprint: " & Err.Description)
        Finally
            cn.Close()
        End Try
    End Sub

#End Region

End Class
End Namespace
