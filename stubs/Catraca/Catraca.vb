' Turnstile stand-in: a plain replacement for the turnstile device, for running and trying the
' turnstile program on a machine without one. It is not the device and not part of the program.
' It listens on 127.0.0.1:<port>, prints each frame the program sends ("<- data"), answers the
' release, clock (EH), display message (EC), enrol, read and delete commands, and sends the
' events typed on standard input, one frame per write ("-> data").
' Frame: STX, length low, length high, data, XOR of the length bytes and data, ETX (Latin-1 bytes).
' Start: dotnet run --project stubs/Catraca -- <port>
' Standard input:
'   <code>      access request for that member code ("01+REON+000+0]<code>]<date>]")
'   g           rotation done ("01+REON+000+81]]<date>]"); also sent by itself after a release
'   nf          the next delete (ED/EF) is answered "01+ED+026" (not found) instead of "01+ED+000"
'   raw <data>  sends <data> as one frame
'   q           quits
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Catraca

    Dim client As Socket
    Dim RespostaExclusao As String = "000"

    Sub Main(args As String())
        Dim porta As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), porta) Then
            Console.WriteLine("usage: Catraca <port>")
            Exit Sub
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, porta)
        listener.Start()
        Console.WriteLine("turnstile stand-in listening on 127.0.0.1:" & porta.ToString)
        ' Foreground thread: the stand-in keeps serving when standard input ends.
        Dim t As New Thread(Sub()
                                Do
                                    Dim s As Socket = listener.AcceptSocket()
                                    Console.WriteLine("connected: " & s.RemoteEndPoint.ToString)
                                    client = s
                                    Dim leitor As New Thread(AddressOf Ler)
                                    leitor.IsBackground = True
                                    leitor.Start(s)
                                Loop
                            End Sub)
        t.Start()

        Do
            Dim linha As String = Console.ReadLine()
            If linha Is Nothing Then Exit Sub
            linha = linha.Trim()
            If linha = "" Then
            ElseIf linha = "q" Then
                Environment.Exit(0)
            ElseIf linha = "g" Then
                Enviar("01+REON+000+81]]" & Agora() & "]")
            ElseIf linha = "nf" Then
                RespostaExclusao = "026"
                Console.WriteLine("next delete answered 01+ED+026")
            ElseIf linha.StartsWith("raw ") Then
                Enviar(linha.Substring(4))
            ElseIf linha.All(AddressOf Char.IsDigit) Then
                Enviar("01+REON+000+0]" & linha & "]" & Agora() & "]")
            Else
                Console.WriteLine("commands: <code> | g | nf | raw <data> | q")
            End If
        Loop
    End Sub

    Function Agora() As String
        Return Now.ToString("dd/MM/yyyy HH:mm:ss")
    End Function

    Sub Enviar(dados As String)
        Dim s As Socket = client
        If s Is Nothing OrElse Not s.Connected Then
            Console.WriteLine("no connection: not sent " & dados)
            Exit Sub
        End If
        Dim d As Byte() = Encoding.Latin1.GetBytes(dados)
        Dim quadro(d.Length + 4) As Byte
        quadro(0) = 2
        quadro(1) = CByte(d.Length And 255)
        quadro(2) = CByte(d.Length >> 8)
        Array.Copy(d, 0, quadro, 3, d.Length)
        Dim cs As Byte = quadro(1) Xor quadro(2)
        For Each b As Byte In d
            cs = cs Xor b
        Next
        quadro(d.Length + 3) = cs
        quadro(d.Length + 4) = 3
        Try
            SyncLock s
                s.Send(quadro)
            End SyncLock
            Console.WriteLine("-> " & dados)
        Catch ex As Exception
            Console.WriteLine("send failed: " & ex.Message)
        End Try
    End Sub

    Sub Ler(o As Object)
        Dim s As Socket = CType(o, Socket)
        Dim buf(8191) As Byte
        Try
            Do
                Dim n As Integer = s.Receive(buf)
                If n = 0 Then Exit Do
                Dim p As Integer = 0
                While p < n
                    If buf(p) <> 2 Then
                        p += 1
                        Continue While
                    End If
                    Dim tam As Integer = -1
                    If p + 2 < n Then tam = buf(p + 1) + 256 * buf(p + 2)
                    Dim dados As String
                    Dim nota As String = ""
                    If tam >= 0 AndAlso p + tam + 4 < n AndAlso buf(p + tam + 4) = 3 Then
                        dados = Encoding.Latin1.GetString(buf, p + 3, tam)
                        Dim cs As Byte = buf(p + 1) Xor buf(p + 2)
                        For k As Integer = p + 3 To p + 2 + tam
                            cs = cs Xor buf(k)
                        Next
                        If cs <> buf(p + tam + 3) Then nota = "   (bad checksum)"
                        p += tam + 5
                    Else
                        ' Length and ETX do not match: the sender wrote a byte over 127 as two
                        ' (UTF-8). The rest of this read is taken as the frame.
                        Dim fim As Integer = n
                        If buf(n - 1) = 3 Then fim = n - 1
                        Dim txt As String = Encoding.UTF8.GetString(buf, p + 1, Math.Max(fim - p - 1, 0))
                        dados = If(txt.Length > 3, txt.Substring(2, txt.Length - 3), txt)
                        nota = "   (not framed as declared: length " & tam.ToString & ", " & (n - p).ToString & " bytes)"
                        p = n
                    End If
                    Console.WriteLine("<- " & dados & nota)
                    Responder(dados)
                End While
            Loop
        Catch ex As Exception
            Console.WriteLine("receive failed: " & ex.Message)
        End Try
        Console.WriteLine("disconnected")
        s.Close()
    End Sub

    Sub Responder(dados As String)
        Dim campos As String() = dados.Split("+"c)
        If campos.Length < 2 Then Exit Sub
        Select Case campos(1)
            Case "REON"
                ' Release (1 entry, 2 exit, 3 both): the member goes through a moment later.
                If campos.Length > 3 AndAlso {"1", "2", "3"}.Contains(campos(3).Split("]"c)(0)) Then
                    Dim t As New Thread(Sub()
                                            Thread.Sleep(700)
                                            Enviar("01+REON+000+81]]" & Agora() & "]")
                                        End Sub)
                    t.IsBackground = True
                    t.Start()
                End If
            Case "EH", "EC"
                ' Clock and display message set.
                Enviar("01+" & campos(1) & "+000")
            Case "ECAR"
                Enviar("05+ECAR+000+1+192")
            Case "ED", "EF"
                Enviar("01+ED+" & RespostaExclusao)
                RespostaExclusao = "000"
            Case "RD"
                ' One template of 384 characters for the code at the end of the command.
                Dim cod As String = dados.Split("+"c, "]"c).Last()
                Dim modelo(287) As Byte
                For k As Integer = 0 To 287
                    modelo(k) = CByte((k * 7 + cod.Length * 13) And 255)
                Next
                Enviar("01+RD+000+D]" & cod & "}1}0{" & Convert.ToBase64String(modelo) & "}")
        End Select
    End Sub

End Module
