' Stand-in for the insurer's mail server: an SMTP server on localhost that accepts every message
' (no authentication, no relay) once the client has turned the connection into TLS with
' STARTTLS, and keeps each one as a .eml file in a folder, where a try or a test can read it.
' Usage: SmtpStandIn.exe <port> <folder> <certificate for localhost, .pfx without password>
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Module Servidor

    Sub Main(ByVal args() As String)
        Dim puerto As Integer = Integer.Parse(args(0))
        Dim carpeta As String = args(1)
        Dim certificado As New X509Certificate2(args(2), "")
        Directory.CreateDirectory(carpeta)
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Console.WriteLine("SMTP en localhost:" & puerto & ", correos en " & carpeta)
        Dim n As Integer = 0
        Do
            Using cliente As TcpClient = oyente.AcceptTcpClient()
                Try
                    n = Atender(cliente.GetStream(), carpeta, n, certificado)
                Catch ex As IOException
                    ' A client that went away ends only its own session.
                Catch ex As System.Security.Authentication.AuthenticationException
                    ' So does one that refused the certificate.
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' One SMTP session; every DATA block becomes a file named after the time and a counter. No
    ''' message is taken before STARTTLS.
    ''' </summary>
    Private Function Atender(ByVal red As Stream, ByVal carpeta As String, ByVal n As Integer, ByVal certificado As X509Certificate2) As Integer
        Dim lector As New StreamReader(red, Encoding.ASCII)
        Dim escritor As New StreamWriter(red, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
        Dim cifrado As Boolean = False
        escritor.WriteLine("220 localhost SMTP")
        Do
            Dim linea As String = lector.ReadLine()
            If linea Is Nothing Then Return n
            Dim orden As String = linea.Split(" "c)(0).ToUpperInvariant()
            If Not cifrado AndAlso (orden = "MAIL" OrElse orden = "RCPT" OrElse orden = "DATA") Then orden = "STARTTLS primero"
            Select Case orden
                Case "EHLO"
                    escritor.WriteLine(If(cifrado, "250 localhost", "250-localhost" & vbCrLf & "250 STARTTLS"))
                Case "STARTTLS"
                    escritor.WriteLine("220 Listo para TLS")
                    Dim tls As New SslStream(red)
                    tls.AuthenticateAsServer(certificado)
                    lector = New StreamReader(tls, Encoding.ASCII)
                    escritor = New StreamWriter(tls, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                    cifrado = True
                Case "STARTTLS primero"
                    escritor.WriteLine("530 Debe usar STARTTLS primero")
                Case "HELO", "MAIL", "RCPT", "RSET", "NOOP"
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
