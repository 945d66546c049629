Imports System.Net.Sockets
Imports System.Threading
Imports System.Data.SqlClient

Namespace BELVIFEN
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    Dim client As Socket
    Dim PerguntarFechamento As Boolean
    Dim TipoLiberacao As String
    Dim Recado As String


    Private Sub frmPrincipal_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim Conexao As New System.Data.SqlClient.SqlConnection(StringConexao)
        Try
            If My.Settings.Qtd_Catracas = 1 Then
                ' The list includes this process, so a count above one means another copy is
                ' running. This check runs only when one turnstile is configured.
                Dim Programas() As Process = Process.GetProcessesByName("BELVIFEN")
                Dim lintQtdProcessos As Integer = 0
                For Each Prog As Process In Programas
                    lintQtdProcessos += 1
                Next

                If lintQtdProcessos > 1 Then
                    Me.PerguntarFechamento = False
                    Me.Close()
                    Exit Sub
                End If
            End If


            Dim catraca As Boolean
            catraca = False
            ' When Retorna_IDE is true, connecting is optional. Otherwise a failed connection
            ' closes the form.
            If Retorna_IDE() Then
                If MsgBox("Deseja conectar na catraca?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    If Not Conectar_Catraca() Then
                        MsgBox("Nâo foi possivel conectar com a catraca", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                        Me.Close()
                        Exit Sub
                    End If
                    catraca = True
                End If
            Else
                If Not Conectar_Catraca() Then
                    MsgBox("Nâo foi possivel conectar com a catraca", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Me.Close()
                    Exit Sub
                End If
            End If


            Executa_Comando("delete mov_funcao_sf where id_catraca = " & My.Settings.ID_Catraca.ToString, "")

            Try
                Dim Comando As New SqlCommand("select * from cad_formularios_tamanho where id_catraca = " & My.Settings.ID_Catraca.ToString, Conexao)
                Comando.Connection.Open()
                ' CloseConnection makes data.Close also close Conexao.
                Dim data As SqlDataReader = Comando.ExecuteReader(CommandBehavior.CloseConnection)
                If data.Read Then
                    ' Zero or negative stored sizes keep the designer size.
                    If data!altura > 0 Then
                        Me.Height = data!altura
                    End If
                    If data!largura > 0 Then
                        Me.Width = data!largura
                    End If
                    Dim mainScreen As Screen = System.Windows.Forms.Screen.AllScreens(0)
                    ' Position is applied only when both coordinates are positive. It is offset
                    ' from the first entry of AllScreens.
                    If data!posicao_x > 0 And data!posicao_y > 0 Then
                        Me.Location = mainScreen.Bounds.Location + New Point(data!posicao_y, data!posicao_x)
                    End If
                End If
                data.Close()
            Catch ex As Exception
                MsgBox(Err.Description)
            End Try

            ' Started only when a connection was made or connecting is mandatory. A new Thread is
            ' foreground by default, so it keeps the process alive.
            If Not Retorna_IDE() Then
                Dim myThread As Thread
                myThread = New Thread(AddressOf EsperaDigital)
                myThread.Start()
            Else
                If catraca Then
                    Dim myThread As Thread
                    myThread = New Thread(AddressOf EsperaDigital)
                    myThread.Start()
                End If
            End If
            Me.Text = Me.Text & " Versão: " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Revision.ToString & " IP catraca: " & cfg.IP_Catraca

            ' "" hides both controls. "A" or "E" shows a disabled button plus the login menu. "T"
            ' enables the button directly. Any other value leaves them unchanged.
            If My.Settings.Botao_Liberar_Catraca Then
                Me.TipoLiberacao = Retorna_Consulta("select liberacao_manual from cad_dono", "")
                If Me.TipoLiberacao = "" Then
                    tolLiberarCatraca.Visible = False
                    mnuLogin.Visible = False
                ElseIf Me.TipoLiberacao = "A" Or Me.TipoLiberacao = "E" Then
                    tolLiberarCatraca.Visible = True
                    tolLiberarCatraca.Enabled = False
                    mnuLogin.Visible = True
                ElseIf Me.TipoLiberacao = "T" Then
                    tolLiberarCatraca.Visible = True
                    tolLiberarCatraca.Enabled = True
                    mnuLogin.Visible = False
                End If
            End If

            Me.PerguntarFechamento = True
            ChamaMetodo(Recado)
        Catch ex As Exception
            MsgBox(Err.Description)
        Finally
            Conexao.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Both events must exist before any connect or send, because the callbacks call Set on them.
    ''' </summary>
    Public Shared connectDone As ManualResetEvent
    Public Shared sendDone As ManualResetEvent

    Private Shared Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try
            Dim client As Socket = CType(ar.AsyncState, Socket)
            client.EndConnect(ar)
            Console.WriteLine("Socket connected to {0}", client.RemoteEndPoint.ToString())
            ' Reached only when EndConnect succeeds. On failure the event stays unset.
            connectDone.Set()
        Catch ex As Exception
            MsgBox("Erro funçao ConnectCallback: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Conecta na catraca em cfg.IP_Catraca (cad_dono) e na porta My.Settings.Porta_Catraca.
    ''' Sem conexão em 5 segundos mostra tolConectarCatraca.
    ''' </summary>
    Public Function Conectar_Catraca() As Boolean
        Try
            connectDone = New ManualResetEvent(False)
            sendDone = New ManualResetEvent(False)
            client = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            client.BeginConnect(cfg.IP_Catraca, My.Settings.Porta_Catraca, New AsyncCallback(AddressOf ConnectCallback), client)
            Conectado = connectDone.WaitOne(5000)
            If Not Conectado Then client.Close()
        Catch ex As Exception
            Conectado = False
        End Try
        tolConectarCatraca.Visible = Not Conectado
        Return Conectado
    End Function

    ''' <summary>
    ''' Contagem regressiva em tolRelogio; ao chegar a zero tira a foto, volta ao recado e
    ''' recomeça do intervalo.
    ''' </summary>
    Private Sub tmrRelogio_Tick(sender As Object, e As EventArgs) Handles tmrRelogio.Tick
        Try
            If Val(tolRelogio.Text) > 1 Then
                tolRelogio.Text = Val(tolRelogio.Text) - 1
            Else
                tolRelogio.Text = Intervalo_Relogio
                Imagem.ImageLocation = ""
                ChamaMetodo(Recado)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' XOR of every character code, so the result is always one byte. Example: "AB" gives 0x41 Xor
    ''' 0x42 = 0x03. An empty string gives 0, and a character above 255 makes Convert.ToByte throw,
    ''' which also returns 0.
    ''' </summary>
    Public Function calcCheckSumString(data As String) As Byte
        Try
            Dim Temp As Byte = 0
            For Cont As Integer = 0 To data.Length - 1
                Temp = Temp Xor Convert.ToByte(data.ElementAt(Cont))
            Next
            Return Temp
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Shared Sub Send(client As Socket,
        data As String)
        Try
            Dim byteData As Byte() = System.Text.Encoding.Default.GetBytes(data)
            ' Returns at once. Completion is signalled later through sendDone in SendCallback.
            client.BeginSend(byteData, 0, byteData.Length, 0, _
                New AsyncCallback(AddressOf SendCallback), client)
        Catch ex As Exception
            MsgBox("Erro na função Send: " & Err.Description)
        End Try
    End Sub

    Private Shared Sub SendCallback(ByVal ar As IAsyncResult)
        Try
            Dim client As Socket = CType(ar.AsyncState, Socket)
            Dim bytesSent As Integer = client.EndSend(ar)
            Console.WriteLine("Sent {0} bytes to server.", bytesSent)
            sendDone.Set()
        Catch ex As Exception
            MsgBox("Erro na função SendCallback: " & Err.Description)
        End Try
    End Sub

    Public Sub Grava_Frequencia(Optional Liberacao_Manual As Integer = 0)
        Try
            Dim varUltimoID As Integer = 0
            ' An unknown client code records nothing.
            If Retorna_Consulta("SELECT COD_CLI FROM CAD_CLIENTES WHERE COD_CLI = " & cfg.Cod_Cli.ToString, "") = "" Then Exit Sub
            varUltimoID = Dados_Ultimo("mov_frequencia", "id")
            cfg.SQL = "insert into mov_frequencia"
            cfg.SQL = cfg.SQL & "(id, cod_cli, data, hora, liberacao_manual)"
            cfg.SQL = cfg.SQL & "values"
            cfg.SQL = cfg.SQL & " (" & varUltimoID.ToString & ", " & cfg.Cod_Cli.ToString & ",'" & Now.Date.ToShortDateString & "','" & Format(TimeOfDay, "HH:mm") & "', " & Liberacao_Manual.ToString & ")"
            Executa_Comando(cfg.SQL, "")

            ' Counts this client's rows for today after the insert. A count of exactly 1 means
            ' this is the first entry today, so qtd_dias_feito counts visit days, not entries. The
            ' insert writes the date with ToShortDateString while this query uses dd/MM/yyyy, so
            ' both must match.
            cfg.VarPublica1 = Retorna_Consulta("select count(*) from mov_frequencia where cod_cli = " & cfg.Cod_Cli.ToString & " and data='" & Format(Date.Now, "dd/MM/yyyy") & "'", "")
            If Valida_Numero(cfg.VarPublica1) Then
                If Convert.ToInt32(cfg.VarPublica1) = 1 Then
                    Executa_Comando("update cad_clientes set qtd_dias_feito = qtd_dias_feito + 1 where cod_cli = " & cfg.Cod_Cli.ToString, "")
                End If
            End If
        Catch ex As Exception
            ' Quotes are stripped or doubled so the error text stays inside one SQL literal.
            Executa_Comando("insert into mov_erros (erro, cod_fun) values ('ERRO BELVIFEN: " & Err.Description.Replace("'", "") & vbCrLf & cfg.SQL.Replace("'", "''") & vbCrLf & "', 1)", "")
            MsgBox("Erro na função Grava_Frequencia: " & Err.Description)
        End Try
    End Sub

    Private Sub lblMensagem_Click(sender As Object, e As EventArgs) Handles lblMensagem.Click

    End Sub

End Class
End Namespace
