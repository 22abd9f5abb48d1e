' Stand-in for Microsoft SQL Server (a test double written for this project, not the real server).
' The TDS tokens that it writes, and the typed parameter values that it reads from RPC requests.

Namespace SqlServer

    ''' <summary>A TDS response being built: ENVCHANGE, LOGINACK, COLMETADATA, ROW, ERROR and DONE tokens.</summary>
    Public Class Respuesta
        Private ReadOnly datos As New MemoryStream
        ''' <summary>The server's collation (Latin1_General, case-insensitive): code page 1252 for varchar.</summary>
        Public Shared ReadOnly Intercalacion() As Byte = {&H9, &H4, &HD0, &H0, &H34}
        Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
        Private Shared ReadOnly Origen As New Date(1900, 1, 1)

        Public Sub Bytes(ByVal ParamArray valores() As Byte)
            datos.Write(valores, 0, valores.Length)
        End Sub

        Public Sub U16(ByVal valor As UShort)
            Bytes(BitConverter.GetBytes(valor))
        End Sub

        Public Function Texto(ByVal valor As String) As Byte()
            Return Encoding.Unicode.GetBytes(valor)
        End Function

        Private Sub BVarchar(ByVal valor As String)
            Bytes(CByte(valor.Length))
            Bytes(Texto(valor))
        End Sub

        Public Sub EnvChange(ByVal tipo As Byte, ByVal nuevo() As Byte, ByVal viejo() As Byte)
            Dim divisor As Integer = If(tipo = 1, 2, 1)
            Bytes(&HE3)
            U16(CUShort(3 + nuevo.Length + viejo.Length))
            Bytes(tipo, CByte(nuevo.Length \ divisor))
            Bytes(nuevo)
            Bytes(CByte(viejo.Length \ divisor))
            Bytes(viejo)
        End Sub

        Public Sub [Error](ByVal numero As Integer, ByVal mensaje As String)
            Bytes(&HAA)
            U16(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + 1 + 4))
            Bytes(BitConverter.GetBytes(numero))
            ' State is always 1 and class always 16 here, whatever the error; SQL Server sends the
            ' severity and state that belong to each error.
            Bytes(1, 16)
            U16(CUShort(mensaje.Length))
            Bytes(Texto(mensaje))
            ' Server and procedure names are always empty and the line number is always 1, while
            ' SQL Server fills in its own server name and the line of the failing statement.
            Bytes(0, 0)
            Bytes(BitConverter.GetBytes(1))
        End Sub

        ''' <summary>comando is 0xC1 after a SELECT; the client counts the rows of other statements only.</summary>
        Public Sub Done(ByVal token As Byte, ByVal estado As UShort, ByVal filas As Long, Optional ByVal comando As UShort = &HC5)
            Bytes(token)
            U16(estado)
            U16(comando)
            Bytes(BitConverter.GetBytes(Math.Max(filas, 0L)))
        End Sub

        ''' <summary>The SQL Server type that a column declared as declarado comes back as.</summary>
        Private Shared Function TipoColumna(ByVal declarado As String, ByVal r As Resultado, ByVal i As Integer) As String
            Dim d As String = If(declarado, "").ToLowerInvariant()
            Dim valores = r.Filas.Select(Function(f) f(i)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
            Dim largo As Boolean = d.Contains("max") OrElse d.Contains("text") OrElse valores.Any(Function(v) TypeOf v Is String AndAlso CStr(v).Length > 4000)
            If d.Contains("bigint") Then Return "bigint"
            If d.Contains("int") Then Return "int"
            If d.Contains("bit") OrElse d.Contains("bool") Then Return "bit"
            ' Decimal, numeric and money columns all come back as float, so clients read Double
            ' values; SQL Server keeps the declared type and returns decimal or money.
            If {"float", "real", "double", "decimal", "numeric", "money"}.Any(Function(t) d.Contains(t)) Then Return "float"
            If d.Contains("date") OrElse d.Contains("time") Then Return "datetime"
            If d.Contains("nchar") OrElse d.Contains("nvarchar") OrElse d.Contains("ntext") Then Return If(largo, "nvarchar(max)", "nvarchar")
            If d.Contains("char") OrElse d.Contains("text") Then Return If(largo, "varchar(max)", "varchar")
            If valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer) Then
                Return If(valores.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint")
            End If
            If valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Double) Then Return "float"
            If valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Date) Then Return "datetime"
            If valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Boolean) Then Return "bit"
            Return If(largo, "nvarchar(max)", "nvarchar")
        End Function

        Public Sub Tabla(ByVal r As Resultado)
            Dim tipos As New List(Of String)
            Bytes(&H81)
            U16(CUShort(r.Columnas.Count))
            For i As Integer = 0 To r.Columnas.Count - 1
                Dim tipo As String = TipoColumna(r.Tipos(i), r, i)
                tipos.Add(tipo)
                ' Every column is reported with the nullable flag set and user type 0, whether or
                ' not it allows NULL; SQL Server reports each column's real nullability.
                Bytes(0, 0, 0, 0, 1, 0)
                Select Case tipo
                    Case "int" : Bytes(&H26, 4)
                    Case "bigint" : Bytes(&H26, 8)
                    Case "bit" : Bytes(&H68, 1)
                    Case "float" : Bytes(&H6D, 8)
                    Case "datetime" : Bytes(&H6F, 8)
                    Case Else
                        Bytes(If(tipo.StartsWith("n"), CByte(&HE7), CByte(&HA7)))
                        ' Character columns always announce 8000 bytes or the (max) marker, not
                        ' the declared length that SQL Server reports, such as 50 for a
                        ' varchar(50).
                        U16(If(tipo.EndsWith("(max)"), &HFFFFUS, 8000US))
                        Bytes(Intercalacion)
                End Select
                BVarchar(r.Columnas(i))
            Next
            For Each fila As Object() In r.Filas
                Bytes(&HD1)
                For i As Integer = 0 To fila.Length - 1
                    Valor(tipos(i), fila(i))
                Next
            Next
        End Sub

        Private Sub Valor(ByVal tipo As String, ByVal v As Object)
            Dim nulo As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case tipo
                Case "int", "bigint", "bit", "float", "datetime"
                    If nulo Then
                        Bytes(0)
                        Return
                    End If
                    Select Case tipo
                        Case "int" : Bytes(4) : Bytes(BitConverter.GetBytes(Convert.ToInt32(v)))
                        Case "bigint" : Bytes(8) : Bytes(BitConverter.GetBytes(Convert.ToInt64(v)))
                        Case "bit" : Bytes(1, CByte(If(Convert.ToBoolean(v), 1, 0)))
                        Case "float" : Bytes(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                        Case "datetime"
                            Dim fecha As Date
                            If TypeOf v Is Date Then
                                fecha = CDate(v)
                            ElseIf Not Motor.LeerFecha(v.ToString(), fecha) Then
                                fecha = Origen
                            End If
                            Bytes(8)
                            Bytes(BitConverter.GetBytes((fecha.Date - Origen).Days))
                            Bytes(BitConverter.GetBytes(CUInt(Math.Round(fecha.TimeOfDay.TotalMilliseconds * 0.3))))
                    End Select
                Case Else
                    Dim contenido() As Byte = Nothing
                    If Not nulo Then
                        Dim texto As String = If(TypeOf v Is Date, Motor.TextoFecha(CDate(v)), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                        contenido = If(tipo.StartsWith("n"), Encoding.Unicode.GetBytes(texto), Ansi.GetBytes(texto))
                    End If
                    If tipo.EndsWith("(max)") Then
                        If nulo Then
                            Bytes(BitConverter.GetBytes(ULong.MaxValue))
                            Return
                        End If
                        Bytes(BitConverter.GetBytes(CULng(contenido.Length)))
                        If contenido.Length > 0 Then
                            Bytes(BitConverter.GetBytes(contenido.Length))
                            Bytes(contenido)
                        End If
                        Bytes(0, 0, 0, 0)
                    ElseIf nulo Then
                        U16(&HFFFFUS)
                    Else
                        U16(CUShort(contenido.Length))
                        Bytes(contenido)
                    End If
            End Select
        End Sub

        Public Function ToArray() As Byte()
            Return datos.ToArray()
        End Function
    End Class

    ''' <summary>Reads an RPC request: names, lengths and typed parameter values.</summary>
    Public Class Lector
        Private ReadOnly datos() As Byte
        Private posicion As Integer
        Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

        Public Sub New(ByVal mensaje() As Byte, ByVal desde As Integer)
            datos = mensaje
            posicion = desde
        End Sub

        Public Function Quedan() As Boolean
            Return posicion < datos.Length
        End Function

        Private Function Tomar(ByVal n As Integer) As Byte()
            Dim parte(n - 1) As Byte
            Array.Copy(datos, posicion, parte, 0, n)
            posicion += n
            Return parte
        End Function

        Public Function U8() As Integer
            posicion += 1
            Return datos(posicion - 1)
        End Function

        Public Function U16() As Integer
            posicion += 2
            Return BitConverter.ToUInt16(datos, posicion - 2)
        End Function

        Public Function Unicode(ByVal caracteres As Integer) As String
            Return Encoding.Unicode.GetString(Tomar(caracteres * 2))
        End Function

        ''' <summary>A value in the PLP form of the (max) types: chunks until a zero length.</summary>
        Private Function Plp() As Byte()
            If BitConverter.ToUInt64(Tomar(8), 0) = ULong.MaxValue Then Return Nothing
            Dim partes As New List(Of Byte)
            Do
                Dim largo As Integer = BitConverter.ToInt32(Tomar(4), 0)
                If largo = 0 Then Return partes.ToArray()
                partes.AddRange(Tomar(largo))
            Loop
        End Function

        Public Function Valor() As Object
            Dim tipo As Integer = U8()
            Select Case tipo
                Case &H26, &H68, &H6D, &H6E, &H6F
                    U8()
                    Dim largo As Integer = U8()
                    If largo = 0 Then Return DBNull.Value
                    Dim b() As Byte = Tomar(largo)
                    Select Case tipo
                        Case &H26 : Return If(largo = 1, CLng(b(0)), If(largo = 2, CLng(BitConverter.ToInt16(b, 0)), If(largo = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                        Case &H68 : Return b(0) <> 0
                        Case &H6D : Return If(largo = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                        Case &H6E : Return If(largo = 4, BitConverter.ToInt32(b, 0) / 10000D, (CLng(BitConverter.ToInt32(b, 0)) << 32 Or BitConverter.ToUInt32(b, 4)) / 10000D)
                        Case Else
                            If largo = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                            Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
                    End Select
                Case &H6A, &H6C
                    U8()
                    U8()
                    Dim escala As Integer = U8()
                    Dim largo As Integer = U8()
                    If largo = 0 Then Return DBNull.Value
                    Dim positivo As Boolean = U8() = 1
                    Dim magnitud() As Byte = Tomar(largo - 1)
                    Dim numero As Decimal = 0
                    For i As Integer = magnitud.Length - 1 To 0 Step -1
                        numero = numero * 256 + magnitud(i)
                    Next
                    numero /= CDec(Math.Pow(10, escala))
                    Return If(positivo, numero, -numero)
                Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                    Dim maximo As Integer = U16()
                    ' The collation bytes sent with character parameters are skipped and varchar
                    ' values are always decoded as code page 1252, whereas SQL Server decodes them
                    ' by the collation given.
                    If tipo <> &HA5 AndAlso tipo <> &HAD Then Tomar(5)
                    Dim b() As Byte
                    If maximo = &HFFFF Then
                        b = Plp()
                    Else
                        Dim largo As Integer = U16()
                        b = If(largo = &HFFFF, Nothing, Tomar(largo))
                    End If
                    If b Is Nothing Then Return DBNull.Value
                    If tipo = &HE7 OrElse tipo = &HEF Then Return Encoding.Unicode.GetString(b)
                    If tipo = &HA7 OrElse tipo = &HAF Then Return Ansi.GetString(b)
                    Return b
                Case &H24
                    U8()
                    Dim largo As Integer = U8()
                    Return If(largo = 0, CObj(DBNull.Value), New Guid(Tomar(16)))
                Case &H28, &H2A
                    Dim escala As Integer = If(tipo = &H2A, U8(), 0)
                    Dim largo As Integer = U8()
                    If largo = 0 Then Return DBNull.Value
                    Dim b() As Byte = Tomar(largo)
                    Dim dias As Integer = b(largo - 3) Or CInt(b(largo - 2)) << 8 Or CInt(b(largo - 1)) << 16
                    Dim unidades As Long = 0
                    For i As Integer = largo - 4 To 0 Step -1
                        unidades = unidades * 256 + b(i)
                    Next
                    Return New Date(1, 1, 1).AddDays(dias).AddTicks(unidades * CLng(Math.Pow(10, 7 - escala)))
            End Select
            ' Any parameter type code not handled above raises error 8009, whereas SQL Server also
            ' accepts others such as time and datetimeoffset.
            Throw New ErrorSql(8009, "Tipo de parámetro no admitido: " & tipo)
        End Function
    End Class

End Namespace
