Imports iTextSharp.text.pdf
Imports ApiRes_2

''' <summary>The registered PDF's signature, with the certificate in place and without it.</summary>
Public Class FirmaTests

    ''' <summary>
    ''' Each test gets a new instance, but Preparar builds the environment only once per process.
    ''' </summary>
    Public Sub New()
        Entorno.Preparar()
    End Sub

    Private Shared Function Entrada() As String
        ' Only Destino is set on the ficha; a fresh PDF is registered and the path of the result
        ' is returned.
        Return New APIRESICAC.RegistroEntrada().registrarPdfDoc(New RegistroEntradaFicha With {.Destino = "Secretaría"}, Entorno.Documento("pdf"), "Firma", 3, "Juzgado", "mgarcia")
    End Function

    Private Shared Function Salida() As String
        Return New APIRESICAC.RegistroSalida().registrarsalida(New RegistroSalidaFicha With {.Destino = "Juzgado"}, Entorno.Documento("pdf"), "Firma", 3, "Colegio", "mgarcia")
    End Function

    <Fact>
    Public Sub Los_registros_se_firman_con_sello_de_tiempo()
        ' Creating the certificate first is what lets both results be signed, ending in "_F.pdf".
        Entorno.CrearCertificado()
        For Each resultado As String In {Entrada(), Salida()}
            ' Only outgoing paths contain the upper-case "SALIDA" folder, which picks the word
            ' expected in the Reason.
            Dim tipo As String = If(resultado.Contains("SALIDA"), "Salida", "Entrada")
            Assert.EndsWith("_F.pdf", resultado)
            Dim campos As AcroFields = New PdfReader(resultado.Replace("\", "/")).AcroFields
            ' Single requires exactly one signature field in the document.
            Dim nombre As String = campos.GetSignatureNames().Cast(Of String)().Single()
            Dim firma As PdfPkcs7 = campos.VerifySignature(nombre)
            Assert.True(firma.Verify())
            Assert.NotNull(firma.TimeStampToken)
            ' The timestamp token must exist and its imprint must match the signature.
            Assert.True(firma.VerifyTimestampImprint())
            Dim diccionario As PdfDictionary = campos.GetSignatureDictionary(nombre)
            ' Both the Reason and the Location strings end with a space.
            Assert.Equal("Firma del sistema Registro E/S - " & tipo & " ", diccionario.GetAsString(PdfName.Reason).ToUnicodeString())
            Assert.Equal("Organización Ejemplo - Calle Ejemplo 1 - 00000 - CIUDAD ", diccionario.GetAsString(PdfName.Location).ToUnicodeString())
        Next
    End Sub

    <Fact>
    Public Sub Sin_certificado_el_registro_queda_sin_firmar()
        ' The certificate is moved aside, and both results must then be unsigned "_SF.pdf" files
        ' that still exist.
        Dim apartado As String = Entorno.Certificado & ".apartado"
        If File.Exists(Entorno.Certificado) Then File.Move(Entorno.Certificado, apartado)
        Try
            For Each resultado As String In {Entrada(), Salida()}
                Assert.EndsWith("_SF.pdf", resultado)
                Assert.True(File.Exists(resultado))
            Next
        Finally
            ' selloRegistro's check of the file (File.OpenWrite) leaves an empty one in its place.
            File.Delete(Entorno.Certificado)
            ' The certificate is restored only if there was one before the test started.
            If File.Exists(apartado) Then File.Move(apartado, Entorno.Certificado)
        End Try
    End Sub

End Class
