' Stand-in for the time-stamp server http://ca.signfiles.com/TSAServer.aspx (a test double written
' for this project, not that service). Usage: TSAServer.exe <work folder> [port]
' It makes a TSA key and certificate with openssl when it starts, listens on 127.0.0.1 (port 80
' unless given) and answers each RFC 3161 request posted to /TSAServer.aspx with `openssl ts -reply`.
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

Namespace TSAServer

    Public Module Programa

        Private carpeta As String

        Private Function OpenSsl(ByVal argumentos As String) As Integer
            Dim inicio As New ProcessStartInfo("openssl", argumentos) With {.UseShellExecute = False, .RedirectStandardError = True, .WorkingDirectory = carpeta}
            Using proceso As Process = Process.Start(inicio)
                Dim errores As String = proceso.StandardError.ReadToEnd()
                proceso.WaitForExit()
                If proceso.ExitCode <> 0 Then Console.Error.WriteLine(errores)
                Return proceso.ExitCode
            End Using
        End Function

        Public Sub Main(ByVal args() As String)
            carpeta = Path.GetFullPath(args(0))
            Directory.CreateDirectory(carpeta)
            File.WriteAllText(Path.Combine(carpeta, "tsa.cnf"),
                "[ req ]" & vbLf & "distinguished_name = dn" & vbLf & "[ dn ]" & vbLf &
                "[ extensiones ]" & vbLf & "extendedKeyUsage = critical,timeStamping" & vbLf &
                "[ tsa ]" & vbLf & "default_tsa = tsa1" & vbLf & "[ tsa1 ]" & vbLf & "serial = serial" & vbLf &
                "signer_cert = tsa.crt" & vbLf & "signer_key = tsa.key" & vbLf & "signer_digest = sha256" & vbLf &
                "default_policy = 1.2.3.4.1" & vbLf & "digests = sha1, sha256, sha384, sha512" & vbLf &
                "accuracy = secs:1" & vbLf & "ess_cert_id_alg = sha256" & vbLf)
            ' The serial counter restarts at 01 on every start, so serial numbers repeat across
            ' runs, unlike a real time-stamp authority, whose serial numbers are unique.
            File.WriteAllText(Path.Combine(carpeta, "serial"), "01" & vbLf)
            ' The signing certificate is a fresh self-signed one on each start, so replies verify
            ' only against it, not against the public service's certificate chain.
            If OpenSsl("req -x509 -newkey rsa:2048 -nodes -keyout tsa.key -out tsa.crt -days 3650 -subj /CN=TSA -config tsa.cnf -extensions extensiones") <> 0 Then Environment.Exit(1)

            Dim escucha As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 80))
            escucha.Start()
            Console.WriteLine("TSAServer escuchando")
            Do
                Using cliente As TcpClient = escucha.AcceptTcpClient(), red As NetworkStream = cliente.GetStream()
                    Try
                        Atender(red)
                    Catch ex As IOException
                    End Try
                End Using
            Loop
        End Sub

        ''' <summary>One HTTP/1.x request: the time-stamp query in its body, the reply in the response's.</summary>
        Private Sub Atender(ByVal red As NetworkStream)
            Dim cabecera As New StringBuilder
            While Not cabecera.ToString().EndsWith(vbCrLf & vbCrLf)
                Dim b As Integer = red.ReadByte()
                If b < 0 Then Return
                cabecera.Append(ChrW(b))
            End While
            Dim lineas() As String = cabecera.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim largo As Integer = lineas.Where(Function(l) l.ToLowerInvariant().StartsWith("content-length:")).Select(Function(l) CInt(l.Substring(15).Trim())).FirstOrDefault()
            Dim cuerpo(largo - 1) As Byte
            Dim leidos As Integer = 0
            While leidos < largo
                Dim k As Integer = red.Read(cuerpo, leidos, largo - leidos)
                If k = 0 Then Return
                leidos += k
            End While

            Dim estado As String = "404 Not Found"
            Dim respuesta() As Byte = {}
            If lineas(0).StartsWith("POST /TSAServer.aspx", StringComparison.OrdinalIgnoreCase) Then
                Dim nombre As String = Guid.NewGuid().ToString("N")
                File.WriteAllBytes(Path.Combine(carpeta, nombre & ".tsq"), cuerpo)
                If OpenSsl("ts -reply -config tsa.cnf -queryfile " & nombre & ".tsq -out " & nombre & ".tsr") = 0 Then
                    estado = "200 OK"
                    respuesta = File.ReadAllBytes(Path.Combine(carpeta, nombre & ".tsr"))
                Else
                    estado = "400 Bad Request"
                End If
                File.Delete(Path.Combine(carpeta, nombre & ".tsq"))
                File.Delete(Path.Combine(carpeta, nombre & ".tsr"))
            End If
            Dim encabezado() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & estado & vbCrLf & "Content-Type: application/timestamp-reply" & vbCrLf &
                "Content-Length: " & respuesta.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            red.Write(encabezado, 0, encabezado.Length)
            red.Write(respuesta, 0, respuesta.Length)
        End Sub

    End Module

End Namespace
