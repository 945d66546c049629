Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports BELVIFEN

''' <summary>
''' What the turnstile tests share: the program's own settings pointed at the database stand-in and
''' at the test's socket, which plays the turnstile; frames both ways; waiting while the form runs;
''' and a timer that records and closes the other windows (message boxes, dialogs).
''' </summary>
Public Module CatracaDeTeste

    ''' <summary>Listener for the program's turnstile connection; the settings point at it.</summary>
    Public Function Escuta() As TcpListener
        Dim escutador As New TcpListener(IPAddress.Loopback, 0)
        escutador.Start()
        Dim ajustes As ApplicationSettingsBase = GetType(frmPrincipal).Assembly.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing)
        ajustes("StringConexao") = StringConexao
        ajustes("Porta_Catraca") = CType(escutador.LocalEndpoint, IPEndPoint).Port
        Return escutador
    End Function

    Public Sub Espera(condicao As Func(Of Boolean), Optional segundos As Integer = 15)
        Dim limite As Date = Date.Now.AddSeconds(segundos)
        Do Until condicao() OrElse Date.Now > limite
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Data of the next frame the program sends (one write per frame).</summary>
    Public Function Quadro(catraca As Socket) As String
        Dim buf(8191) As Byte
        Espera(Function() catraca.Available > 0)
        Dim n As Integer = catraca.Receive(buf)
        Assert.Equal(2, buf(0))
        Assert.Equal(3, buf(n - 1))
        Assert.Equal(n - 5, buf(1) + buf(2) * 256)
        Return Encoding.GetEncoding("ISO-8859-1").GetString(buf, 3, n - 5)
    End Function

    Public Sub Envia(catraca As Socket, dados As String)
        Dim d As Byte() = Encoding.ASCII.GetBytes(dados)
        Dim q As New List(Of Byte) From {2, CByte(d.Length And 255), CByte(d.Length >> 8)}
        q.AddRange(d)
        q.Add(d.Aggregate(q(1) Xor q(2), Function(a, b) a Xor b))
        q.Add(3)
        catraca.Send(q.ToArray())
    End Sub

    ''' <summary>
    ''' Started timer: each other window, once visible, is recorded in mensagens (a message box by
    ''' its text, another form by its title); responder may answer it (True), else it is closed.
    ''' </summary>
    Public Function Dialogos(mensagens As List(Of String), Optional responder As Func(Of Form, Boolean) = Nothing) As System.Windows.Forms.Timer
        Dim relogio As New System.Windows.Forms.Timer With {.Interval = 200}
        Dim tratados As New HashSet(Of Form)
        AddHandler relogio.Tick, Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         If TypeOf f Is frmPrincipal OrElse Not f.Visible OrElse Not tratados.Add(f) Then Continue For
                                         Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                         mensagens.Add(If(texto Is Nothing, f.Text, texto.GetValue(f)))
                                         Try
                                             If responder Is Nothing OrElse Not responder(f) Then f.Close()
                                         Catch ex As Exception
                                             mensagens.Add(ex.Message)
                                             f.Close()
                                         End Try
                                     Next
                                 End Sub
        relogio.Start()
        Return relogio
    End Function
End Module
