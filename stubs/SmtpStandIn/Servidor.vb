' Stand-in for the insurer's mail server: a plain SMTP server on localhost that accepts every
' message (no authentication, no relay) and keeps each one as a .eml file in a folder, where a
' try or a test can read it. Usage: SmtpStandIn.exe <port> <folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Servidor

    Sub Main(ByVal args() As String)
        Dim puerto As Integer = Integer.Parse(args(0))
        Dim carpeta As String = args(1)
        Directory.CreateDirectory(carpeta)
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Console.WriteLine("SMTP en localhost:" & puerto & ", correos en " & carpeta)
        Dim n As Integer = 0
        Do
            Using cliente As TcpClient = oyente.AcceptTcpClient()
                Try
                    n = Atender(cliente.GetStream(), carpeta, n)
                Catch ex As IOException
                    ' A client that went away ends only its own session.
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' One SMTP session; every DATA block becomes a file named after the time and a counter.
    ''' </summary>
    Private Function Atender(ByVal red As Stream, ByVal carpeta As String, ByVal n As Integer) As Integer
        Dim lector As New StreamReader(red, Encoding.ASCII)
        Dim escritor As New StreamWriter(red, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
        escritor.WriteLine("220 localhost SMTP")
        Do
            Dim linea As String = lector.ReadLine()
            If linea Is Nothing Then Return n
            Select Case linea.Split(" "c)(0).ToUpperInvariant()
                Case "EHLO", "HELO", "MAIL", "RCPT", "RSET", "NOOP"
                    escritor.WriteLine("250 OK")
                Case "DATA"
                    escritor.WriteLine("354 Fin con <CRLF>.<CRLF>")
                    Dim mensaje As New StringBuilder
                    Do
                        linea = lector.ReadLine()
                        If linea Is Nothing OrElse linea = "." Then Exit Do
                        mensaje.Append(If(linea.StartsWith(".."), linea.Substring(1), linea)).Append(vbCrLf)
                    Loop
                    n += 1
                    File.WriteAllText(Path.Combine(carpeta, Now.ToString("yyyyMMddHHmmss") & "_" & n.ToString("0000") & ".eml"), mensaje.ToString())
                    escritor.WriteLine("250 OK")
                Case "QUIT"
                    escritor.WriteLine("221 Adios")
                    Return n
                Case Else
                    escritor.WriteLine("502 No implementado")
            End Select
        Loop
    End Function

End Module
