Imports ApiRes_2

''' <summary>Registering incoming and outgoing documents end to end, as a calling program runs it.</summary>
Public Class RegistroTests

    Private ReadOnly c As New connabog

    Public Sub New()
        Entorno.Preparar()
    End Sub

    Private Function Fila(ByVal sql As String) As DataRow
        Dim tabla As DataTable = c.CreateDataSet(sql).Tables(0)
        Assert.Equal(1, tabla.Rows.Count)
        Return tabla.Rows(0)
    End Function

    ''' <summary>What both jobs leave behind: the files, the counter, the ficha and the links.</summary>
    Private Sub Comprobar(ByVal resultado As String, ByVal numero As Integer, ByVal original As String, ByVal originales As String, ByVal es As String, ByVal ficha As String, ByVal columnaFichero As String, ByVal columnaResumen As String, ByVal resumen As String)
        Assert.Matches("-numre" & numero & "_S?F\.pdf$", resultado)
        Assert.True(File.Exists(resultado), resultado)
        Assert.Contains(CStr(numero), Entorno.Texto(resultado))
        Dim carpeta As String = Path.Combine(Entorno.Raiz, originales)
        Dim convertido As String = Directory.GetFiles(carpeta, "*-numre" & numero & ".pdf").Single()
        Assert.Equal(If(original.EndsWith(".tif"), 2, 1), New iTextSharp.text.pdf.PdfReader(convertido).NumberOfPages)
        Dim extension As String = Path.GetExtension(original)
        If extension <> ".pdf" Then
            Dim copia As String = Directory.GetFiles(Path.Combine(carpeta, If(extension = ".docx", "documentos", "Imagenes")), "*-numre" & numero & extension).Single()
            Assert.Equal(File.ReadAllBytes(original), File.ReadAllBytes(copia))
        End If
        Dim registro As DataRow = Fila("SELECT " & columnaFichero & ", " & columnaResumen & " FROM REGES.dbo." & ficha & " WHERE NumeroRegistro = '" & numero & "'")
        Assert.Equal(resultado, registro(0))
        Assert.Equal(resumen, registro(1))
        Assert.Equal(resultado, Fila("SELECT ARCHIVO FROM FABOGADOSDOCUMENTOS WHERE ENTRADASALIDA = '" & es & "' AND ABOGADO = 1101 AND ARCHIVO = '" & resultado & "'")(0))
        Assert.Equal(901, Fila("SELECT TABLECLAVEUNICA FROM FSENDFILEREGISTRO WHERE ENTRADASALIDA = '" & es & "' AND ARCHIVO = '" & resultado & "'")(0))
    End Sub

    <Theory>
    <InlineData("pdf")>
    <InlineData("docx")>
    <InlineData("tif")>
    <InlineData("png")>
    Public Sub Registro_de_entrada(ByVal tipo As String)
        Dim original As String = Entorno.Documento(tipo)
        Dim numero As Integer = Entorno.Contador("registroentrada") + 1
        Dim ficha As New RegistroEntradaFicha With {.Ncoleg = 1101, .NEXPNIE = "2026000901", .Destino = "Secretaría"}
        Dim resultado As String = New APIRESICAC.RegistroEntrada().registrarPdfDoc(ficha, original, "Demanda " & tipo, 3, "Juzgado", "mgarcia")
        Assert.Equal(numero, Entorno.Contador("registroentrada"))
        Comprobar(resultado, numero, original, "entrada/originales", "E", "RegistroEntradaFicha", "Fichero", "Resumen", "Demanda " & tipo)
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
        Fila("SELECT Codigo FROM REGES.dbo.registrossalida WHERE numeroRegistro = " & numero & " AND resumen = 'Oficio " & tipo & "' AND fecha = '" & Format(Now, "dd/MM/yyyy") & "'")
    End Sub

    <Fact>
    Public Sub Un_tipo_que_no_se_convierte_da_un_error()
        Dim texto As String = Path.Combine(Entorno.Raiz, "entradas", "nota.txt")
        File.WriteAllText(texto, "Nota")
        Dim entrada As String = New APIRESICAC.RegistroEntrada().registrarPdfDoc(New RegistroEntradaFicha With {.Destino = "Secretaría"}, texto, "Nota", 3, "Juzgado", "mgarcia")
        Dim salida As String = New APIRESICAC.RegistroSalida().registrarsalida(New RegistroSalidaFicha With {.Destino = "Juzgado"}, texto, "Nota", 3, "Colegio", "mgarcia")
        For Each resultado As String In {entrada, salida}
            Assert.StartsWith("Error - Se ha producido una excepción", resultado.Trim())
        Next
    End Sub

    <Fact>
    Public Sub Sin_la_fuente_del_sello_el_registro_da_un_error()
        Dim fuente As String = Path.Combine(Entorno.Raiz, "sello/HELVETICA.TTF")
        File.Move(fuente, fuente & ".apartada")
        Try
            Dim entrada As String = New APIRESICAC.RegistroEntrada().registrarPdfDoc(New RegistroEntradaFicha With {.Destino = "Secretaría"}, Entorno.Documento("pdf"), "Sin sello", 3, "Juzgado", "mgarcia")
            Dim salida As String = New APIRESICAC.RegistroSalida().registrarsalida(New RegistroSalidaFicha With {.Destino = "Juzgado"}, Entorno.Documento("pdf"), "Sin sello", 3, "Colegio", "mgarcia")
            For Each resultado As String In {entrada, salida}
                Assert.StartsWith("Error - Se ha producido una excepción", resultado.Trim())
                Assert.Contains("HELVETICA.TTF", resultado)
            Next
        Finally
            File.Move(fuente & ".apartada", fuente)
        End Try
    End Sub

End Class
