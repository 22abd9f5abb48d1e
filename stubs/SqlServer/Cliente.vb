' Stand-in for Microsoft SQL Server (a test double written for this project, not the real server).
' One client connection over TDS 7.4: PRELOGIN without encryption, LOGIN7, SQL batches, RPC
' (sp_executesql and procedures by name), transaction requests, attention, the reset of a pooled
' connection and MARS framing (SMP).
Imports System.Net.Sockets

Namespace SqlServer

    Public Class Cliente

        Private ReadOnly red As NetworkStream
        Private ReadOnly motor As Motor
        Private baseLogin As String = "master"
        Private ReadOnly pendientes As New Dictionary(Of Integer, List(Of Byte))
        Private ReadOnly secuencia As New Dictionary(Of Integer, UInteger)
        Private ReadOnly ventana As New Dictionary(Of Integer, UInteger)

        Public Sub New(ByVal socket As TcpClient, ByVal carpeta As String)
            red = socket.GetStream()
            motor = New Motor(carpeta)
        End Sub

        Public Sub Atender()
            Try
                Do
                    Dim sid As Integer, tipo As Byte, reinicio As Boolean
                    Dim mensaje() As Byte = LeerMensaje(sid, tipo, reinicio)
                    If mensaje Is Nothing Then Exit Do
                    Dim r As New Respuesta
                    If reinicio Then
                        ' On a connection reset only an open transaction is rolled back and the
                        ' login database restored; SQL Server also clears the rest of the session
                        ' state, such as SET options and temporary tables.
                        SyncLock Motor.Cerrojo
                            If motor.EnTransaccion Then motor.Transaccion("ROLLBACK")
                            If motor.BaseDatos <> baseLogin Then motor.Usar(baseLogin)
                        End SyncLock
                        r.EnvChange(18, New Byte() {}, New Byte() {})
                    End If
                    ' Cerrojo is shared, so requests from all connections run one at a time here,
                    ' whereas SQL Server runs sessions concurrently.
                    SyncLock Motor.Cerrojo
                        Select Case tipo
                            Case &H12 : Prelogin(mensaje, r)
                            Case &H10 : Login(mensaje, r)
                            Case &H1 : Lote(mensaje, r)
                            Case &H3 : Rpc(mensaje, r)
                            Case &HE : Transaccion(mensaje, r)
                            Case &H6 : r.Done(&HFD, &H20, 0)
                        End Select
                    End SyncLock
                    Enviar(sid, r.ToArray())
                Loop
            Catch ex As IOException
            Finally
                If motor.EnTransaccion Then motor.Transaccion("ROLLBACK")
                motor.Dispose()
                red.Dispose()
            End Try
        End Sub

        ' ---- framing: TDS packets, optionally inside SMP (MARS) frames ----

        Private Function LeerExacto(ByVal n As Integer) As Byte()
            Dim datos(n - 1) As Byte
            Dim leidos As Integer = 0
            While leidos < n
                Dim k As Integer = red.Read(datos, leidos, n - leidos)
                If k = 0 Then Throw New IOException("conexión cerrada")
                leidos += k
            End While
            Return datos
        End Function

        Private Function LeerPaquete(ByRef sid As Integer) As Byte()
            Do
                For Each par In pendientes
                    If par.Value.Count >= 8 AndAlso par.Value.Count >= (par.Value(2) * 256 + par.Value(3)) Then
                        Dim largo As Integer = par.Value(2) * 256 + par.Value(3)
                        Dim paquete() As Byte = par.Value.GetRange(0, largo).ToArray()
                        par.Value.RemoveRange(0, largo)
                        sid = par.Key
                        Return paquete
                    End If
                Next
                Dim cabecera() As Byte = LeerExacto(8)
                If cabecera(0) <> &H53 Then
                    sid = -1
                    Return cabecera.Concat(LeerExacto(cabecera(2) * 256 + cabecera(3) - 8)).ToArray()
                End If
                cabecera = cabecera.Concat(LeerExacto(8)).ToArray()
                Dim s As Integer = BitConverter.ToUInt16(cabecera, 2)
                Dim largoSmp As Integer = BitConverter.ToInt32(cabecera, 4)
                Dim numero As UInteger = BitConverter.ToUInt32(cabecera, 8)
                Dim cuerpo() As Byte = LeerExacto(largoSmp - 16)
                If (cabecera(1) And &H1) <> 0 Then
                    pendientes(s) = New List(Of Byte)
                    secuencia(s) = 0
                    ventana(s) = 4
                ElseIf (cabecera(1) And &H4) <> 0 Then
                    pendientes.Remove(s)
                ElseIf (cabecera(1) And &H8) <> 0 Then
                    pendientes(s).AddRange(cuerpo)
                    If numero + 2 >= ventana(s) Then
                        ventana(s) = numero + 4
                        EnviarSmp(s, &H2, New Byte() {})
                    End If
                End If
            Loop
        End Function

        Private Function LeerMensaje(ByRef sid As Integer, ByRef tipo As Byte, ByRef reinicio As Boolean) As Byte()
            Dim datos As New List(Of Byte)
            Dim primero As Boolean = True
            Do
                Dim paquete() As Byte = LeerPaquete(sid)
                If primero Then
                    tipo = paquete(0)
                    reinicio = (paquete(1) And &H8) <> 0
                    primero = False
                End If
                datos.AddRange(paquete.Skip(8))
                If (paquete(1) And &H1) <> 0 Then Return datos.ToArray()
            Loop
        End Function

        Private Sub Enviar(ByVal sid As Integer, ByVal datos() As Byte)
            Dim posicion As Integer = 0
            Dim numero As Byte = 1
            Do
                Dim trozo As Integer = Math.Min(4088, datos.Length - posicion)
                Dim ultimo As Boolean = posicion + trozo >= datos.Length
                Dim paquete As New List(Of Byte) From {&H4, CByte(If(ultimo, 1, 0)), CByte((trozo + 8) \ 256), CByte((trozo + 8) Mod 256), 0, 0, numero, 0}
                paquete.AddRange(datos.Skip(posicion).Take(trozo))
                If sid < 0 Then
                    red.Write(paquete.ToArray(), 0, paquete.Count)
                Else
                    EnviarSmp(sid, &H8, paquete.ToArray())
                End If
                posicion += trozo
                numero = CByte((numero + 1) Mod 256)
                If ultimo Then Exit Do
            Loop
        End Sub

        Private Sub EnviarSmp(ByVal sid As Integer, ByVal banderas As Byte, ByVal datos() As Byte)
            If banderas = &H8 Then secuencia(sid) += 1UI
            Dim trama As New List(Of Byte) From {&H53, banderas}
            trama.AddRange(BitConverter.GetBytes(CUShort(sid)))
            trama.AddRange(BitConverter.GetBytes(16 + datos.Length))
            trama.AddRange(BitConverter.GetBytes(secuencia(sid)))
            trama.AddRange(BitConverter.GetBytes(ventana(sid)))
            trama.AddRange(datos)
            red.Write(trama.ToArray(), 0, trama.Count)
        End Sub

        ' ---- requests ----

        Private Sub Prelogin(ByVal mensaje() As Byte, ByVal r As Respuesta)
            Dim mars As Byte = 0
            Dim i As Integer = 0
            While mensaje(i) <> &HFF
                If mensaje(i) = 4 Then mars = mensaje(mensaje(i + 1) * 256 + mensaje(i + 2))
                i += 5
            End While
            ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS
            r.Bytes(0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF)
            r.Bytes(10, 50, 6, &H40, 0, 0, 2, 0, mars)
        End Sub

        Private Sub Login(ByVal mensaje() As Byte, ByVal r As Respuesta)
            ' Only the database name is read from LOGIN7; the user name and password are never
            ' checked, so any login succeeds, unlike SQL Server.
            Dim desde As Integer = BitConverter.ToUInt16(mensaje, 68)
            Dim largo As Integer = BitConverter.ToUInt16(mensaje, 70)
            Dim nombre As String = Encoding.Unicode.GetString(mensaje, desde, largo * 2)
            Try
                motor.Usar(nombre)
            Catch ex As ErrorSql
                r.Error(4060, "Cannot open database """ & nombre & """ requested by the login. The login failed.")
                r.Done(&HFD, &H2, 0)
                Return
            End Try
            baseLogin = motor.BaseDatos
            r.EnvChange(1, r.Texto(motor.BaseDatos), r.Texto("master"))
            r.EnvChange(7, Respuesta.Intercalacion, New Byte() {})
            Dim programa() As Byte = Encoding.Unicode.GetBytes("Microsoft SQL Server")
            r.Bytes(&HAD)
            r.U16(CUShort(1 + 4 + 1 + programa.Length + 4))
            r.Bytes(1, &H74, 0, 0, 4, CByte(programa.Length \ 2))
            r.Bytes(programa)
            r.Bytes(10, 50, 6, &H40)
            r.Done(&HFD, 0, 0)
        End Sub

        Private Shared Function SaltarCabeceras(ByVal mensaje() As Byte) As Integer
            Return BitConverter.ToInt32(mensaje, 0)
        End Function

        Private Sub Lote(ByVal mensaje() As Byte, ByVal r As Respuesta)
            Dim desde As Integer = SaltarCabeceras(mensaje)
            Dim sql As String = Encoding.Unicode.GetString(mensaje, desde, mensaje.Length - desde)
            Correr(r, &HFD, Sub(enviar) motor.Ejecutar(sql, Nothing, enviar))
        End Sub

        Private Sub Rpc(ByVal mensaje() As Byte, ByVal r As Respuesta)
            Dim lector As New Lector(mensaje, SaltarCabeceras(mensaje))
            Dim largo As Integer = lector.U16()
            Dim nombre As String = If(largo = &HFFFF, "#" & lector.U16(), lector.Unicode(largo))
            lector.U16()
            Dim parametros As New List(Of KeyValuePair(Of String, Object))
            While lector.Quedan()
                Dim nombreParametro As String = lector.Unicode(lector.U8())
                ' The parameter status byte is dropped, so output parameters get no values back,
                ' unlike SQL Server, which returns them after the call.
                lector.U8()
                parametros.Add(New KeyValuePair(Of String, Object)(nombreParametro, lector.Valor()))
            End While
            Dim valores As Dictionary(Of String, Object)
            If nombre = "#10" OrElse nombre.ToLowerInvariant().EndsWith("sp_executesql") Then
                valores = parametros.Skip(2).ToDictionary(Function(p) p.Key, Function(p) p.Value)
                Dim sql As String = CStr(parametros(0).Value)
                Correr(r, &HFF, Sub(enviar) motor.Ejecutar(sql, valores, enviar))
            Else
                valores = parametros.ToDictionary(Function(p) p.Key, Function(p) p.Value)
                Correr(r, &HFF, Sub(enviar) motor.Procedimiento(nombre, valores, enviar))
            End If
            r.Bytes(&H79)
            ' The return status is always 0, whereas SQL Server sends the value that the procedure
            ' returns.
            r.Bytes(BitConverter.GetBytes(0))
            r.Done(&HFE, 0, 0)
        End Sub

        ''' <summary>Writes each statement's result, and the error that ends the request, as TDS tokens.</summary>
        Private Sub Correr(ByVal r As Respuesta, ByVal fin As Byte, ByVal accion As Action(Of Action(Of Resultado)))
            Try
                accion(Sub(resultado)
                           If resultado.NuevaBase IsNot Nothing Then r.EnvChange(1, r.Texto(resultado.NuevaBase), r.Texto("master"))
                           If resultado.Columnas.Count > 0 Then r.Tabla(resultado)
                           r.Done(fin, CUShort(If(fin = &HFD, 1, 0) Or If(resultado.Afectadas >= 0, &H10, 0)), resultado.Afectadas, CUShort(If(resultado.Columnas.Count > 0, &HC1, &HC5)))
                       End Sub)
                If fin = &HFD Then r.Done(&HFD, 0, 0)
            Catch ex As Exception
                Dim numero As Integer = If(TypeOf ex Is ErrorSql, CType(ex, ErrorSql).Numero, 50000)
                r.Error(numero, ex.Message)
                r.Done(fin, &H2, 0)
                If fin = &HFD Then r.Done(&HFD, 0, 0)
            End Try
        End Sub

        Private Sub Transaccion(ByVal mensaje() As Byte, ByVal r As Respuesta)
            Dim orden As Integer = BitConverter.ToUInt16(mensaje, SaltarCabeceras(mensaje))
            ' Every transaction gets the same descriptor, 1, where SQL Server hands out a distinct
            ' one per transaction.
            Dim descriptor() As Byte = BitConverter.GetBytes(1L)
            Select Case orden
                Case 5
                    motor.Transaccion("BEGIN")
                    r.EnvChange(8, descriptor, New Byte() {})
                Case 7
                    motor.Transaccion("COMMIT")
                    r.EnvChange(9, New Byte() {}, descriptor)
                Case 8
                    motor.Transaccion("ROLLBACK")
                    r.EnvChange(10, New Byte() {}, descriptor)
            End Select
            r.Done(&HFD, 0, 0)
        End Sub

    End Class

End Namespace
