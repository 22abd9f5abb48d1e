Imports ApiRes_2

''' <summary>Registering incoming and outgoing documents end to end, as a calling program runs it.</summary>
Public Class RegistroTests

    ''' <summary>
    ''' Reads the database directly to check what the register wrote.
    ''' </summary>
    Private ReadOnly c As New connabog

    Public Sub New()
        Entorno.Preparar()
    End Sub

    Private Function Fila(ByVal sql As String) As DataRow
        ' Asserts exactly one row. Tests that only call Fila use it as a check that the row exists
        ' and is unique.
        Dim tabla As DataTable = c.CreateDataSet(sql).Tables(0)
        Assert.Equal(1, tabla.Rows.Count)
        Return tabla.Rows(0)
    End Function

    ''' <summary>What both jobs leave behind: the files, the counter, the ficha and the links.</summary>
    Private Sub Comprobar(ByVal resultado As String, ByVal numero As Integer, ByVal original As String, ByVal originales As String, ByVal es As String, ByVal ficha As String, ByVal columnaFichero As String, ByVal columnaResumen As String, ByVal resumen As String)
        ' For number 8, the result must end in "-numre8_F.pdf" when signed or "-numre8_SF.pdf"
        ' when not.
        Assert.Matches("-numre" & numero & "_S?F\.pdf$", resultado)
        Assert.True(File.Exists(resultado), resultado)
        Assert.Contains(CStr(numero), Entorno.Texto(resultado))
        Dim carpeta As String = Path.Combine(Entorno.Raiz, originales)
        ' Single requires exactly one converted PDF for this number in the originals folder. It
        ' has two pages when the input was a two-page TIFF and one page otherwise.
        Dim convertido As String = Directory.GetFiles(carpeta, "*-numre" & numero & ".pdf").Single()
        Assert.Equal(If(original.EndsWith(".tif"), 2, 1), New iTextSharp.text.pdf.PdfReader(convertido).NumberOfPages)
        Dim extension As String = Path.GetExtension(original)
        ' An input that is not a PDF must also be kept byte for byte: a docx in "documentos", any
        ' other type in "Imagenes".
        If extension <> ".pdf" Then
            Dim copia As String = Directory.GetFiles(Path.Combine(carpeta, If(extension = ".docx", "documentos", "Imagenes")), "*-numre" & numero & extension).Single()
            Assert.Equal(File.ReadAllBytes(original), File.ReadAllBytes(copia))
        End If
        ' Column names differ in case between the incoming and outgoing tables, so the caller
        ' passes them in.
        Dim registro As DataRow = Fila("SELECT " & columnaFichero & ", " & columnaResumen & " FROM REGES.dbo." & ficha & " WHERE NumeroRegistro = '" & numero & "'")
        Assert.Equal(resultado, registro(0))
        Assert.Equal(resumen, registro(1))
        ' The document must be linked to lawyer 1101 with E or S as its direction.
        Assert.Equal(resultado, Fila("SELECT ARCHIVO FROM FABOGADOSDOCUMENTOS WHERE ENTRADASALIDA = '" & es & "' AND ABOGADO = 1101 AND ARCHIVO = '" & resultado & "'")(0))
        ' 901 is the CLAVEUNICA of the FASIGNA row that Preparar inserts, whose REGISTRO matches
        ' the expediente on the ficha.
        Assert.Equal(901, Fila("SELECT TABLECLAVEUNICA FROM FSENDFILEREGISTRO WHERE ENTRADASALIDA = '" & es & "' AND ARCHIVO = '" & resultado & "'")(0))
    End Sub

    <Theory>
    <InlineData("pdf")>
    <InlineData("docx")>
    <InlineData("tif")>
    <InlineData("png")>
    Public Sub Registro_de_entrada(ByVal tipo As String)
        Dim original As String = Entorno.Documento(tipo)
        ' The expected number is the counter before registering plus one. For example, a counter
        ' of 7 means this registration must be number 8 and must leave the counter at 8.
        Dim numero As Integer = Entorno.Contador("registroentrada") + 1
        Dim ficha As New RegistroEntradaFicha With {.Ncoleg = 1101, .NEXPNIE = "2026000901", .Destino = "Secretaría"}
        Dim resultado As String = New APIRESICAC.RegistroEntrada().registrarPdfDoc(ficha, original, "Demanda " & tipo, 3, "Juzgado", "mgarcia")
        Assert.Equal(numero, Entorno.Contador("registroentrada"))
        Comprobar(resultado, numero, original, "entrada/originales", "E", "RegistroEntradaFicha", "Fichero", "Resumen", "Demanda " & tipo)
        ' The registrosentrada row must carry both the new number and the expediente.
        Fila("SELECT Codigo FROM REGES.dbo.registrosentrada WHERE numeroRegistro = " & numero & " AND numeroExpediente = '2026000901'")
    End Sub

    <Theory>
    <InlineData("pdf")>
    <InlineData("docx")>
    <InlineData("tif")>
    <InlineData("png")>
    Public Sub Registro_de_salida(ByVal tipo As String)
        Dim original As String = Entorno.Documento(tipo)
        Dim numero As Integer = Entorno.Contador("registrosalida") + 1
        Dim ficha As New RegistroSalidaFicha With {.Ncoleg = 1101, .EXPNIE = "2026000901", .Destino = "Juzgado", .USUARIO = "mgarcia", .EstadoElv = 0}
        Dim resultado As String = New APIRESICAC.RegistroSalida().registrarsalida(ficha, original, "Oficio " & tipo, 3, "Colegio", "mgarcia")
        Assert.Equal(numero, Entorno.Contador("registrosalida"))
        Comprobar(resultado, numero, original, "SALIDA/ORIGINALES", "S", "RegistroSalidaFicha", "FICHERO", "RESUMEN", "Oficio " & tipo)
        ' The date is compared as dd/MM/yyyy text for today.
        Fila("SELECT Codigo FROM REGES.dbo.registrossalida WHERE numeroRegistro = " & numero & " AND resumen = 'Oficio " & tipo & "' AND fecha = '" & Format(Now, "dd/MM/yyyy") & "'")
    End Sub

    ''' <summary>Registers the file as incoming and as outgoing, and checks that both give an error.</summary>
    Private Shared Sub Ambos_dan_un_error(ByVal original As String, ByVal resumen As String)
        ' Only Destino is set on either ficha. Each result, once trimmed, must begin with the
        ' exception text.
        Dim entrada As String = New APIRESICAC.RegistroEntrada().registrarPdfDoc(New RegistroEntradaFicha With {.Destino = "Secretaría"}, original, resumen, 3, "Juzgado", "mgarcia")
        Dim salida As String = New APIRESICAC.RegistroSalida().registrarsalida(New RegistroSalidaFicha With {.Destino = "Juzgado"}, original, resumen, 3, "Colegio", "mgarcia")
        For Each resultado As String In {entrada, salida}
            Assert.StartsWith("Error - Se ha producido una excepción", resultado.Trim())
        Next
    End Sub

    <Fact>
    Public Sub Un_tipo_que_no_se_convierte_da_un_error()
        ' A .txt file is not one of the types the register converts.
        Dim texto As String = Path.Combine(Entorno.Raiz, "entradas", "nota.txt")
        File.WriteAllText(texto, "Nota")
        Ambos_dan_un_error(texto, "Nota")
    End Sub

    <Fact>
    Public Sub Sin_la_fuente_del_sello_el_registro_da_un_error()
        Dim fuente As String = Path.Combine(Entorno.Raiz, "sello/HELVETICA.TTF")
        ' The stamp font is moved aside, and Finally puts it back so later tests still find it.
        File.Move(fuente, fuente & ".apartada")
        Try
            Ambos_dan_un_error(Entorno.Documento("pdf"), "Sin sello")
        Finally
            File.Move(fuente & ".apartada", fuente)
        End Try
    End Sub

    <Fact>
    Public Sub Sin_contador_legible_el_registro_da_un_error()
        ' Selects the current year's incoming and outgoing counters together.
        Dim claves As String = "clave IN ('registroentrada" & Year(Now) & "', 'registrosalida" & Year(Now) & "')"
        ' The original rows are kept so that Finally can delete whatever is left and insert them
        ' again. They are reinserted with parametro equal to clave and bloqueado 0.
        Dim contadores As DataTable = c.CreateDataSet("SELECT clave, valor FROM REGES.dbo.Parametros WHERE " & claves).Tables(0)
        Try
            ' A counter that does not read as a number is left as it is.
            c.ExecSql("UPDATE REGES.dbo.Parametros SET valor = '' WHERE " & claves)
            Ambos_dan_un_error(Entorno.Documento("pdf"), "Contador vacío")
            ' Both failed registrations must leave both counters empty and bloqueado still 0.
            Assert.Equal(2, c.CreateDataSet("SELECT COUNT(*) FROM REGES.dbo.Parametros WHERE valor = '' AND bloqueado = 0 AND " & claves).Tables(0).Rows(0)(0))
            ' Without the year's counter row there is no number to issue.
            c.ExecSql("DELETE FROM REGES.dbo.Parametros WHERE " & claves)
            Ambos_dan_un_error(Entorno.Documento("pdf"), "Sin contador")
        Finally
            c.ExecSql("DELETE FROM REGES.dbo.Parametros WHERE " & claves)
            For Each contador As DataRow In contadores.Rows
                c.ExecSql("INSERT INTO REGES.dbo.Parametros (clave, parametro, valor, tipovalor, bloqueado) VALUES ('" & contador(0) & "', '" & contador(0) & "', '" & contador(1) & "', 'string', 0)")
            Next
        End Try
    End Sub

    <Fact>
    Public Sub Una_salida_sin_expediente_se_registra_con_la_fecha_del_dia()
        ' An empty expediente, run under a month-first culture. The saved row must still carry
        ' today's date in dd/MM/yyyy form, and the result may be signed or unsigned.
        Dim ficha As New RegistroSalidaFicha With {.Destino = "Juzgado", .EXPNIE = ""}
        Dim resultado As String = Entorno.EnIngles(Function() New APIRESICAC.RegistroSalida().registrarsalida(ficha, Entorno.Documento("pdf"), "Sin expediente", 3, "Colegio", "mgarcia"))
        Assert.Matches("_S?F\.pdf$", resultado)
        Fila("SELECT Codigo FROM REGES.dbo.registrossalida WHERE resumen = 'Sin expediente' AND fecha = '" & Format(Now, "dd/MM/yyyy") & "'")
    End Sub

End Class
