' Gives the rest of the program its database access: SQL Server catalogs reached through
' connection strings built from My.Settings credentials, and local Access files read or written
' through the Jet OLE DB provider. Each query builds a new connection and command, then either
' fills a DataSet through a data adapter or runs ExecuteNonQuery, and the connection is closed
' again before the method returns. Most lookup functions sit on top of these helpers: they read
' the first row of the first table and turn an empty result into a sentinel such as 0, "0", "NO",
' "Nulo", "NULO", "NOFICHERO" or a single space. Holiday checks combine the FASISFESTIVOS table,
' the day of the week and per-partido counts from FPARTIDO, and idexp produces order numbers per
' delegation. Apart from BaseDatos, the only instance state is the pair of public fields, of which
' nombre writes nombredeleg.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class connabog


    Private mBaseDatos As String
    Public Property BaseDatos() As String
        Get
            Return mBaseDatos
        End Get
        Set(ByVal value As String)
            mBaseDatos = value
        End Set
    End Property
    ''' <summary>
    ''' Written by nombre, which also returns it. When nombre gets a name it does not recognise, the
    ''' field keeps whatever an earlier call on the same instance stored.
    ''' </summary>
    Public nombredeleg As String
    Public codigodeleg As Integer


    ''' <summary>
    ''' Connection string for the CAbogados catalog, used by CreateDataSet, ExecSql and most
    ''' lookups. User and password are read from My.Settings on every call, so a changed setting
    ''' takes effect on the next query.
    ''' </summary>
    Public Function StrConexion() As String
        Try
            Dim strcon As String
            strcon = "Data Source=db2.example;Initial Catalog=CAbogados;Persist Security Info=True;User ID=" & My.Settings.UsuarioBD
            strcon = strcon & "; password=" & My.Settings.ClaveBD

            Return strcon
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Uses the same server and catalog as StrConexion, with a 60-second connect timeout and an
    ''' extra providerName key appended after the password.
    ''' </summary>
    Public Function stroledb() As String
        Try
            Dim strcon As String
            strcon = "Data Source=db2.example;Initial Catalog=CABOGADOS;Persist Security Info=True;Connect Timeout=60"
            strcon = strcon & ";user id=" & My.Settings.UsuarioBD & "; password=" & My.Settings.ClaveBD & " ;providerName=System.Data.SqlClient"


            Return strcon
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Runs pQuery unchanged through CreateDataSet on the CAbogados connection.
    ''' </summary>
    Public Function ConsultaBD(ByVal pQuery As String) As DataSet
        Try
            Return CreateDataSet(pQuery)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs strSQL as given, with no parameters, on a new CAbogados connection. Fill opens the
    ''' closed connection and closes it again when done. Each result set becomes one table, and
    ''' callers read Tables(0). The command timeout of 3600 seconds is one hour.
    ''' </summary>
    Public Function CreateDataSet(ByVal strSQL As String) As DataSet
        Try
            Dim cnn As New SqlConnection(StrConexion())
            Dim cmd As New SqlCommand(strSQL, cnn)
            cmd.CommandTimeout = 3600
            Dim da As New SqlDataAdapter(cmd)
            Dim ds As New DataSet
            da.Fill(ds)
            Return ds

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Parameterized counterpart of CreateDataSet. The caller passes the connection string, so the
    ''' same routine serves both the CAbogados and the EXPJGDELEG catalogs. Each SqlParameter
    ''' becomes owned by this command's collection, so the same instance cannot be added to a second
    ''' command.
    ''' </summary>
    Private Function CreateDataSetParams(ByVal strSQL As String, ByVal conexion As String, ByVal ParamArray parametros() As SqlParameter) As DataSet
        Dim cnn As New SqlConnection(conexion)
        Dim cmd As New SqlCommand(strSQL, cnn)
        cmd.CommandTimeout = 3600
        For Each parametro As SqlParameter In parametros
            ' A parameter whose Value is Nothing is sent as an empty string. The server therefore
            ' always receives it, and a missing argument matches '' rather than NULL.
            If parametro.Value Is Nothing Then parametro.Value = ""
            cmd.Parameters.Add(parametro)
        Next
        Dim da As New SqlDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows on the CAbogados catalog. ExecuteNonQuery needs an
    ''' open connection, so it is opened here, and Finally closes it even when the statement fails.
    ''' </summary>
    Public Sub ExecSql(ByVal aSql As String)
        Dim cnn As New SqlConnection(StrConexion())
        Dim cmd As New SqlCommand(aSql, cnn)
        cmd.CommandTimeout = 3600
        cnn.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            cnn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same open-execute-close sequence as ExecSql, but on a connection the caller
    ''' chooses. Parameters follow the same rule of turning Nothing into an empty string.
    ''' </summary>
    Private Sub ExecSqlParams(ByVal aSql As String, ByVal conexion As String, ByVal ParamArray parametros() As SqlParameter)
        Dim cnn As New SqlConnection(conexion)
        Dim cmd As New SqlCommand(aSql, cnn)
        cmd.CommandTimeout = 3600
        For Each parametro As SqlParameter In parametros
            If parametro.Value Is Nothing Then parametro.Value = ""
            cmd.Parameters.Add(parametro)
        Next
        cnn.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            cnn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns POB_DES for the row whose POB_COD equals cpobla, or a single space when no row
    ''' matches. The query runs on a fresh connabog instance, so it reads none of the caller's
    ''' fields.
    ''' </summary>
    Public Function pobla(ByVal cpobla As String) As String
        Try

            Dim strsql As String
            strsql = "SELECT POB_COD, POB_DES "
            strsql = strsql & "FROM FMPPOB where pob_cod =@cpobla"

            Dim valor As String
            Dim objdatos As New connabog()
            Dim ds As DataSet
            ds = objdatos.CreateDataSetParams(strsql, objdatos.StrConexion(), New SqlParameter("@cpobla", cpobla))
            If ds.Tables(0).Rows.Count = 0 Then
                valor = " "
            Else
                ' Item returns Object, and assigning it to a String converts it. A NULL
                ' description therefore throws InvalidCastException instead of giving an empty
                ' string.
                valor = ds.Tables(0).Rows(0).Item("POB_DES")
            End If

            Return valor

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Runs strSQL without parameters against a fixed local Access file through the Jet 4.0 OLE DB
    ''' provider and returns every result table.
    ''' </summary>
    Public Function FFICHA(ByVal strSQL As String) As DataSet
        Try
            Dim constring As String
            constring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=c:\Cabogadosnet\web\web.mdb;Persist Security Info=False"
            Dim cnn As New OleDbConnection(constring)
            Dim cmd As New OleDbCommand(strSQL, cnn)
            cmd.CommandTimeout = 3600
            Dim da As New OleDbDataAdapter(cmd)
            Dim ds As New DataSet
            da.Fill(ds)
            Return ds

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Maps a delegation code to its display name. For example, "9" gives "Algeciras", and both "5"
    ''' and "05" give "Sanlucar". Each If is tested on its own, but the codes are distinct, so at
    ''' most one matches. An unknown code such as "7" returns an empty string.
    ''' </summary>
    Public Function codigo(ByVal usuari As String) As String
        Dim valor As String
        Dim retur As String
        retur = ""
        If usuari = "5" Or usuari = "05" Then
            retur = "Sanlucar"
            valor = "5"
        End If
        If usuari = "14" Then
            retur = "La Linea"
            valor = "14"
        End If

        If usuari = "2" Then
            retur = "CHICLANA"
            valor = "2"
        End If
        If usuari = "3" Then
            retur = "Pto. Sta. Maria"
            valor = "3"
        End If
        If usuari = "9" Then
            retur = "Algeciras"
            valor = "9"
        End If
        If usuari = "6" Then
            retur = "San Fernando"
            valor = "6"
        End If
        If usuari = "10" Then
            retur = "Pto Real"
            valor = "10"
        End If
        If usuari = "1" Then
            retur = "Arcos"
            valor = "1"
        End If
        If usuari = "11" Then
            retur = "Ubrique"
            valor = "11"
        End If
        If usuari = "4" Then
            retur = "Rota"
            valor = "4"
        End If
        If usuari = "12" Then
            retur = "BARBATE"
            valor = "12"
        End If
        If usuari = "0" Then
            retur = "CADIZ"
            valor = "0"
        End If
        ' The result is the name held in retur. The code that the branches above stored in valor
        ' is overwritten here.
        valor = retur

        Return valor

    End Function
    ''' <summary>
    ''' Reverse of codigo: takes a delegation name, stores its normalised form in nombredeleg and
    ''' returns that field. Only the spellings tested here are accepted. For example, "Puerto Real"
    ''' gives "Pto Real" and "Pto Sta Maria" gives "Pto. Sta. Maria". An unmatched name leaves
    ''' nombredeleg unchanged, so a fresh instance returns Nothing and a reused one returns the
    ''' previous name.
    ''' </summary>
    Public Function nombre(ByVal usuari As String) As String
        Dim valor As String


        If usuari = "Sanlucar" Then
            nombredeleg = "Sanlucar"
            valor = "5"
        End If
        If usuari = "La Linea" Then
            nombredeleg = "La Linea"
            valor = "14"
        End If

        If usuari = "Chiclana" Then
            nombredeleg = "CHICLANA"

            valor = "2"
        End If
        If usuari = "Pto Sta Maria" Then
            nombredeleg = "Pto. Sta. Maria"
            valor = "3"
        End If
        If usuari = "Algeciras" Then
            nombredeleg = "Algeciras"
            valor = "9"
        End If
        If usuari = "San Fernando" Then
            nombredeleg = "San Fernando"
            valor = "6"
        End If
        If usuari = "Puerto Real" Then
            nombredeleg = "Pto Real"
            valor = "10"
        End If
        If usuari = "Arcos" Then
            nombredeleg = "Arcos"
            valor = "1"
        End If
        If usuari = "Ubrique" Then
            nombredeleg = "Ubrique"
            valor = "11"
        End If


        If usuari = "BARBATE" Then
            nombredeleg = "BARBATE"
            valor = "12"
        End If
        If usuari = "Rota" Then
            nombredeleg = "Rota"
            valor = "4"
        End If

        Return nombredeleg


    End Function
    ''' <summary>
    ''' Returns a per-partido count from FPARTIDO, chosen by the kind of day. Holidays listed in
    ''' FASISFESTIVOS for that partido, and weekends, get NFEST's numeroguardom; any other day gets
    ''' NLAB's numeroguar. An unknown partido gives 0 either way, because both lookups return 0 when
    ''' FPARTIDO has no row.
    ''' </summary>
    Public Function FECHAFES(ByVal fecha As Date, ByVal partido As String) As Integer
        Dim fechaok As Date
        Dim dia As Integer
        Dim valor As String

        ' The time of day is dropped. The date goes to the server as a parameter, so no culture's
        ' text form of it is involved.
        fechaok = fecha.Date

        Dim strsql As String
        strsql = "SELECT * FROM FASISFESTIVOS where partido =@partido and fecha=@fecha"

        Dim dss As DataSet
        Dim dias As Integer

        ' NFEST is queried before the holiday check on every call, even when the working-day count
        ' is the one returned.
        dias = NFEST(partido)

        dss = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@partido", partido), New SqlParameter("@fecha", fechaok))
        If dss.Tables(0).Rows.Count = 0 Then
            ' With Sunday as the first day, Weekday gives 1 for Sunday and 7 for Saturday. So a
            ' Saturday that is missing from FASISFESTIVOS still returns the NFEST value.
            dia = Weekday(fechaok, FirstDayOfWeek.Sunday)
            If dia = 1 Or dia = 7 Then
                valor = dias
            Else
                valor = NLAB(partido)
            End If
        Else
            valor = dias
        End If
        ' valor is a String holding a number, and CInt turns it back into the Integer result.
        Return CInt(valor)
    End Function
    ''' <summary>
    ''' Makes the same decision as FECHAFES without the counts. It returns "OK" for a listed
    ''' holiday, a Saturday or a Sunday, and "NO" for any other day.
    ''' </summary>
    Public Function FECHAFESok(ByVal fecha As Date, ByVal partido As String) As String
        Dim fechaok As Date
        Dim dia As Integer
        Dim valor As String

        fechaok = fecha.Date

        Dim strsql As String
        strsql = "SELECT * FROM FASISFESTIVOS where partido =@partido and fecha=@fecha"

        Dim dss As DataSet

        dss = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@partido", partido), New SqlParameter("@fecha", fechaok))
        If dss.Tables(0).Rows.Count = 0 Then
            ' Provisional value only; the weekday test below always replaces it.
            valor = "NO"
            dia = Weekday(fechaok, FirstDayOfWeek.Sunday)
            If dia = 1 Or dia = 7 Then
                valor = "OK"
            Else
                valor = "NO"
            End If
        Else
            valor = "OK"
        End If

        Return valor
    End Function

    ''' <summary>
    ''' Reads numeroguardom from the FPARTIDO row whose codigo equals partido, or returns 0 when
    ''' there is no such row. FECHAFES uses it for holidays and weekends. A NULL in that column
    ''' fails the conversion to Integer.
    ''' </summary>
    Public Function NFEST(ByVal partido As String) As Integer
        Dim valor As Integer

        Dim strsql As String
        strsql = "SELECT * FROM FPARTIDO where codigo =@partido"

        Dim ds As DataSet

        ds = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@partido", partido))
        If ds.Tables(0).Rows.Count = 0 Then
            valor = 0

        Else
            valor = ds.Tables(0).Rows(0).Item("numeroguardom")
        End If
        Return valor

    End Function
    ''' <summary>
    ''' Returns the claveunica of the fasigna row whose numero matches. The row is read from the
    ''' cabogados3 catalog by its three-part name over the CAbogados connection, and numero is
    ''' written into the SQL text. A missing row, or a value that cannot become an Integer, is
    ''' caught and gives 0. Errors from the query itself are not caught.
    ''' </summary>
    Public Function imprimir(ByVal numero As Integer) As Integer
        Dim strsql As String
        Dim valor As Integer

        strsql = "Select claveunica from cabogados3.dbo.fasigna where numero=" & numero

        Dim ds As DataSet
        ds = CreateDataSet(strsql)
        Try
            valor = ds.Tables(0).Rows(0).Item(0)
        Catch ex As Exception
            valor = 0
        End Try
        Return valor
    End Function
    ''' <summary>
    ''' Works like NFEST but reads numeroguar, which is the value FECHAFES returns for ordinary
    ''' weekdays.
    ''' </summary>
    Public Function NLAB(ByVal partido As String) As Integer
        Dim valor As Integer

        Dim strsql As String
        strsql = "SELECT * FROM FPARTIDO where codigo =@partido"

        Dim ds As DataSet

        ds = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@partido", partido))
        If ds.Tables(0).Rows.Count = 0 Then
            valor = 0

        Else
            valor = ds.Tables(0).Rows(0).Item("numeroguar")
        End If
        Return valor

    End Function

    ''' <summary>
    ''' Returns the fichero column of the first recibos row for a year and trimestre, read from a
    ''' fixed local Access file. It returns "NOFICHERO" when there is no such row. ToString turns a
    ''' NULL fichero into an empty string.
    ''' </summary>
    Public Function fichero(ByVal anio As String, ByVal seme As String) As String
        Dim constring As String
        constring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=c:\datos\recibos.mdb;Persist Security Info=False"
        Dim cnn As New OleDbConnection(constring)
        Dim consulta As String
        ' OLE DB binds ? markers by position, not by name. The parameters must therefore be added
        ' in this order: year first, then trimestre.
        consulta = "Select * from recibos where anio=? and TRIMESTRE=?"
        Dim cmd As New OleDbCommand(consulta, cnn)
        cmd.CommandTimeout = 3600
        ' If(anio, "") replaces Nothing with an empty string, so the parameter always has a value.
        cmd.Parameters.Add(New OleDbParameter("@anio", If(anio, "")))
        cmd.Parameters.Add(New OleDbParameter("@trimestre", If(seme, "")))
        Dim da As New OleDbDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds)

        If ds.Tables(0).Rows.Count = 0 Then
            Return "NOFICHERO"

        Else
            Return ds.Tables(0).Rows(0).Item("fichero").ToString
        End If
    End Function

    ''' <summary>
    ''' Returns DELEGACION for the DELEGACIONESDNI row whose dni equals id, read from the CAbogados
    ''' catalog. There is no check for an empty result, so an unknown dni raises
    ''' IndexOutOfRangeException from Rows(0).
    ''' </summary>
    Public Function buscardeleg(ByVal id As String) As String
        Dim strsql As String
        Dim ds As DataSet
        Dim strdeleg As String

        strsql = "Select id,dni, nombre,DELEGACION from DELEGACIONESDNI where dni=@dni"


        ds = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@dni", id))
        strdeleg = ds.Tables(0).Rows(0).Item("DELEGACION")
        Return strdeleg


    End Function
    ''' <summary>
    ''' Runs the same DELEGACIONESDNI lookup as buscardeleg, but on the EXPJGDELEG catalog through
    ''' conexDeleg. It returns "Nulo" when the dni has no row.
    ''' </summary>
    Public Function acceso(ByVal dni As String) As String


        Dim strsql As String
        Dim ds As New DataSet

        strsql = "Select delegacion from delegacionesdni where dni=@dni"

        ds = CreateDataSetParams(strsql, conexDeleg(), New SqlParameter("@dni", dni))

        If ds.Tables(0).Rows.Count > 0 Then

            Return ds.Tables(0).Rows(0).Item(0)
        Else
            Return "Nulo"
        End If

    End Function
    ''' <summary>
    ''' Returns the fichero name from Frecibosn for one colegiado, trimestre and year, or "Nulo".
    ''' The Try covers only the reading of the result. A NULL fichero therefore also gives "Nulo",
    ''' while a failing query still throws.
    ''' </summary>
    Public Function buscarpdf(ByVal colegiado As String, ByVal trime As String, ByVal ani As String) As String

        Dim strsql As String
        Dim ds As New DataSet
        strsql = "select fichero from Frecibosn where colegiado=@colegiado and trimestre=@trimestre and anio=@anio"
        ds = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@colegiado", colegiado), New SqlParameter("@trimestre", trime), New SqlParameter("@anio", ani))
        Try
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0).Item(0)
            Else
                Return "Nulo"
            End If
        Catch ex As Exception
            Return "Nulo"
        End Try

    End Function

    ''' <summary>
    ''' Connection string for the EXPJGDELEG catalog, using the same server and credentials as
    ''' StrConexion. It is used by acceso, idexp, verificar, buscardomi and the Deleg helpers.
    ''' </summary>
    Public Function conexDeleg() As String
        Try
            Dim strcon As String
            strcon = "Data Source=db2.example;Initial Catalog=EXPJGDELEG;Persist Security Info=True;User ID=" & My.Settings.UsuarioBD
            strcon = strcon & "; password=" & My.Settings.ClaveBD

            Return strcon
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as CreateDataSet, but on the EXPJGDELEG catalog.
    ''' </summary>
    Public Function CreateDataSetDeleg(ByVal strSQL As String) As DataSet
        Try
            Dim cnn As New SqlConnection(conexDeleg())
            Dim cmd As New SqlCommand(strSQL, cnn)
            cmd.CommandTimeout = 3600
            Dim da As New SqlDataAdapter(cmd)
            Dim ds As New DataSet
            da.Fill(ds)
            Return ds

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as ExecSql, but on the EXPJGDELEG catalog.
    ''' </summary>
    Public Sub ExecSqlDeleg(ByVal aSql As String)
        Dim cnn As New SqlConnection(conexDeleg())
        Dim cmd As New SqlCommand(aSql, cnn)
        cmd.CommandTimeout = 3600
        cnn.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            cnn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the next order number for delegation deleg, as text. "EXP" advances the stored
    ''' ordenexp counter and returns its new value. "LIS" reads ordenlistado and returns it plus
    ''' one, storing nothing. torden must be one of these two values, because any other leaves sql
    ''' empty.
    ''' </summary>
    Public Function idexp(ByVal deleg As String, ByVal torden As String) As String
        Dim sql As String
        Dim ds As New DataSet

        sql = ""
        If torden = "EXP" Then
            ' One statement increments the counter and gives back its previous value, so two
            ' requests at the same time never get the same number.
            sql = "update Tpetic SET ordenexp = ordenexp + 1 OUTPUT inserted.ordenexp - 1 where delegacion=@deleg"
        End If

        If torden = "LIS" Then
            sql = "select ordenlistado from Tpetic where delegacion=@deleg"
        End If

        ' The UPDATE runs through the data adapter, which returns the OUTPUT row as an ordinary
        ' result table.
        ds = CreateDataSetParams(sql, conexDeleg(), New SqlParameter("@deleg", deleg))
        Dim numor As Integer
        ' A NULL or non-numeric value is caught and counted as 0. The same happens when no Tpetic
        ' row matches, so the result is then "1".
        Try
            If ds.Tables(0).Rows.Count > 0 Then

                numor = ds.Tables(0).Rows(0).Item(0)
            End If
        Catch ex As Exception
            numor = 0
        End Try
        ' Adds back the one that OUTPUT subtracted. For example, a counter at 41 is updated to 42,
        ' OUTPUT gives 41, and 42 is returned. For "LIS", an ordenlistado of 7 gives 8.
        numor = numor + 1

        Return numor
    End Function
    ''' <summary>
    ''' Returns "SI" when the fasigna row with this claveunica has an empty or NULL NUMEROPROC. It
    ''' returns "NO" when that column has a value or when no such row exists.
    ''' </summary>
    Public Function procedimie(ByVal numero As Integer) As String
        Dim strsql As String


        strsql = "Select NUMEROPROC from cabogados3.dbo.fasigna where claveunica=" & numero & " AND (NUMEROPROC='' Or NUMEROPROC is Null)"

        Dim ds As DataSet
        ds = CreateDataSet(strsql)
        Try
            If ds.Tables(0).Rows.Count > 0 Then
                Return "SI"
            Else
                Return "NO"
            End If
        Catch ex As Exception
            Return "NO"
        End Try
    End Function

    ''' <summary>
    ''' Checks that nif ends with the letter that Calcular_NIF derives from the characters before
    ''' it, comparing in upper case. For example, "12345678z" becomes "12345678Z"; its body
    ''' "12345678" yields "12345678Z" again, so the result is True. A body shorter than seven
    ''' characters, or one that is not numeric, gives False.
    ''' </summary>
    Public Function Validar_NIF(ByVal nif As String) As Boolean
        nif = UCase(nif)
        Dim DNI As String
        ' An empty nif has no check letter to drop and is not valid.
        If Len(nif) = 0 Then Return False
        ' Drops the last character, taken as the check letter.
        DNI = Mid(nif, 1, Len(nif) - 1)
        If Len(DNI) >= 7 And IsNumeric(DNI) = True Then
            DNI = Calcular_NIF(DNI, False)
        Else
            Return False
        End If
        If nif = DNI Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Finds a letter from the number's remainder modulo 23, using the table below. With
    ''' retornoLetra set it returns the letter alone; otherwise it appends the letter to dni. For
    ''' "12345678": 12345678 = 23 × 536768 + 14, and remainder 14 selects "Z", giving "12345678Z".
    ''' Empty input, input shorter than seven characters and non-numeric input all return an empty
    ''' string.
    ''' </summary>
    Public Function Calcular_NIF(ByVal dni As String, ByVal retornoLetra As Boolean) As String
        Dim letra As String = ""
        If dni = "" Then
            Return ""
        ElseIf Len(dni) < 7 Then
            Return ""
        ElseIf IsNumeric(dni) = False Then
            Return ""
        End If
        ' Val reads dni as a number. For a whole number, the remainder lies between 0 and 22, and
        ' each value has its own case.
        Select Case CInt(Val(dni) Mod 23)
            Case 0
                letra = "T"
            Case 1
                letra = "R"
            Case 2
                letra = "W"
            Case 3
                letra = "A"
            Case 4
                letra = "G"
            Case 5
                letra = "M"
            Case 6
                letra = "Y"
            Case 7
                letra = "F"
            Case 8
                letra = "P"
            Case 9
                letra = "D"
            Case 10
                letra = "X"
            Case 11
                letra = "B"
            Case 12
                letra = "N"
            Case 13
                letra = "J"
            Case 14
                letra = "Z"
            Case 15
                letra = "S"
            Case 16
                letra = "Q"
            Case 17
                letra = "V"
            Case 18
                letra = "H"
            Case 19
                letra = "L"
            Case 20
                letra = "C"
            Case 21
                letra = "K"
            Case 22
                letra = "E"
        End Select
        If retornoLetra = True Then
            Return letra
        Else
            Return dni & letra
        End If
    End Function
    ''' <summary>
    ''' Returns the claveunica of the latest assignment for a defended person's NIF whose situation
    ''' date falls within the last nine months, or 0. Rows are ordered by fecha descending, and only
    ''' the first one is examined. If its SITUACION is one of the codes listed below the result is
    ''' 0; otherwise it is that row's clave. No matching row also gives 0.
    ''' </summary>
    Public Function buscar(ByVal dni As String) As Integer
        Dim hoy As Date
        Dim hoy9 As Date
        Dim strsql As String
        ' The cutoff is nine calendar months before now, truncated to midnight. The filter keeps
        ' only dates strictly after it.
        hoy = DateAdd(DateInterval.Month, -9, DateTime.Now)
        hoy9 = hoy.Date

        strsql = "SELECT cabogados3.dbo.FASIGNA.CLAVEUNICA as clave,cabogados3.dbo.FASIGNA.REGISTRO as nie, cabogados3.dbo.FASIGNA.FECHASITUACION, cabogados3.dbo.FASIGNA.SITUACION as SITUACION"

        ' FLISTAPEN in the cabogados catalog is joined on REGISTRO. Because it is a LEFT JOIN,
        ' assignments with no FLISTAPEN row are kept.
        strsql = strsql & " from  cabogados3.dbo.FASIGNA LEFT JOIN cabogados.dbo.FLISTAPEN ON cabogados3.dbo.FASIGNA.REGISTRO = cabogados.dbo.FLISTAPEN.REGISTRO where cabogados3.dbo.FASIGNA.defendidonif=@dni and cabogados3.dbo.FASIGNA.FECHASITUACION>@hoy9 and cabogados3.dbo.FASIGNA.SITUACION is not null " _
               & " order by fecha desc"

        Dim ds As DataSet

        ds = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@dni", dni), New SqlParameter("@hoy9", hoy9))

        If ds.Tables(0).Rows.Count > 0 Then

            Dim situacio As String
            situacio = ds.Tables(0).Rows(0).Item("SITUACION")
            ' Any of these situation codes makes the most recent assignment count as no match. The
            ' caller then receives 0 even though a row was found.
            If situacio = "A" Or situacio = "NO" Or situacio = "4" Or _
            situacio = "F" Or situacio = "41" Or situacio = "42" Or _
            situacio = "43" Or situacio = "44" Or _
            situacio = "45" Or situacio = "451" Or situacio = "47" Or _
            situacio = "95" Or situacio = "OTRO" Or situacio = "NIE" Or situacio = "P" Or situacio = "91" Or situacio = "99" Then
                Return 0
            Else
                Return ds.Tables(0).Rows(0).Item("clave")
            End If
        Else
            Return 0

        End If
    End Function
    ''' <summary>
    ''' Returns REGISTRO, aliased as nie, for the FASIGNA row with this claveunica, or the text "0"
    ''' when there is no such row.
    ''' </summary>
    Public Function buscarnie(ByVal clave As Integer) As String
        Dim strsql As String

        strsql = "SELECT cabogados3.dbo.FASIGNA.REGISTRO as nie  from  cabogados3.dbo.FASIGNA where cabogados3.dbo.FASIGNA.CLAVEUNICA=" & clave

        Dim ds As DataSet

        ds = CreateDataSet(strsql)

        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0).Item("nie")
        Else
            Return "0"
        End If
    End Function
    ''' <summary>
    ''' Returns the FTURNOSITUACION name that matches the situation code of the FASIGNA row with
    ''' this claveunica. TOP (10) caps the rows, and only the first one is read. The Integer 0
    ''' returned when nothing matches reaches the caller as the String "0".
    ''' </summary>
    Public Function buscarresol(ByVal clave As Integer) As String
        Dim strsql As String

        strsql = "SELECT TOP (10) cabogados3.dbo.FASIGNA.REGISTRO as nie,cabogados.dbo.FTURNOSITUACION.nombre as texto " _
                & " from  cabogados3.dbo.FASIGNA INNER JOIN cabogados.dbo.FTURNOSITUACION ON cabogados3.dbo.FASIGNA.SITUACION = cabogados.dbo.FTURNOSITUACION.CODIGO" _
                & " where cabogados3.dbo.FASIGNA.claveunica=" & clave

        Dim ds As DataSet

        ds = CreateDataSet(strsql)

        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0).Item("texto")
        Else
            Return 0

        End If
    End Function

    ''' <summary>
    ''' Returns "SI" or "NO" according to whether idpeticioninfoAAPP is longer than one character in
    ''' the peticionesdeleg rows for one idexp. Each row overwrites resp, so only the last row in
    ''' result order decides. No rows gives an empty string, and any error gives "NO". With no As
    ''' clause, the function returns Object.
    ''' </summary>
    Public Function verificar(ByVal ref As String)
        Dim resp As String
        resp = ""
        Dim ds As New DataSet
        Try
            Dim sqldeleg As String

            sqldeleg = "Select id,idexp,idpeticioninfoAAPP,tiposolic,defendidonif from peticionesdeleg where idexp=@idexp"

            ds = CreateDataSetParams(sqldeleg, conexDeleg(), New SqlParameter("@idexp", ref))
            If ds.Tables(0).Rows.Count > 0 Then
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    If Len(ds.Tables(0).Rows(i).Item("idpeticioninfoAAPP")) > 1 Then
                        resp = "SI"
                    Else
                        resp = "NO"
                    End If
                Next
            End If
        Catch ex As Exception
            resp = "NO"
        End Try


        Return resp
    End Function
    ''' <summary>
    ''' Returns the DEFENDIDODOMI text from the peticionesdeleg rows for idexp. Each row overwrites
    ''' resp, so the last row decides, and a value of one character or less gives "NO". No rows, or
    ''' any error, gives an empty string.
    ''' </summary>
    Public Function buscardomi(ByVal idexp As String) As String

        Dim ds As New DataSet
        Dim resp As String
        resp = ""

        Dim respno As String
        respno = ""
        Try
            Dim sqldeleg As String

            sqldeleg = "Select id,idexp,DEFENDIDODOMI from peticionesdeleg where idexp=@idexp"

            ds = CreateDataSetParams(sqldeleg, conexDeleg(), New SqlParameter("@idexp", idexp))
            If ds.Tables(0).Rows.Count > 0 Then
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    If Len(ds.Tables(0).Rows(i).Item("DEFENDIDODOMI")) > 1 Then
                        resp = ds.Tables(0).Rows(i).Item("DEFENDIDODOMI")
                    Else
                        resp = "NO"
                    End If
                Next
            End If
        Catch ex As Exception
            resp = respno
        End Try


        Return resp
    End Function

    ''' <summary>
    ''' Performs two lookups. First it reads the SITUACION of the FASIGNA row with this claveunica.
    ''' Then it reads the documentobeneficiario that Fturnodocu lists for that situation. If either
    ''' lookup finds nothing, the result is "NO".
    ''' </summary>
    Public Function ficheroimprimir(ByVal clave As Integer) As String
        Dim strsql As String
        Dim situa As String

        strsql = "SELECT situacion from cabogados3.dbo.FASIGNA where cabogados3.dbo.FASIGNA.CLAVEUNICA=" & clave

        Dim ds As DataSet

        ds = CreateDataSet(strsql)
        Dim archivo As String
        If ds.Tables(0).Rows.Count > 0 Then

            situa = ds.Tables(0).Rows(0).Item(0)

            strsql = "Select documentobeneficiario from Fturnodocu where situacion='" & situa & "'"
            ds = CreateDataSet(strsql)

            If ds.Tables(0).Rows.Count > 0 Then
                archivo = ds.Tables(0).Rows(0).Item(0)
            Else
                archivo = "NO"
            End If
        Else
            archivo = "NO"
        End If
        Return archivo
    End Function
    ''' <summary>
    ''' Connection string for the SENDFABOGADO catalog on a different server. It uses the same user,
    ''' but the password comes from ClaveBDSend.
    ''' </summary>
    Public Function conexsend() As String
        Try
            Dim strcon As String
            strcon = "Data Source=db1.example;Initial Catalog=SENDFABOGADO;Persist Security Info=True;User ID=" & My.Settings.UsuarioBD
            strcon = strcon & "; password=" & My.Settings.ClaveBDSend


            Return strcon
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as CreateDataSet, but on the SENDFABOGADO catalog.
    ''' </summary>
    Public Function CreateDataSetsend(ByVal strSQL As String) As DataSet
        Try
            Dim cnn As New SqlConnection(conexsend())
            Dim cmd As New SqlCommand(strSQL, cnn)
            cmd.CommandTimeout = 3600
            Dim da As New SqlDataAdapter(cmd)
            Dim ds As New DataSet
            da.Fill(ds)
            Return ds

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as ExecSql, but on the SENDFABOGADO catalog.
    ''' </summary>
    Public Sub ExecSqlsned(ByVal aSql As String)
        Dim cnn As New SqlConnection(conexsend())
        Dim cmd As New SqlCommand(aSql, cnn)
        cmd.CommandTimeout = 3600
        cnn.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            cnn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first name, both surnames, EJERCIENTE, MOTIVOBAJA and email of the fabogado row
    ''' with this codigo, in that order and joined by commas. It returns "NULO" when there is no
    ''' such row.
    ''' </summary>
    Public Function buscarncoleg(ByVal codigo As Integer) As String


        Dim strsql As String

        strsql = "Select nombre1,ape1,ape2,EJERCIENTE,MOTIVOBAJA,email from cabogados.dbo.fabogado where codigo=" & codigo


        Dim ds As DataSet

        ds = CreateDataSet(strsql)

        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0).Item(0) & "," & ds.Tables(0).Rows(0).Item(1) & "," & ds.Tables(0).Rows(0).Item(2) & "," & ds.Tables(0).Rows(0).Item(3) & "," & ds.Tables(0).Rows(0).Item(4) & "," & ds.Tables(0).Rows(0).Item(5)

        Else
            Return "NULO"
        End If
    End Function
    ''' <summary>
    ''' Logs a message in the comunicaciones table of a local Access file and returns "OK". If the
    ''' full insert fails for any reason, a row holding only the colegiado is written instead. Only
    ''' a failure of that second insert reaches the caller.
    ''' </summary>
    Public Function guardasms(ByVal telefono As String, ByVal colegiado As Integer, ByVal resultado As String, ByVal idsolicitud As String, ByVal texto As String) As String

        Dim strsql As String
        strsql = "insert into comunicaciones (numero, colegiado, respuesta, idsolicitud, fecha, texto)"
        ' The ? markers take telefono, resultado, idsolicitud, the current time and texto in that
        ' order. colegiado is written into the text.
        strsql = strsql & " values(?," & colegiado & ",?,?,?,?)"

        Try
            ' The date parameter is typed as OleDbType.Date explicitly, so the Jet provider stores
            ' the current time as a date value.
            ExecSqlcomuParams(strsql, New OleDbParameter("@numero", telefono), New OleDbParameter("@respuesta", resultado), New OleDbParameter("@idsolicitud", idsolicitud), New OleDbParameter("@fecha", OleDbType.Date) With {.Value = Date.Now}, New OleDbParameter("@texto", texto))
        Catch ex As Exception
            strsql = "insert into comunicaciones (Colegiado) values(" & colegiado & ")"
            ExecSqlcomu(strsql)
        End Try
        Return "OK"
    End Function


    ''' <summary>
    ''' Runs a statement on the comunicaciones Access file. After success, Close is called again in
    ''' Finally; closing a connection that is already closed has no effect.
    ''' </summary>
    Public Sub ExecSqlcomu(ByVal aSql As String)
        Dim cnn As New OleDbConnection(conexcimunica())
        Dim cmd As New OleDbCommand(aSql, cnn)
        cmd.CommandTimeout = 3600
        cnn.Open()
        Try
            cmd.ExecuteNonQuery()
            cnn.Close()
        Finally
            cnn.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Parameterized form of ExecSqlcomu. Parameters bind by position to the ? markers, so they
    ''' must be passed in the same order as the markers. Values of Nothing are sent as empty
    ''' strings.
    ''' </summary>
    Private Sub ExecSqlcomuParams(ByVal aSql As String, ByVal ParamArray parametros() As OleDbParameter)
        Dim cnn As New OleDbConnection(conexcimunica())
        Dim cmd As New OleDbCommand(aSql, cnn)
        cmd.CommandTimeout = 3600
        For Each parametro As OleDbParameter In parametros
            If parametro.Value Is Nothing Then parametro.Value = ""
            cmd.Parameters.Add(parametro)
        Next
        cnn.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            cnn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Connection string for the local comunicaciones Access file, opened through the Jet 4.0
    ''' provider.
    ''' </summary>
    Public Function conexcimunica() As String
        Try
            Dim strcon As String
            strcon = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=c:\Cabogadosnet\bases\extras\comunicaciones.mdb;Persist Security Info=False"

            Return strcon
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the claveunica of the fasigna row whose registro equals nie. It returns 0 when there
    ''' is no such row or when the value cannot become an Integer.
    ''' </summary>
    Public Function claveunica(ByVal nie As String) As Integer
        Dim strsql As String

        strsql = "Select claveunica from cabogados3.dbo.fasigna where registro=@nie"

        Dim ds As DataSet
        ds = CreateDataSetParams(strsql, StrConexion(), New SqlParameter("@nie", nie))
        Try
            Return ds.Tables(0).Rows(0).Item(0)
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Adds a FSENDFILEREGISTRO row that ties file fichero to the TbAsigna record claveunica, with
    ''' TABLENAME, ARCHIVOWORD and PAGINA fixed. All arguments are sent as string parameters, so SQL
    ''' Server converts them if the columns have other types. Returns 0, which the String return
    ''' type turns into "0".
    ''' </summary>
    Public Function altasedfilereg(ByVal claveunica As String, ByVal fecha As String, ByVal user As String, ByVal computer As String, ByVal fichero As String) As String

        Dim strsql As String
        strsql = "INSERT INTO [dbo].[FSENDFILEREGISTRO]([TABLENAME],[TABLECLAVEUNICA],[FECHAHORA],[USERNAME],[COMPUTERNAME],[ARCHIVOWORD],[ARCHIVO],[PAGINA])"
        strsql = strsql & " VALUES ('TbAsigna',@claveunica,@fecha,@user,@computer,'REGISTRO',@fichero,'0')"

        ExecSqlParams(strsql, StrConexion(), New SqlParameter("@claveunica", claveunica), New SqlParameter("@fecha", fecha), New SqlParameter("@user", user), New SqlParameter("@computer", computer), New SqlParameter("@fichero", fichero))
        Return 0
    End Function
    ''' <summary>
    ''' Registers a PDF in the DOCUMENTOS table of the Vunica catalog. An es of "E" selects the name
    ''' RegistroEntradaFicha, and any other value selects RegistroSalidaFicha. claveunica and that
    ''' name are written into the SQL text, while the other values go as parameters. Returns "0".
    ''' </summary>
    Public Function altavunica(ByVal colegiado As String, ByVal pdf As String, ByVal fecha As String, ByVal claveunica As Integer, ByVal es As String) As String

        Dim texto As String
        texto = "RegistroEntradaFicha"
        If es = "E" Then
            texto = "RegistroEntradaFicha"
        Else
            texto = "RegistroSalidaFicha"
        End If
        Dim strsql As String
        strsql = " INSERT INTO  [Vunica].[dbo].[DOCUMENTOS]([COLEGIADO],[TABLACLAVEUNICA],[TABLANOMBRE],[PDF],[FECHA])"
        strsql = strsql & " VALUES (@colegiado," & claveunica & ",'" & texto & "',@pdf,@fecha)"

        ExecSqlParams(strsql, StrConexion(), New SqlParameter("@colegiado", colegiado), New SqlParameter("@pdf", pdf), New SqlParameter("@fecha", fecha))
        Return 0
    End Function
    ''' <summary>
    ''' Works like altavunica, but inserts into DOCUMENTOSPublico keyed by dni. It also fills Tipo
    ''' with the matching entry or exit description.
    ''' </summary>
    Public Function altavunicaPublic(ByVal dni As String, ByVal pdf As String, ByVal fecha As String, ByVal claveunica As Integer, ByVal es As String) As String

        Dim texto As String
        Dim texto2 As String
        texto = "RegistroEntradaFicha"
        texto2 = ""
        If es = "E" Then
            texto = "RegistroEntradaFicha"
            texto2 = "Alta en Registro Entrada"
        Else
            texto = "RegistroSalidaFicha"
            texto2 = "Alta en Registro Salida"
        End If
        Dim strsql As String
        strsql = "INSERT INTO [VUNICA].[dbo].[DOCUMENTOSPublico]([DNI],[TABLACLAVEUNICA],[TABLANOMBRE],[PDF],[Tipo],[FECHA]) VALUES ("
        strsql = strsql & "@dni," & claveunica & ",'" & texto & "',@pdf,'" & texto2 & "',@fecha)"

        ExecSqlParams(strsql, StrConexion(), New SqlParameter("@dni", dni), New SqlParameter("@pdf", pdf), New SqlParameter("@fecha", fecha))
        Return 0
    End Function
    ''' <summary>
    ''' Records a document for a colegiado in FABOGADOSDOCUMENTOS. ENTRADASALIDA is "E" when es is
    ''' "E", and "S" for any other value, including Nothing. Returns "0".
    ''' </summary>
    Public Function altaDocColegiado(ByVal colegiado As String, ByVal pdf As String, ByVal resumen As String, ByVal fechahora As String, ByVal es As String) As String

        Dim texto As String
        texto = "RegistroEntradaFicha"
        If es = "E" Then
            texto = "E"
        Else
            texto = "S"
        End If
        Dim strsql As String
        strsql = " INSERT INTO  [CAbogados].[dbo].[FABOGADOSDOCUMENTOS]([ABOGADO],[ENTRADASALIDA],[ARCHIVO],[RESUMEN],[FECHAHORA])"
        strsql = strsql & " VALUES (@colegiado,'" & texto & "',@pdf,@resumen,@fechahora)"

        ExecSqlParams(strsql, StrConexion(), New SqlParameter("@colegiado", colegiado), New SqlParameter("@pdf", pdf), New SqlParameter("@resumen", resumen), New SqlParameter("@fechahora", fechahora))
        Return 0
    End Function
    ''' <summary>
    ''' Connection string for the REGES catalog, using the same server and credentials as
    ''' StrConexion.
    ''' </summary>
    Public Function StrConexionReges() As String
        Try
            Dim strcon As String
            strcon = "Data Source=db2.example;Initial Catalog=REGES;Persist Security Info=True;User ID=" & My.Settings.UsuarioBD
            strcon = strcon & "; password=" & My.Settings.ClaveBD

            Return strcon
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
