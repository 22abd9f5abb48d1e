Imports System.Data.SqlClient
Imports ApiRes_2

''' <summary>The lookups and inserts on the office's databases, each on rows that it writes itself.</summary>
Public Class ConsultasTests

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test works through its own
    ''' connabog.
    ''' </summary>
    Private ReadOnly c As New connabog

    ''' <summary>
    ''' Dates are built as dd/MM/yyyy text, the form the INSERT statements below store; Dia(-10) is
    ''' the day ten days before today.
    ''' </summary>
    Private Shared Function Dia(ByVal dias As Integer) As String
        Return Format(Now.AddDays(dias), "dd/MM/yyyy")
    End Function

    <Fact>
    Public Sub Registro_da_numeros_consecutivos_y_registra_parametros()
        ' The counter row's key is the given name followed by the current year, so seeding it with
        ' 41 makes the next two calls return 42 and 43.
        Dim clave As String = "registroprueba" & Year(Now)
        c.ExecSql("INSERT INTO REGES.dbo.Parametros (clave, parametro, valor, tipovalor, bloqueado) VALUES ('" & clave & "', 'Prueba', '41', 'int', 0)")
        Dim r As New Registro
        Assert.Equal(42L, r.getNumeroRegistro("registroprueba"))
        Assert.Equal(43L, r.getNumeroRegistro("registroprueba"))
        ' After both calls the stored value is the last number given out and bloqueado is back to
        ' false, so the row is not left locked.
        Dim fila As DataRow = c.CreateDataSet("SELECT valor, bloqueado FROM REGES.dbo.Parametros WHERE clave = '" & clave & "'").Tables(0).Rows(0)
        Assert.Equal("43", fila("valor"))
        Assert.False(CBool(fila("bloqueado")))
        ' The first number of a year whose counter row does not exist yet.
        Assert.Equal(1L, r.getNumeroRegistro("registronuevo"))
        Assert.Equal(2L, r.getNumeroRegistro("registronuevo"))

        r.registraParametro("parametro_registrado", "Registrado", "7", "int", False)
        ' getParametro reads back, by its key, the value that registraParametro stored.
        Assert.Equal("7", CYROBEXProc.getParametro("parametro_registrado"))
    End Sub

    <Fact>
    Public Sub Usuarios_y_departamentos()
        c.ExecSql("INSERT INTO REGES.dbo.Oficina (codigo, descripcion) VALUES (7, 'Oficina Centro')")
        c.ExecSql("INSERT INTO REGES.dbo.departamentos (codigo, descripcion, GrupoDatos) VALUES (3, 'Turno de oficio', 'TURNO')")
        c.ExecSql("INSERT INTO REGES.dbo.usuarios (usuario, nombre, dni, seguridad, codigoOficina, codigoDepartamento) VALUES ('mgarcia', 'María García', '12345678Z', 1, 7, 3)")
        Dim p As New CYROBEXProc
        ' The result is the user's department code, a hyphen and the office code: department 3 and
        ' office 7 give "3-7".
        Assert.Equal("3-7", p.departamento("mgarcia"))
        Assert.Equal("Turno de oficio", p.nombdep("3"))
        Assert.Equal("TURNO", p.depgrupo("3"))
        Assert.Equal("NULO", p.nombdep("99"))
        Assert.Equal("NULO", p.depgrupo("99"))
        ' The lookup in upper case finds the user inserted as mgarcia, so letter case is ignored.
        Assert.Equal("12345678Z", p.dniusuario("MGARCIA"))
        Assert.Equal("NO", p.dniusuario("nadie"))
    End Sub

    <Fact>
    Public Sub Colegiados_encontrados_y_NULO()
        c.ExecSql("INSERT INTO fabogado (codigo, nombre, cif, nombre1, ape1, ape2, EJERCIENTE, MOTIVOBAJA, email) VALUES (1001, 'Ana López Ruiz', '11111111H', 'Ana', 'López', 'Ruiz', 'SI', '', 'ana@example.org')")
        Dim p As New CYROBEXProc
        Assert.Equal("Ana López Ruiz", p.buscarncolegiadonom(1001))
        Assert.Equal("11111111H", p.buscarncolegiadocif(1001))
        Assert.Equal("1001", p.buscarcifcolegiadoncoleg("11111111H"))
        ' nombre1, ape1, ape2, EJERCIENTE, MOTIVOBAJA and email are joined with commas; the empty
        ' MOTIVOBAJA leaves two commas side by side.
        Assert.Equal("Ana,López,Ruiz,SI,,ana@example.org", c.buscarncoleg(1001))
        ' Each lookup for a colegiado or CIF that is not there returns NULO instead of throwing.
        Assert.Equal("NULO", p.buscarncolegiadonom(9999))
        Assert.Equal("NULO", p.buscarncolegiadocif(9999))
        Assert.Equal("NULO", p.buscarcifcolegiadoncoleg("00000000T"))
        Assert.Equal("NULO", c.buscarncoleg(9999))
    End Sub

    <Fact>
    Public Sub Calendario_de_guardias_y_festivos()
        ' Partido P1 has 2 for ordinary days and 5 for its other days, the two counts the FECHAFES
        ' checks below choose between.
        c.ExecSql("INSERT INTO FPARTIDO (codigo, numeroguar, numeroguardom) VALUES ('P1', 2, 5)")
        c.ExecSql("INSERT INTO FASISFESTIVOS (partido, fecha) VALUES ('P1', '08/12/2026')")
        c.ExecSql("INSERT INTO FASISFESTIVOS (partido, fecha) VALUES ('P1', '25/12/2026')")
        Dim festivo As New Date(2026, 12, 8), sabado As New Date(2026, 12, 12, 17, 30, 0), laborable As New Date(2026, 12, 9)
        Assert.Equal(5, c.FECHAFES(festivo, "P1"))
        ' The Saturday, holding an afternoon time, gets the count of 5 although it has no
        ' FASISFESTIVOS row.
        Assert.Equal(5, c.FECHAFES(sabado, "P1"))
        Assert.Equal(2, c.FECHAFES(laborable, "P1"))
        Assert.Equal(0, c.FECHAFES(laborable, "ZZ"))
        Assert.Equal("OK", c.FECHAFESok(festivo, "P1"))
        Assert.Equal("OK", c.FECHAFESok(sabado, "P1"))
        Assert.Equal("NO", c.FECHAFESok(laborable, "P1"))
        ' Its day number is above 12, so a day/month swap in the stored date text could not match
        ' it; the checks under Entorno.EnIngles must still find this holiday.
        Dim navidad As New Date(2026, 12, 25)
        Assert.Equal(5, Entorno.EnIngles(Function() c.FECHAFES(navidad, "P1")))
        Assert.Equal("OK", Entorno.EnIngles(Function() c.FECHAFESok(navidad, "P1")))
    End Sub

    <Fact>
    Public Sub Asignaciones_de_justicia_gratuita()
        c.ExecSql("INSERT INTO cabogados3.dbo.FASIGNA (CLAVEUNICA, numero, REGISTRO, SITUACION, FECHASITUACION, FECHA, defendidonif, NUMEROPROC) VALUES (501, 77, '2026000501', 'A', '" & Dia(-10) & "', '" & Dia(-10) & "', '22222222J', '')")
        c.ExecSql("INSERT INTO cabogados3.dbo.FASIGNA (CLAVEUNICA, numero, REGISTRO, SITUACION, FECHASITUACION, FECHA, defendidonif, NUMEROPROC) VALUES (502, 78, '2026000502', 'T', '" & Dia(-30) & "', '" & Dia(-30) & "', '22222222J', '')")
        c.ExecSql("INSERT INTO cabogados3.dbo.FASIGNA (CLAVEUNICA, numero, REGISTRO, SITUACION, FECHASITUACION, FECHA, defendidonif, NUMEROPROC) VALUES (503, 79, '2026000503', 'T', '" & Dia(-5) & "', '" & Dia(-5) & "', '33333333P', '123/2026')")
        c.ExecSql("INSERT INTO cabogados3.dbo.FASIGNA (CLAVEUNICA, numero, REGISTRO, SITUACION, FECHASITUACION, FECHA, defendidonif, NUMEROPROC) VALUES (504, 80, '2025000504', 'T', '" & Dia(-400) & "', '" & Dia(-1) & "', '55555555K', '')")
        c.ExecSql("INSERT INTO FTURNOSITUACION (CODIGO, nombre) VALUES ('A', 'Archivado')")
        c.ExecSql("INSERT INTO Fturnodocu (situacion, documentobeneficiario) VALUES ('A', 'archivo.doc')")

        ' Only 503, in situation T five days back, is found by NIF; 22222222J (latest row A, older
        ' row T thirty days back) and 55555555K (situation dated 400 days back, FECHA yesterday)
        ' both give 0.
        Assert.Equal(0, c.buscar("22222222J"))
        Assert.Equal(503, c.buscar("33333333P"))
        Assert.Equal(0, c.buscar("55555555K"))
        Assert.Equal(503, Entorno.EnIngles(Function() c.buscar("33333333P")))
        ' claveunica looks up by REGISTRO and imprimir by numero; both return the CLAVEUNICA, or 0
        ' when nothing matches.
        Assert.Equal(501, c.claveunica("2026000501"))
        Assert.Equal(0, c.claveunica("no existe"))
        Assert.Equal(501, c.imprimir(77))
        Assert.Equal(0, c.imprimir(9999))
        ' buscarnie and buscarresol return the text "0" for an unknown key; buscarresol turns
        ' situation A into its FTURNOSITUACION name.
        Assert.Equal("2026000501", c.buscarnie(501))
        Assert.Equal("0", c.buscarnie(9999))
        Assert.Equal("Archivado", c.buscarresol(501))
        Assert.Equal("0", c.buscarresol(9999))
        ' SI goes with an empty NUMEROPROC (501) and NO with a filled one (503).
        Assert.Equal("SI", c.procedimie(501))
        Assert.Equal("NO", c.procedimie(503))
        ' 503 is in situation T, which has no Fturnodocu row, so it gives NO just like a missing
        ' CLAVEUNICA.
        Assert.Equal("archivo.doc", c.ficheroimprimir(501))
        Assert.Equal("NO", c.ficheroimprimir(503))
        Assert.Equal("NO", c.ficheroimprimir(9999))
    End Sub

    <Fact>
    Public Sub Peticiones_de_delegacion()
        ' The same NIF gets delegation 3 in the delegation database and 9 in the main one, so the
        ' results show which database each method reads.
        c.ExecSqlDeleg("INSERT INTO delegacionesdni (dni, delegacion) VALUES ('44444444A', '3')")
        c.ExecSql("INSERT INTO DELEGACIONESDNI (dni, nombre, DELEGACION) VALUES ('44444444A', 'Luis Pérez', '9')")
        c.ExecSqlDeleg("INSERT INTO peticionesdeleg (idexp, idpeticioninfoAAPP, tiposolic, defendidonif, DEFENDIDODOMI) VALUES ('E1', 'AB12', 'JG', '44444444A', 'Calle Mayor 1')")
        c.ExecSqlDeleg("INSERT INTO peticionesdeleg (idexp, idpeticioninfoAAPP, tiposolic, defendidonif, DEFENDIDODOMI) VALUES ('E2', '', 'JG', '44444444A', '')")
        c.ExecSqlDeleg("INSERT INTO Tpetic (delegacion, ordenexp, ordenlistado) VALUES ('3', 10, 20)")
        c.ExecSqlDeleg("INSERT INTO Tpetic (delegacion, ordenexp, ordenlistado) VALUES ('9', 0, 40)")

        ' acceso reads the delegation database and answers Nulo for an unknown NIF; buscardeleg
        ' reads the main one and throws instead.
        Assert.Equal("3", c.acceso("44444444A"))
        Assert.Equal("Nulo", c.acceso("00000000T"))
        Assert.Equal("9", c.buscardeleg("44444444A"))
        Assert.ThrowsAny(Of Exception)(Function() c.buscardeleg("00000000T"))
        ' verificar answers SI when idpeticioninfoAAPP is filled, NO when it is empty and an empty
        ' string when the request does not exist.
        Assert.Equal("SI", c.verificar("E1"))
        Assert.Equal("NO", c.verificar("E2"))
        Assert.Equal("", c.verificar("E9"))
        Assert.Equal("Calle Mayor 1", c.buscardomi("E1"))
        Assert.Equal("NO", c.buscardomi("E2"))
        ' EXP adds one to ordenexp and stores it, 10 to 11 then 12, as the SELECT below confirms.
        Assert.Equal("11", c.idexp("3", "EXP"))
        Assert.Equal("12", c.idexp("3", "EXP"))
        ' LIS answers ordenlistado plus one without storing it, so both calls give 21.
        Assert.Equal("21", c.idexp("3", "LIS"))
        Assert.Equal("21", c.idexp("3", "LIS"))
        Assert.Equal(12, c.CreateDataSetDeleg("SELECT ordenexp FROM Tpetic WHERE delegacion = '3'").Tables(0).Rows(0)(0))
        ' Delegation 9 has ordenlistado 40, so LIS gives 41; its ordenexp of 0 is where the
        ' parallel calls start.
        Assert.Equal("41", c.idexp("9", "LIS"))
        ' Requests at the same time each get their own number.
        Dim numeros As List(Of String) = Enumerable.Range(1, 8).AsParallel().WithDegreeOfParallelism(8).Select(Function(i) New connabog().idexp("9", "EXP")).ToList()
        Assert.Equal(Enumerable.Range(1, 8).Select(Function(i) CStr(i)), numeros.OrderBy(Function(n) CInt(n)))
    End Sub

    <Fact>
    Public Sub Altas_en_los_registros_de_documentos()
        Dim fecha As String = New CYROBEXProc().fechaiso()
        ' The ISO text from fechaiso is passed as the date and read back below as the stored
        ' FECHAHORA.
        c.altasedfilereg("601", fecha, "usuario", "equipo", "expediente.pdf")
        ' E and S decide the TABLANOMBRE, RegistroEntradaFicha or RegistroSalidaFicha; ordering by
        ' TABLACLAVEUNICA, 5 then 6, fixes which comes first.
        c.altavunica("1002", "entrada.pdf", fecha, 5, "E")
        c.altavunica("1002", "salida.pdf", fecha, 6, "S")
        c.altavunicaPublic("66666666Q", "publico.pdf", fecha, 7, "S")
        c.altaDocColegiado("1002", "colegiado.pdf", "Escrito de prueba", fecha, "E")

        Dim fila As DataRow = c.CreateDataSet("SELECT TABLENAME, FECHAHORA, USERNAME, ARCHIVOWORD, ARCHIVO FROM FSENDFILEREGISTRO WHERE TABLECLAVEUNICA = 601").Tables(0).Rows(0)
        Assert.Equal("TbAsigna", fila("TABLENAME"))
        Assert.Equal(DateTime.ParseExact(fecha, "yyyy-MM-ddTHH:mm:ss", Nothing), fila("FECHAHORA"))
        Assert.Equal("REGISTRO", fila("ARCHIVOWORD"))
        Dim documentos As DataTable = c.CreateDataSet("SELECT TABLANOMBRE, PDF FROM Vunica.dbo.DOCUMENTOS WHERE COLEGIADO = '1002' ORDER BY TABLACLAVEUNICA").Tables(0)
        Assert.Equal({"RegistroEntradaFicha", "RegistroSalidaFicha"}, documentos.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
        fila = c.CreateDataSet("SELECT TABLANOMBRE, Tipo, PDF FROM VUNICA.dbo.DOCUMENTOSPublico WHERE DNI = '66666666Q'").Tables(0).Rows(0)
        Assert.Equal("Alta en Registro Salida", fila("Tipo"))
        fila = c.CreateDataSet("SELECT ENTRADASALIDA, ARCHIVO, RESUMEN FROM FABOGADOSDOCUMENTOS WHERE ABOGADO = 1002").Tables(0).Rows(0)
        Assert.Equal("E", fila("ENTRADASALIDA"))
        Assert.Equal("Escrito de prueba", fila("RESUMEN"))
    End Sub

    <Fact>
    Public Sub Recibos_y_poblaciones()
        c.ExecSql("INSERT INTO Frecibosn (colegiado, trimestre, anio, fichero) VALUES ('1003', '2', '2026', 'recibo.pdf')")
        c.ExecSql("INSERT INTO FMPPOB (POB_COD, POB_DES) VALUES ('11001', 'Cádiz')")
        ' colegiado, trimestre and anio must all match; another quarter gives Nulo.
        Assert.Equal("recibo.pdf", c.buscarpdf("1003", "2", "2026"))
        Assert.Equal("Nulo", c.buscarpdf("1003", "3", "2026"))
        Assert.Equal("Cádiz", c.pobla("11001"))
        ' An unknown population code gives a single space, not an empty string.
        Assert.Equal(" ", c.pobla("99999"))
    End Sub

    <Fact>
    Public Sub Ayudantes_de_consulta_por_base_de_datos()
        ' The table ExecSqlsned creates is found as SENDFABOGADO.dbo.envios, so ExecSqlsned and
        ' CreateDataSetsend work on that database.
        c.ExecSqlsned("CREATE TABLE envios (id int, texto varchar(50))")
        c.ExecSqlsned("INSERT INTO envios VALUES (1, 'hola')")
        Assert.Equal("hola", c.CreateDataSetsend("SELECT texto FROM envios WHERE id = 1").Tables(0).Rows(0)(0))
        Assert.Equal(1, c.ConsultaBD("SELECT COUNT(*) FROM SENDFABOGADO.dbo.envios").Tables(0).Rows(0)(0))
        ' ExecSql lets the SqlException through, and its message names the missing table.
        Dim fallo As SqlException = Assert.Throws(Of SqlException)(Sub() c.ExecSql("SELECT * FROM no_existe"))
        Assert.Contains("no_existe", fallo.Message)
    End Sub

End Class
