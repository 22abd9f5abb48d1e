Imports System.Drawing
Imports System.Drawing.Imaging
Imports ApiRes_2

''' <summary>
''' What a deployed register holds, made at run time: the root folder in General, the folder and
''' counter parameters of the year, the stamp image with its font and coordinates, and the inputs.
''' </summary>
Friend Module Entorno

    ''' <summary>
    ''' One root folder per test process, named by its process id, so runs in separate processes
    ''' never share files. Preparar stores it as CarpetaRaiz in General, and the register's outputs
    ''' are looked for under it.
    ''' </summary>
    Public ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "registro-" & Process.GetCurrentProcess().Id)
    ''' <summary>
    ''' Set before any work is done, so only the first call to Preparar in a process builds the
    ''' folders and the database rows.
    ''' </summary>
    Private preparado As Boolean

    ''' <summary>
    ''' Called from the constructor of each test class that registers documents. Only the first call
    ''' does the work: it builds the folder tree, the stamp image and font, and the General,
    ''' Parametros, lawyer and assignment rows.
    ''' </summary>
    Public Sub Preparar()
        If preparado Then Return
        preparado = True
        ' The incoming tree is lower case and the outgoing one upper case. Comprobar in
        ' RegistroTests looks under "entrada/originales" and "SALIDA/ORIGINALES" with exactly this
        ' case, which matters on a case-sensitive file system. "entradas" receives the inputs that
        ' Documento makes.
        For Each carpeta As String In {"entrada/originales/documentos", "entrada/originales/Imagenes", "entrada/registros", "SALIDA/ORIGINALES/documentos", "SALIDA/ORIGINALES/Imagenes", "SALIDA/REGISTROS", "sello", "entradas"}
            Directory.CreateDirectory(Path.Combine(Raiz, carpeta))
        Next
        ' A 160 by 60 white image with a blue border. Its path becomes the selloentrada and
        ' sellosalida parameters below.
        Using sello As New Bitmap(160, 60)
            Using g As Graphics = Graphics.FromImage(sello)
                g.Clear(Color.White)
                g.DrawRectangle(Pens.Blue, 1, 1, 157, 57)
            End Using
            sello.Save(Path.Combine(Raiz, "sello/sello.png"), ImageFormat.Png)
        End Using
        ' The font is copied into the stamp folder as HELVETICA.TTF.
        ' Sin_la_fuente_del_sello_el_registro_da_un_error moves this exact file aside to make
        ' registration fail.
        File.Copy("/usr/share/fonts/truetype/liberation/LiberationSans-Regular.ttf", Path.Combine(Raiz, "sello/HELVETICA.TTF"))

        Dim c As New connabog
        ' Parameter keys end in the current year, for example "registroentrada2026". Contador and
        ' the counter test build the same keys with Year(Now), so all of them must agree on the
        ' year.
        Dim anio As Integer = Year(Now)
        c.ExecSql("INSERT INTO REGES.dbo.General (CarpetaRaiz, RutaCertificado, ClaveCertificado, salt, borrado) VALUES ('" & Raiz & "', '', '', '', 0)")
        ' Both counters start at "0", so the first registration of the year is expected to get
        ' number 1, as Contador plus one.
        Dim parametros As New Dictionary(Of String, String) From {
            {"rutaoriginalesentrada" & anio, "R:\entrada\originales\"}, {"rutaregistrosentrada" & anio, "R:\entrada\registros\"},
            {"rutaoriginalessalida" & anio, "R:\SALIDA\ORIGINALES\"}, {"rutaregistrossalida" & anio, "R:\SALIDA\REGISTROS\"},
            {"registroentrada" & anio, "0"}, {"registrosalida" & anio, "0"}}
        For Each tipo As String In {"entrada", "salida"}
            parametros.Add("sello" & tipo, Path.Combine(Raiz, "sello/sello.png"))
            parametros.Add("sello" & tipo & "coordenadax", "400")
            parametros.Add("sello" & tipo & "coordenaday", "760")
            parametros.Add("sello" & tipo & "numeroregistrocoordenadax", "420")
            parametros.Add("sello" & tipo & "numeroregistrocoordenaday", "800")
            parametros.Add("sello" & tipo & "fechacoordenadax", "420")
            parametros.Add("sello" & tipo & "fechacoordenaday", "785")
            parametros.Add("sello" & tipo & "horacoordenadax", "420")
            parametros.Add("sello" & tipo & "horacoordenaday", "770")
        Next
        For Each p In parametros
            ' Each key is written both as clave and as parametro, with type 'string' and bloqueado
            ' 0. The counter test later checks bloqueado = 0 on the counters.
            c.ExecSql("INSERT INTO REGES.dbo.Parametros (clave, parametro, valor, tipovalor, bloqueado) VALUES ('" & p.Key & "', '" & p.Key & "', '" & p.Value & "', 'string', 0)")
        Next
        ' Lawyer code 1101 matches Ncoleg in RegistroTests and the ABOGADO it checks. The FASIGNA
        ' row's REGISTRO equals the expediente those tests send, and its CLAVEUNICA 901 is the
        ' TABLECLAVEUNICA they expect in FSENDFILEREGISTRO.
        c.ExecSql("INSERT INTO fabogado (codigo, nombre, cif) VALUES (1101, 'Colegiado de prueba', '77777777B')")
        c.ExecSql("INSERT INTO cabogados3.dbo.FASIGNA (CLAVEUNICA, numero, REGISTRO, SITUACION, defendidonif) VALUES (901, 91, '2026000901', 'T', '88888888Y')")
    End Sub

    ''' <summary>The signing certificate where selloRegistro looks first, with the password that it passes.</summary>
    Public ReadOnly Certificado As String = Path.Combine(Directory.GetCurrentDirectory(), "c:/firma/Sello/api/SELLOCAMERFIRMA.p12")

    ''' <summary>
    ''' Returns at once if the file exists, so the first call creates the certificate and later
    ''' calls reuse it. FirmaTests moves the file aside to test registration without it.
    ''' </summary>
    Public Sub CrearCertificado()
        If File.Exists(Certificado) Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(Certificado))
        Dim clave As String = Path.Combine(Raiz, "sello.key"), publico As String = Path.Combine(Raiz, "sello.crt")
        ' The two openssl commands run in order because the second reads the first's outputs. The
        ' first makes a self-signed RSA 2048 certificate with an unencrypted key, valid 365 days.
        ' The second packs both into a PKCS#12 file using SHA1-3DES encryption and a SHA1 MAC.
        For Each orden As String In {"req -x509 -newkey rsa:2048 -nodes -keyout """ & clave & """ -out """ & publico & """ -days 365 -subj ""/CN=Sello de prueba""",
                                     "pkcs12 -export -in """ & publico & """ -inkey """ & clave & """ -out """ & Certificado & """ -passout pass:CERTIFICATE_PASSWORD -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1"}
            Using proceso As Process = Process.Start(New ProcessStartInfo("openssl", orden) With {.UseShellExecute = False, .RedirectStandardError = True})
                ' Standard error is drained before waiting, so the process cannot block on a full
                ' pipe.
                proceso.StandardError.ReadToEnd()
                proceso.WaitForExit()
            End Using
        Next
    End Sub

    ''' <summary>Runs the call as a program whose culture writes dates month first.</summary>
    Public Function EnIngles(Of T)(ByVal llamada As Func(Of T)) As T
        ' The thread's culture is saved and restored in Finally, so it comes back even when the
        ' call throws.
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' en-US writes dates month first, for example 3/14/2026.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Return llamada()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Function

    Public Function Contador(ByVal clave As String) As Integer
        ' Reads the current year's counter and converts it with CInt. This fails when the row is
        ' missing or its value is not a number.
        Return CInt(New connabog().CreateDataSet("SELECT valor FROM REGES.dbo.Parametros WHERE clave = '" & clave & Year(Now) & "'").Tables(0).Rows(0)(0))
    End Function

    Public Function Texto(ByVal pdf As String) As String
        ' Extracts only page one, written to standard output ("-"). Backslashes become forward
        ' slashes so that a path returned in Windows form still opens here.
        Dim inicio As New ProcessStartInfo("pdftotext", "-f 1 -l 1 """ & pdf.Replace("\", "/") & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using proceso As Process = Process.Start(inicio)
            Dim salida As String = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida
        End Using
    End Function

    ''' <summary>Makes an input of the given type: pdf, docx, tif (two pages) or png.</summary>
    Public Function Documento(ByVal extension As String) As String
        ' A new GUID in each name means repeated calls never overwrite an earlier input.
        Dim nombre As String = Path.Combine(Raiz, "entradas", "documento-" & Guid.NewGuid().ToString("N") & "." & extension)
        Select Case extension
            Case "pdf"
                ' A one-page PDF with a single paragraph. Closing the document finishes the file
                ' before its path is returned.
                Dim doc As New iTextSharp.text.Document()
                iTextSharp.text.pdf.PdfWriter.GetInstance(doc, New FileStream(nombre, FileMode.Create))
                doc.Open()
                doc.Add(New iTextSharp.text.Paragraph("Escrito de prueba"))
                doc.Close()
            Case "docx"
                Dim html As String = Path.ChangeExtension(nombre, "html")
                File.WriteAllText(html, "<html><body><p>Escrito de prueba</p></body></html>")
                ' LibreOffice converts the HTML to docx and keeps its profile under Raiz. The
                ' output takes the HTML's base name with .docx, which is exactly nombre.
                Dim inicio As New ProcessStartInfo("soffice", "-env:UserInstallation=file://" & Raiz & "/perfil --headless --convert-to docx:""MS Word 2007 XML"" --outdir """ & Path.GetDirectoryName(nombre) & """ """ & html & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                Using proceso As Process = Process.Start(inicio)
                    proceso.StandardOutput.ReadToEnd()
                    proceso.WaitForExit()
                End Using
            Case "tif"
                ' libgdiplus writes one page per TIFF; libtiff's tiffcp joins the two.
                For Each numero As Integer In {1, 2}
                    Using hoja As Bitmap = Pagina("Página " & numero)
                        hoja.Save(nombre & numero, ImageFormat.Tiff)
                    End Using
                Next
                ' tiffcp merges the two single-page files into nombre. Comprobar then expects two
                ' pages after conversion.
                Using proceso As Process = Process.Start("tiffcp", """" & nombre & "1"" """ & nombre & "2"" """ & nombre & """")
                    proceso.WaitForExit()
                End Using
            ' Every extension other than pdf, docx and tif gets PNG data written under that
            ' extension.
            Case Else
                Using imagen As Bitmap = Pagina("Imagen")
                    imagen.Save(nombre, ImageFormat.Png)
                End Using
        End Select
        Return nombre
    End Function

    ''' <summary>
    ''' At 72 dpi each pixel is one point, so the 400 by 300 image maps to a 400 by 300 point page.
    ''' </summary>
    Private Function Pagina(ByVal texto As String) As Bitmap
        Dim imagen As New Bitmap(400, 300)
        imagen.SetResolution(72, 72)
        Using g As Graphics = Graphics.FromImage(imagen)
            g.Clear(Color.White)
            g.DrawString(texto, New Font(FontFamily.GenericSansSerif, 20), Brushes.Black, 20, 20)
        End Using
        Return imagen
    End Function

End Module
