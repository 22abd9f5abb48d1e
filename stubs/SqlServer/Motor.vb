' Stand-in for Microsoft SQL Server (a test double written for this project, not the real server).
' The engine: one SQLite file per database in the data folder, and a translation of the T-SQL that
' the back end sends or ships (bracketed names, dbo, three- and four-part names, TOP, INSERT without
' INTO, DELETE without FROM, UPDATE with OUTPUT, SCOPE_IDENTITY, @@ROWCOUNT, SET options, several
' statements in a batch, CREATE DATABASE, USE, CREATE TABLE with IDENTITY, CREATE PROCEDURE and dates).
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace SqlServer

    ''' <summary>What one statement gives back: its columns and rows, or the rows it changed.</summary>
    Public Class Resultado
        Public Columnas As New List(Of String)
        Public Tipos As New List(Of String)
        Public Filas As New List(Of Object())
        Public Afectadas As Long = -1
        Public NuevaBase As String
    End Class

    ''' <summary>Keeps date and time text as SQL Server's datetime in one sortable form.</summary>
    <SqliteFunction(Name:="fecha_sql", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FuncionFecha
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim fecha As Date
            If TypeOf args(0) Is String AndAlso Motor.LeerFecha(CStr(args(0)), fecha) Then Return Motor.TextoFecha(fecha)
            ' yyyyMMdd text, which a datetime column's numeric affinity has turned into a number.
            If Date.TryParseExact(Convert.ToString(args(0), CultureInfo.InvariantCulture), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, fecha) Then Return Motor.TextoFecha(fecha)
            ' Text that is not a date is kept as given, whereas SQL Server refuses it with a
            ' conversion error.
            Return args(0)
        End Function
    End Class

    ''' <summary>The databases of one client connection: the current one as main, the rest attached.</summary>
    Public Class Motor
        Implements IDisposable

        Public Shared Cerrojo As New Object
        Private ReadOnly carpeta As String
        Private conexion As SqliteConnection
        Private ReadOnly adjuntas As New List(Of String)
        Public BaseDatos As String = "master"
        Public EnTransaccion As Boolean

        Public Sub New(ByVal carpetaDatos As String)
            carpeta = carpetaDatos
        End Sub

        Public Shared Function TextoFecha(ByVal fecha As Date) As String
            Return fecha.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads short date text day first (dd/MM/yyyy), as a Spanish server does, and ISO text.</summary>
        Public Shared Function LeerFecha(ByVal texto As String, ByRef fecha As Date) As Boolean
            Dim m As Match = Regex.Match(texto.Trim(), "^(\d{1,2})/(\d{1,2})/(\d{4})(?:\s+(\d{1,2}):(\d{2})(?::(\d{2}))?)?$")
            If m.Success Then
                Try
                    fecha = New Date(CInt(m.Groups(3).Value), CInt(m.Groups(2).Value), CInt(m.Groups(1).Value), CInt("0" & m.Groups(4).Value), CInt("0" & m.Groups(5).Value), CInt("0" & m.Groups(6).Value))
                    Return True
                Catch ex As ArgumentOutOfRangeException
                    Return False
                End Try
            End If
            Return Regex.IsMatch(texto.Trim(), "^\d{4}-\d{2}-\d{2}([T ]\d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?)?$") AndAlso
                Date.TryParse(texto.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, fecha)
        End Function

        Private Function Fichero(ByVal nombre As String) As String
            Return Path.Combine(carpeta, nombre.ToLowerInvariant() & ".db")
        End Function

        ''' <summary>Makes nombre the current database; master has no file of its own.</summary>
        Public Sub Usar(ByVal nombre As String)
            nombre = nombre.Trim().Trim("["c, "]"c).ToLowerInvariant()
            If nombre = "" Then nombre = "master"
            If nombre <> "master" AndAlso Not File.Exists(Fichero(nombre)) Then
                Throw New ErrorSql(911, "Database '" & nombre & "' does not exist. Make sure that the name is entered correctly.")
            End If
            If conexion IsNot Nothing Then conexion.Dispose()
            adjuntas.Clear()
            ' master lives only in memory, so what is created in it is lost on changing database
            ' or closing; SQL Server's master persists.
            conexion = New SqliteConnection("Data Source=" & If(nombre = "master", ":memory:", Fichero(nombre)) & ";Version=3;")
            conexion.Open()
            BaseDatos = nombre
            EnTransaccion = False
            Ejecutar1("PRAGMA busy_timeout = 10000", Nothing)
            Adjuntar()
        End Sub

        Private Sub Adjuntar()
            For Each f As String In Directory.GetFiles(carpeta, "*.db")
                Dim nombre As String = Path.GetFileNameWithoutExtension(f)
                If nombre <> BaseDatos AndAlso Not adjuntas.Contains(nombre) Then
                    ' SQLite searches main and then the attached databases for unqualified table
                    ' names, so a table missing from the current database can resolve to another
                    ' database's, where SQL Server reports an invalid object name.
                    Ejecutar1("ATTACH DATABASE '" & f.Replace("'", "''") & "' AS """ & nombre & """", Nothing)
                    adjuntas.Add(nombre)
                End If
            Next
        End Sub

        Public Sub Transaccion(ByVal orden As String)
            If orden = "BEGIN" Then
                Ejecutar1("BEGIN", Nothing)
                EnTransaccion = True
            ElseIf EnTransaccion Then
                Ejecutar1(orden, Nothing)
                EnTransaccion = False
            End If
        End Sub

        ''' <summary>Runs a batch, handing each statement's result to enviar as soon as it has it.</summary>
        Public Sub Ejecutar(ByVal lote As String, ByVal parametros As Dictionary(Of String, Object), ByVal enviar As Action(Of Resultado))
            Adjuntar()
            If Regex.IsMatch(lote, "^\s*CREATE\s+PROC(EDURE)?\b", RegexOptions.IgnoreCase) Then
                CrearProcedimiento(lote)
                enviar(New Resultado)
                Return
            End If
            For Each sentencia As String In Partir(lote)
                Dim palabras() As String = sentencia.Trim().Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim primera As String = palabras(0).ToUpperInvariant()
                ' SET statements are skipped, so options such as NOCOUNT or DATEFORMAT have no
                ' effect, unlike SQL Server.
                If primera = "SET" Then Continue For
                If primera = "USE" Then
                    Usar(palabras(1).TrimEnd(";"c))
                    enviar(New Resultado With {.NuevaBase = BaseDatos})
                ElseIf primera = "CREATE" AndAlso palabras(1).ToUpperInvariant() = "DATABASE" Then
                    Dim nombre As String = palabras(2).Trim("["c, "]"c, ";"c).ToLowerInvariant()
                    If File.Exists(Fichero(nombre)) Then Throw New ErrorSql(1801, "Database '" & nombre & "' already exists.")
                    Ejecutar1("ATTACH DATABASE '" & Fichero(nombre).Replace("'", "''") & "' AS """ & nombre & """", Nothing)
                    adjuntas.Add(nombre)
                    enviar(New Resultado)
                Else
                    enviar(Ejecutar1(Traducir(sentencia), parametros))
                End If
            Next
        End Sub

        ''' <summary>Runs the body of a procedure created with CREATE PROCEDURE, with the caller's parameters.</summary>
        Public Sub Procedimiento(ByVal nombre As String, ByVal parametros As Dictionary(Of String, Object), ByVal enviar As Action(Of Resultado))
            Adjuntar()
            nombre = nombre.Split("."c).Last().Trim("["c, "]"c)
            ' The procedure is looked up in the current database and then in every attached one,
            ' while SQL Server looks only in the current or named database.
            For Each esquema As String In New String() {"main"}.Concat(adjuntas)
                Dim r As Resultado
                Try
                    r = Ejecutar1("SELECT cuerpo FROM """ & esquema & """.__procedimientos WHERE nombre = @nombre", New Dictionary(Of String, Object) From {{"@nombre", nombre}})
                Catch ex As SqliteException
                    Continue For
                End Try
                If r.Filas.Count > 0 Then
                    Ejecutar(CStr(r.Filas(0)(0)), parametros, enviar)
                    Return
                End If
            Next
            Throw New ErrorSql(2812, "Could not find stored procedure '" & nombre & "'.")
        End Sub

        Private Sub CrearProcedimiento(ByVal lote As String)
            Dim m As Match = Regex.Match(lote, "^\s*CREATE\s+PROC(?:EDURE)?\s+(\S+?)[\s(]+.*?\bAS\b\s*(?:BEGIN\b)?(.*?)(?:\bEND\s*;?\s*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim nombre As String = m.Groups(1).Value.Split("."c).Last().Trim("["c, "]"c)
            Ejecutar1("CREATE TABLE IF NOT EXISTS __procedimientos (nombre TEXT PRIMARY KEY COLLATE NOCASE, cuerpo TEXT)", Nothing)
            Ejecutar1("INSERT INTO __procedimientos VALUES (@nombre, @cuerpo)", New Dictionary(Of String, Object) From {{"@nombre", nombre}, {"@cuerpo", m.Groups(2).Value}})
        End Sub

        Private Shared ReadOnly Inicios() As String = {"SELECT", "INSERT", "UPDATE", "DELETE", "SET", "CREATE", "USE", "DROP"}

        ''' <summary>Splits a batch at semicolons and at the words that begin a statement.</summary>
        Private Shared Function Partir(ByVal lote As String) As List(Of String)
            Dim mascara As String = Regex.Replace(lote, "'(?:[^']|'')*'", Function(m) New String("x"c, m.Length))
            Dim partes As New List(Of String)
            Dim inicio As Integer = 0, nivel As Integer = 0
            Dim primera As String = "", anterior As String = ""
            Dim valores As Boolean = False
            For Each m As Match In Regex.Matches(mascara, "[();]|[A-Za-z_@#][\w@#$]*")
                Dim t As String = m.Value.ToUpperInvariant()
                If t = "(" Then
                    nivel += 1
                ElseIf t = ")" Then
                    nivel -= 1
                ElseIf t = ";" Then
                    If nivel = 0 Then
                        partes.Add(lote.Substring(inicio, m.Index - inicio))
                        inicio = m.Index + 1
                        primera = ""
                    End If
                Else
                    If nivel = 0 AndAlso primera <> "" AndAlso Inicios.Contains(t) AndAlso
                        Not (t = "SET" AndAlso primera = "UPDATE") AndAlso
                        Not (t = "SELECT" AndAlso (anterior = "UNION" OrElse anterior = "ALL" OrElse (primera = "INSERT" AndAlso Not valores))) Then
                        partes.Add(lote.Substring(inicio, m.Index - inicio))
                        inicio = m.Index
                        primera = ""
                    End If
                    If primera = "" Then
                        primera = t
                        valores = False
                    End If
                    If t = "VALUES" Then valores = True
                End If
                anterior = t
            Next
            partes.Add(lote.Substring(inicio))
            Return partes.Where(Function(p) p.Trim() <> "").ToList()
        End Function

        ''' <summary>Turns one T-SQL statement into SQLite; text literals that are dates become datetime text.</summary>
        Private Function Traducir(ByVal sentencia As String) As String
            Dim limite As String = ""
            Dim trozos As New StringBuilder
            Dim posicion As Integer = 0
            For Each m As Match In Regex.Matches(sentencia, "'(?:[^']|'')*'")
                trozos.Append(TraducirCodigo(sentencia.Substring(posicion, m.Index - posicion), posicion = 0, limite))
                Dim fecha As Date
                Dim literal As String = m.Value.Substring(1, m.Length - 2).Replace("''", "'")
                ' Every text literal that LeerFecha accepts is rewritten as datetime text, in any
                ' context, while SQL Server leaves string literals as written.
                trozos.Append(If(LeerFecha(literal, fecha), "'" & TextoFecha(fecha) & "'", m.Value))
                posicion = m.Index + m.Length
            Next
            trozos.Append(TraducirCodigo(sentencia.Substring(posicion), posicion = 0, limite))
            Dim sql As String = trozos.ToString().TrimEnd()
            If Regex.IsMatch(sql, "^\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then
                ' The IDENTITY seed and increment are ignored: SQLite numbers rows from 1 up by 1.
                sql = Regex.Replace(sql, "\b(?:big)?int\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
                ' Declared lengths are dropped, and SQLite doesn't enforce them anyway, so text
                ' longer than the column is stored rather than refused as SQL Server does.
                sql = Regex.Replace(sql, "\b(n?varchar|n?char|n?text)\b(\s*\(\s*max\s*\)|\s*\(\s*\d+\s*\))?", Function(m) m.Value.Replace(" ", "").Replace("(max)", "_max").Replace("(MAX)", "_max") & " COLLATE NOCASE", RegexOptions.IgnoreCase)
            End If
            ' UPDATE ... OUTPUT inserted.x ... WHERE ... is SQLite's UPDATE ... WHERE ... RETURNING x.
            Dim salida As Match = Regex.Match(sql, "^(\s*UPDATE\b.*?)\s+OUTPUT\s+(.*?)\s+(WHERE\b.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If salida.Success Then sql = salida.Groups(1).Value & " " & salida.Groups(3).Value & " RETURNING " & Regex.Replace(salida.Groups(2).Value, "\binserted\.", "", RegexOptions.IgnoreCase)
            Return sql & limite
        End Function

        ''' <summary>Translates the part of a statement that lies outside its text literals.</summary>
        Private Function TraducirCodigo(ByVal codigo As String, ByVal alPrincipio As Boolean, ByRef limite As String) As String
            Dim top As String = limite
            codigo = Regex.Replace(codigo, "(?<![\w""\]])N$", "")
            codigo = Regex.Replace(codigo, "\[([^\]]*)\]", """$1""")
            ' changes() counts only rows written by the last INSERT, UPDATE or DELETE, unlike SQL
            ' Server's @@ROWCOUNT, which after a SELECT gives the rows returned.
            codigo = Regex.Replace(codigo, "@@ROWCOUNT", "changes()", RegexOptions.IgnoreCase)
            codigo = Regex.Replace(codigo, "\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
            codigo = Regex.Replace(codigo, "(?<![\w.""])""?(\w+)""?\s*\.\s*""?dbo""?\s*\.", Function(n) """" & If(n.Groups(1).Value.ToLowerInvariant() = BaseDatos, "main", n.Groups(1).Value.ToLowerInvariant()) & """.", RegexOptions.IgnoreCase)
            codigo = Regex.Replace(codigo, "(?<![\w.""])""?dbo""?\s*\.", "", RegexOptions.IgnoreCase)
            ' TOP anywhere in the statement, even inside a subquery, becomes a single LIMIT at the
            ' very end of it.
            codigo = Regex.Replace(codigo, "\bTOP\s*(?:\(\s*(\d+)\s*\)|(\d+))", Function(n)
                                                                          top = " LIMIT " & n.Groups(1).Value & n.Groups(2).Value
                                                                          Return ""
                                                                      End Function, RegexOptions.IgnoreCase)
            limite = top
            If alPrincipio Then
                codigo = Regex.Replace(codigo, "^\s*INSERT\s+(?!INTO\b)", "INSERT INTO ", RegexOptions.IgnoreCase)
                codigo = Regex.Replace(codigo, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase)
            End If
            Return codigo
        End Function

        ''' <summary>Runs one SQLite statement; parameters are bound by the names that it uses.</summary>
        Private Function Ejecutar1(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object)) As Resultado
            Dim r As New Resultado
            Using cmd As New SqliteCommand(sql, conexion)
                Dim sinLiterales As String = Regex.Replace(sql, "'(?:[^']|'')*'", "''")
                For Each nombre As String In Regex.Matches(sinLiterales, "(?<!@)@\w+").Cast(Of Match)().Select(Function(m) m.Value).Distinct()
                    ' A parameter the caller doesn't send is bound as NULL; SQL Server reports it
                    ' as missing unless the procedure gives it a default.
                    Dim valor As Object = DBNull.Value
                    If parametros IsNot Nothing Then
                        Dim clave As String = parametros.Keys.FirstOrDefault(Function(k) String.Equals(k, nombre, StringComparison.OrdinalIgnoreCase))
                        If clave IsNot Nothing Then valor = parametros(clave)
                    End If
                    If TypeOf valor Is Date Then valor = TextoFecha(CDate(valor))
                    If TypeOf valor Is Boolean Then valor = If(CBool(valor), 1L, 0L)
                    cmd.Parameters.Add(New SqliteParameter(nombre, valor))
                Next
                Using lector As SqliteDataReader = cmd.ExecuteReader()
                    If lector.FieldCount > 0 Then
                        For i As Integer = 0 To lector.FieldCount - 1
                            r.Columnas.Add(lector.GetName(i))
                            r.Tipos.Add(lector.GetDataTypeName(i))
                        Next
                        While lector.Read()
                            Dim fila(lector.FieldCount - 1) As Object
                            lector.GetValues(fila)
                            r.Filas.Add(fila)
                        End While
                        r.Afectadas = r.Filas.Count
                    Else
                        r.Afectadas = lector.RecordsAffected
                    End If
                End Using
            End Using
            Dim tabla As Match = Regex.Match(sql, "^\s*CREATE\s+TABLE\s+(?:IF\s+NOT\s+EXISTS\s+)?(?:""?(\w+)""?\.)?""?(\w+)""?", RegexOptions.IgnoreCase)
            If tabla.Success Then CrearDisparadores(If(tabla.Groups(1).Success, tabla.Groups(1).Value, "main"), tabla.Groups(2).Value)
            Return r
        End Function

        ''' <summary>Datetime columns keep every value they are given as datetime text.</summary>
        Private Sub CrearDisparadores(ByVal esquema As String, ByVal tabla As String)
            For Each columna As Object() In Ejecutar1("PRAGMA """ & esquema & """.table_info(""" & tabla & """)", Nothing).Filas
                If CStr(columna(2)).ToLowerInvariant().Contains("date") Then
                    Dim c As String = CStr(columna(1))
                    Dim cuerpo As String = " ON """ & tabla & """ BEGIN UPDATE """ & tabla & """ SET """ & c & """ = fecha_sql(""" & c & """) WHERE rowid = NEW.rowid; END"
                    Ejecutar1("CREATE TRIGGER """ & esquema & """.""" & tabla & "_" & c & "_i"" AFTER INSERT" & cuerpo, Nothing)
                    Ejecutar1("CREATE TRIGGER """ & esquema & """.""" & tabla & "_" & c & "_u"" AFTER UPDATE OF """ & c & """" & cuerpo, Nothing)
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If conexion IsNot Nothing Then conexion.Dispose()
        End Sub
    End Class

    ''' <summary>An error that goes back to the client as a TDS error with its number.</summary>
    Public Class ErrorSql
        Inherits Exception
        Public ReadOnly Numero As Integer

        Public Sub New(ByVal numero As Integer, ByVal mensaje As String)
            MyBase.New(mensaje)
            Me.Numero = numero
        End Sub
    End Class

End Namespace
