' Registers an incoming document and keeps both its file and its database rows. It reserves the
' next yearly entry number through a counter row guarded by a lock flag. It inserts a register row
' tagged with a random control token and reads that row's code back. It turns the source file
' (Word, PDF, TIFF, or JPG/GIF/PNG) into a PDF in the year's originals folder, copies it to the
' year's register folder, and stamps it there into an _F file, or keeps it unstamped as _SF when
' stamping yields no usable file. The detail row then goes to RegistroEntradaFicha, followed by
' optional extra rows and removal of working copies; pdftotext, leerFichero and insertarDocumento
' form a separate chain that extracts a PDF's text and stores it against a register code.
Imports System.Data.SqlClient
Imports System.IO
Imports Aspose.Words
Imports System.IO.Path
Imports System.Text
Imports iTextSharp
Imports System.Drawing
Imports PdfSharp

Namespace APIRESICAC
''' <summary>
''' Uses two connection strings: resConnectionString for the REGES tables and the folder parameters,
''' and ConnectionString for the yearly counter and the extracted-text store. The connabog helper
''' runs the General lookup and the optional extra inserts.
''' </summary>
Public Class RegistroEntrada

    Private lngNumeroRegistro As Long
    Private strNumeroExpediente As String

    ''' <summary>
    ''' Returns the full path of the stored PDF (stamped _F or unstamped _SF) when no error text was
    ''' gathered, otherwise the error text, so callers tell the two apart only by content. The
    ''' source must exist and carry one of the handled extensions. The year's originals folder needs
    ''' documentos and Imagenes subfolders, because File.Copy does not create folders. Steps run in
    ''' a fixed order: number, register row, code lookup, conversion, stamping, detail row, extra
    ''' rows, cleanup.
    ''' </summary>
    Public Function registrarPdfDoc(entrada As RegistroEntradaFicha, ficherooriginal As String, resumen As String, delegacion As Integer, remite As String, usuario As String) As String
        Dim strError As String = ""
        Dim blnError As Integer = 0


        Dim proc As CYROBEXProc = New CYROBEXProc
        Dim totreintentos As Integer = 0
        'registros conn=abog
        Dim icb As connabog = New connabog

        Dim conexion As New SqlClient.SqlConnection(My.Settings.ConnectionString)
        'conexiones a las bases de datos TECNICO E ICA
        Dim nombrefichero As String
        Dim codigoregistro As Integer = 0
        Dim anioActual As String = Year(Now)
        Dim dataset As DataSet
        Dim carpetaraiz As String
        Dim nombreescaneado As String

        Dim sqlCmd As SqlClient.SqlCommand = Nothing


        Try
            Dim oFile As FileInfo = New FileInfo(ficherooriginal)

            Dim sSQL = "SELECT [CarpetaRaiz],[RutaCertificado],[ClaveCertificado],[salt],[borrado] FROM [REGES].[dbo].[General]"
            dataset = icb.CreateDataSet(sSQL)

            ' First column of the first row is CarpetaRaiz. An empty General table throws here,
            ' and the outer Catch turns that into the returned error text.
            carpetaraiz = dataset.Tables(0).Rows(0)(0)

            'rutas en las que ubicamos finalmente los ficheros en el registro

            Dim strruta = getParametro("rutaregistrosentrada" & anioActual)
            ' Stored paths are joined to file names with no separator added, so each parameter
            ' value is expected to end in a backslash. The R: prefix is swapped for the root
            ' folder read above.
            Dim strrutasca = getParametro("rutaoriginalesentrada" & Year(Now))
            strrutasca = strrutasca.Replace("R:", carpetaraiz)
            strruta = getParametro("rutaregistrosentrada" & Year(Now()))
            strruta = strruta.Replace("R:", carpetaraiz)


            ' The 33-character token (three random names of 11 characters each) is written with
            ' the register row. It is the only key used to find that row again, since the insert
            ' returns no identity.
            Dim control = controlAleatorio()

            'conexiones a las bases de datos TECNICO E ICA
            Dim numeroregistro = getNumeroRegistroEntrada(My.Settings.ConnectionString)

            Try

                ' Its result text is not read here. A failed insert shows up as the lookup below
                ' finding no row with this control token.
                registra(entrada, ficherooriginal, numeroregistro, control)

                conexion = New SqlClient.SqlConnection(My.Settings.resConnectionString)
                'conexiones a las bases de datos TECNICO E ICA
                conexion.Open()
                Dim cmd As New SqlClient.SqlCommand("SELECT Codigo FROM RegistrosEntrada WHERE control = @control", conexion)
                cmd.Parameters.AddWithValue("@control", control)
                Dim dr As SqlClient.SqlDataReader
                dr = cmd.ExecuteReader()

                If dr.HasRows Then
                    Try
                        dr.Read()
                        codigoregistro = Convert.ToInt32(dr("codigo"))

                    Catch exception As Exception
                        ' Sets only the text, not blnError; the final check still returns it,
                        ' because any nonblank error text wins.
                        strError = "Error - No se ha podido obtener el Código de Registro"
                    End Try
                Else
                    strError = "Error - No se ha podido obtener el Código de Registro"
                    blnError = 1
                End If
            Catch ex As Exception
                strError = "Se ha producido una excepción: " & ex.Message
                blnError = 1
            Finally
                conexion.Close()
                conexion.Open() 'realizamos una segunda conexion a la BBDD para asegurarnos que la ultima escritura esta syncronizada
                conexion.Close()
            End Try

            Dim strficheroentrada = ficherooriginal
            ' Timestamp to the second. Names stay distinct within one second because the code and
            ' number are appended. For stamp S, code 57 and number 1203, the names are
            ' S-codre57-numre1203.pdf, the same with _F.pdf as the stamped name, and with _tmp.pdf
            ' as the working name.
            Dim titulopdf = Format(Now, "yyyyMMddHHmmss")

            'nombrefichero que grabaremos en el modulo de registro de entrada
            nombreescaneado = titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & ".pdf"
            nombrefichero = titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & "_F.pdf"

            ' The working file lives in the register folder, not the originals folder, and is
            ' later deleted or renamed to _SF.
            Dim strrutatmp = strruta & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & "_tmp.pdf"

            Dim fechacaptura = proc.fechaiso()
            'Obtenemos el año actual

            anioActual = Year(Now)

            'Cpasamos el fichero al directorio Doc del registro de entrada

            If System.IO.File.Exists(oFile.FullName) Then
                'Si es de tipo .docx ó .doc lo subimos tras convertirlo a pdf
                If System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".DOCX" Or System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".DOC" Then

                    ' The Word original is kept under documentos with its own extension. File.Copy
                    ' does not overwrite, so an existing target name throws into the outer Catch.
                    System.IO.File.Copy(oFile.FullName, strrutasca & "documentos\" & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & System.IO.Path.GetExtension(strficheroentrada))
                    ' Polls every 500 ms with no limit, pumping window messages meanwhile. If the
                    ' copy never appears, this never returns.
                    While System.IO.File.Exists(strrutasca & "documentos\" & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & System.IO.Path.GetExtension(strficheroentrada)) = False
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(500)
                    End While
                    'Convertimos el fichero a pdf
                    Dim doc As Aspose.Words.Document
                    ' Converts from the source path, not from the copy under documentos, and
                    ' writes the PDF under the plain .pdf name in the originals folder.
                    doc = New Aspose.Words.Document(strficheroentrada)
                    doc.SaveToPdf(strrutasca & nombreescaneado)
                End If
                ' Extension tests go through ToUpper, so .pdf and .PDF match alike.
                If System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".PDF" Then
                    System.IO.File.Copy(strficheroentrada, strrutasca & nombreescaneado) 'subimos el pdf original

                End If
                'Subimos los ficheros en formato tif / gif tras convertir el original a pdf
                If System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".TIF" Or System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".TIFF" Then
                    ' The TIFF original goes to Imagenes before conversion; the PDF itself is
                    ' built from the source path.
                    System.IO.File.Copy(strficheroentrada, strrutasca & "Imagenes\" & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & System.IO.Path.GetExtension(strficheroentrada))

                    'copying two files simultaniously caused problem - instance not unique (so wait unit got saved before coping next file)
                    ConvertirTifPdf(strrutasca & nombreescaneado, strficheroentrada)

                    'First wait until file exists before continuing
                    While System.IO.File.Exists(strrutasca & nombreescaneado) = False
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(500)
                        totreintentos += 1
                    End While

                    While System.IO.File.Exists(strrutasca & "Imagenes\" & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & System.IO.Path.GetExtension(strficheroentrada)) = False
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(500)
                    End While

                End If
                ' For JPG, GIF and PNG the order is reversed: the PDF is written first, then the
                ' original is copied to Imagenes.
                If System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".JPG" Or System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".GIF" Or System.IO.Path.GetExtension(strficheroentrada).ToUpper = ".PNG" Then


                    'copying two files simultaniously caused problem - instance not unique (so wait unit got saved before coping next file)
                    ConvertirjpgPdf(strrutasca & nombreescaneado, strficheroentrada)
                    System.IO.File.Copy(strficheroentrada, strrutasca & "Imagenes\" & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & System.IO.Path.GetExtension(strficheroentrada))

                    'First wait until file exists before continuing
                    While System.IO.File.Exists(strrutasca & nombreescaneado) = False
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(500)
                        totreintentos += 1
                    End While

                    While System.IO.File.Exists(strrutasca & "Imagenes\" & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & System.IO.Path.GetExtension(strficheroentrada)) = False
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(500)
                    End While

                End If

            End If

            ' Copies the plain PDF into the register folder. Any other extension, or a missing
            ' source, leaves no PDF to copy, so this throws into the outer Catch. The register row
            ' and counter written above stay in place.
            System.IO.File.Copy(strrutasca & nombreescaneado, strruta & nombreescaneado)

            ' Same unbounded 500 ms poll, here for the register-folder copy that the stamping step
            ' reads.
            While System.IO.File.Exists(strruta & nombreescaneado) = False
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(500)
                totreintentos += 1
            End While

            'sellado rutas++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

            ' ¿Se ha añadido el pdf en el directorio del registro?
            If Not System.IO.File.Exists(strrutasca & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & ".pdf") Then
                ' When the originals-folder PDF is missing, the stamp is skipped, but the flow
                ' carries on into the unstamped fallback below.
                strError = "No se ha podido registrar el documento. No existe la ruta o el fichero"
                blnError = 1

            Else
                '1-.  Sellamos el documento y actualizamos la propiedad del documento
                ' Reads the copy in the register folder, uses strrutatmp as a working file and
                ' writes the stamped result to the _F name. The numeric arguments are passed
                ' through as they stand.
                proc.selloRegistro(strruta & nombreescaneado, strrutatmp, numeroregistro, "entrada", strruta & nombrefichero, usuario, Nothing, 14.0F, Nothing, 100.0F, 0.0F)

            End If

            'Actualizar datos
            'reconocemos por el nombre si cogemos el fichero original o sellado
            Dim esSellado = nombrefichero

            Dim fichero As FileInfo

            ' 1-.  Si existe el fichero con sello actualizmos las propiedades
            '2-. Si no existe funciona cogemos el original
            If Not System.IO.File.Exists(strruta & nombrefichero) Then


                ' Stamping produced no _F file, so the working file becomes the _SF copy. This
                ' needs the stamping call to have left a _tmp file; otherwise Move throws into the
                ' outer Catch.
                IO.File.Move(strrutatmp, strruta & titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & "_SF.pdf")
                'seguimos usando el fichero original y no el sellado
                nombrefichero = titulopdf & "-codre" & codigoregistro & "-numre" & numeroregistro & "_SF.pdf" 'fichero original
                esSellado = nombrefichero


            End If
            entrada.Anio = anioActual
            entrada.NumeroRegistro = numeroregistro
            ' From here on, nombrefichero names either the _F or the _SF file, both in the
            ' register folder.
            fichero = New IO.FileInfo(strruta & nombrefichero)

            esSellado = strruta & nombrefichero

            ' A zero-byte _F file counts as a failed stamp. It is deleted, and the working file is
            ' renamed by replacing _tmp with _SF, e.g. S-codre57-numre1203_tmp.pdf becomes
            ' S-codre57-numre1203_SF.pdf.
            If fichero.Length = 0 Then 'marca que no se ha podido sellar el fichero. Lo dejamos sin marca de sello y actualizamos el nombre
                IO.File.Delete(strruta & nombrefichero)
                Dim ficheroaux = Replace(strrutatmp, "_tmp", "_SF")
                IO.File.Move(strrutatmp, ficheroaux)
                esSellado = ficheroaux

            End If
            ' Both the stored Fichero value and the returned result are the full path, not just
            ' the name.
            nombrefichero = esSellado
            entrada.Fichero = esSellado 'Si no se ha podido sellar coge el fichero original

            entrada.FechaCaptura = fechacaptura
            entrada.Resumen = resumen
            entrada.DepEnt = delegacion
            entrada.USER_REG = usuario

            ' File.Delete does not throw when the file is already gone, which is the case once it
            ' was moved to _SF.
            System.IO.File.Delete(strrutatmp)

            entrada.Anio = anioActual

            entrada.NumeroRegistro = numeroregistro
            ' Fecha is today's date with no time part; FechaCaptura keeps the value from fechaiso.
            entrada.Fecha = System.DateTime.Now.Date
            entrada.FechaCaptura = fechacaptura
            entrada.Resumen = resumen
            Try
                entrada.DepEnt = delegacion
            Catch ex As Exception
                entrada.DepEnt = 0
            End Try
            entrada.USER_REG = usuario
            Try
                'Añadimos los datos a la BBddregistros conn = abog
                Try 'Si existe fecha la cogemos ( relativo a la fecha de entrada
                    fechacaptura = entrada.FechaCaptura
                Catch ex As Exception 'Capturamos la fecha de llegda del documento ( solo la sacamos para la fecha de entrada )
                    fechacaptura = Date.Now()
                End Try


                ' Each property is read inside its own Try, so one that throws on reading falls
                ' back to its default instead of aborting the insert. Defaults are 0 for the
                ' codes, 3 for Seguridad and "0" for EstadoElv.
                Dim OficinaEnt As Integer = 0
                Try
                    OficinaEnt = entrada.OficinaEnt
                Catch ex As Exception
                    OficinaEnt = 0
                End Try

                Dim DepEnt As Integer = 0
                Try
                    DepEnt = entrada.DepEnt
                Catch ex As Exception
                    DepEnt = 0
                End Try

                Dim TipoDocumento As Integer = 0
                Try
                    TipoDocumento = entrada.TipoDocumento
                Catch ex As Exception
                    TipoDocumento = 0
                End Try

                Dim Origen As Integer = 0
                Try
                    Origen = entrada.Origen
                Catch ex As Exception
                    Origen = 0
                End Try

                Dim EstadoElv As String = "0"
                Try
                    EstadoElv = entrada.EstadoElv
                Catch ex As Exception
                    EstadoElv = 0
                End Try

                Dim Seguridad As Integer = 3
                Try
                    Seguridad = entrada.Seguridad
                Catch ex As Exception
                    Seguridad = 3
                End Try

                Dim TipoOrigen As Integer = 0
                Try
                    TipoOrigen = entrada.TipoOrigen
                Catch ex As Exception
                    TipoOrigen = 0
                End Try


                Dim TipoFichero As Integer = 0
                Try
                    TipoFichero = entrada.TipoFichero
                Catch ex As Exception
                    TipoFichero = 0
                End Try

                Dim TipoRemitente As Integer = 0
                Try
                    TipoRemitente = entrada.TipoRemitente
                Catch ex As Exception
                    TipoRemitente = 0
                End Try

                Dim destino As String = ""

                ' Destino keeps at most its first 10 characters; a 14-character value keeps
                ' characters 0 to 9. A Nothing Destino makes Length throw, which leaves this block
                ' through its empty Catch before the insert command exists, so the insert below
                ' reports an error.
                If entrada.Destino.Length < 10 Then
                    Try
                        destino = entrada.Destino
                    Catch ex As Exception
                        destino = "0"
                    End Try
                Else

                    Try
                        destino = entrada.Destino.Substring(0, 10)
                    Catch ex As Exception
                        destino = "0"
                    End Try

                End If


                Dim ncoleg As Integer = 0
                Try
                    ncoleg = entrada.Ncoleg
                Catch ex As Exception
                    ncoleg = 0
                End Try

                Dim DNI As String = ""
                Try
                    DNI = entrada.DNI 'campo nif dni
                Catch ex As Exception
                    DNI = ""
                End Try
                ' Normalises a Nothing DNI to an empty string before it becomes a parameter.
                If (String.IsNullOrEmpty(DNI)) Then
                    DNI = ""
                End If


                Dim nexpnie As String = ""
                Try
                    nexpnie = entrada.NEXPNIE
                Catch ex As Exception
                    nexpnie = ""
                End Try

                Dim ApeNom As String = ""
                Try
                    ApeNom = entrada.ApeNom
                Catch ex As Exception
                    ApeNom = ""
                End Try

                Dim OrganoEnt As String = ""
                Try
                    OrganoEnt = entrada.OrganoEnt
                Catch ex As Exception
                    OrganoEnt = ""
                End Try

                Dim nombreOrgano As String = ""
                Try
                    nombreOrgano = entrada.NombreOrgano
                Catch ex As Exception
                    nombreOrgano = ""
                End Try

                Dim fecha As Date
                Try
                    fecha = entrada.Fecha
                Catch ex As Exception
                    fecha = System.DateTime.Now
                End Try

                Dim progentrada As String = ""
                Try
                    progentrada = entrada.ProgEntrada
                Catch ex As Exception
                    ' A ProgEntrada that throws on reading records the program as API.
                    progentrada = "API"
                End Try

                Dim user_reg As String = ""
                Try
                    user_reg = entrada.USER_REG
                Catch ex As Exception
                    ' A USER_REG that throws on reading falls back to the Windows account running
                    ' the process.
                    user_reg = System.Environment.UserName
                End Try

                ' The detail row goes through resConnectionString, the same store that holds the
                ' register row.
                conexion = New SqlConnection(My.Settings.resConnectionString)
                ' Twenty-four columns, each bound to a named parameter in the same order. Adding a
                ' column means extending both lists and adding its AddWithValue below.
                Dim sql As String = " INSERT INTO REGES.[dbo].[RegistroEntradaFicha] ([NumeroRegistro],[FechaCaptura],[OficinaEnt],[DepEnt],[TipoDocumento],[Origen],[EstadoElv]"
                sql = sql & ",[Seguridad],[TipoOrigen],[TipoFichero],[TipoRemitente],[Destino],[Ncoleg],[DNI],[NEXPNIE],[ApeNom],[OrganoEnt],[NombreOrgano]"
                sql = sql & ",[Fecha],[Fichero],[Resumen],[Anio],[ProgEntrada],[USER_REG])"
                sql = sql & " VALUES (@NumeroRegistro,@FechaCaptura,@OficinaEnt,@DepEnt,@TipoDocumento,@Origen,@EstadoElv,"
                sql = sql & "@Seguridad,@TipoOrigen,@TipoFichero,@TipoRemitente,@Destino,@Ncoleg,@DNI,"
                sql = sql & "@NEXPNIE,@ApeNom,@OrganoEnt,@NombreOrgano,@Fecha,@Fichero,@Resumen,"
                sql = sql & "@Anio,@ProgEntrada,@USER_REG)"

                sqlCmd = New SqlClient.SqlCommand(sql, conexion)
                sqlCmd.CommandType = CommandType.Text

                ' AddWithValue takes the SQL type from the .NET type of each value, so numeric
                ' values go in as integers and strings as nvarchar.
                sqlCmd.Parameters.AddWithValue("@NumeroRegistro", numeroregistro)

                Try
                    sqlCmd.Parameters.AddWithValue("@FechaCaptura", fechacaptura)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@FechaCaptura", fechacaptura)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@OficinaEnt", OficinaEnt)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@OficinaEnt", 0)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@DepEnt", DepEnt)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@DepEnt", 0)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@TipoDocumento", TipoDocumento)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@TipoDocumento", 0)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@Origen", Origen)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@Origen", 0)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@EstadoElv", EstadoElv)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@EstadoElv", 2004)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@Seguridad", Seguridad)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@Seguridad", 3)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@TipoOrigen", TipoOrigen)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@TipoOrigen", 1)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@TipoFichero", TipoFichero)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@TipoFichero", 1)
                End Try
                Try
                    sqlCmd.Parameters.AddWithValue("@TipoRemitente", TipoRemitente)
                Catch ex As Exception
                    sqlCmd.Parameters.AddWithValue("@TipoRemitente", 1)
                End Try
                sqlCmd.Parameters.AddWithValue("@Destino", destino)
                sqlCmd.Parameters.AddWithValue("@Ncoleg", ncoleg)
                sqlCmd.Parameters.AddWithValue("@DNI", DNI)
                sqlCmd.Parameters.AddWithValue("@NEXPNIE", nexpnie)
                sqlCmd.Parameters.AddWithValue("@ApeNom", ApeNom)
                sqlCmd.Parameters.AddWithValue("@OrganoEnt", OrganoEnt)
                sqlCmd.Parameters.AddWithValue("@NombreOrgano", nombreOrgano)
                sqlCmd.Parameters.AddWithValue("@Fecha", fecha)
                ' Rewrites a fixed network-folder prefix for the current year into a double
                ' backslash. A path that does not contain that exact text is stored unchanged.
                nombrefichero = Replace(nombrefichero, "\\nas.example\Registro\DATA\registros" & Date.Now.Year & "\entrada\\\", "\\")
                sqlCmd.Parameters.AddWithValue("@Fichero", nombrefichero)
                sqlCmd.Parameters.AddWithValue("@Resumen", resumen)
                sqlCmd.Parameters.AddWithValue("@Anio", anioActual)
                sqlCmd.Parameters.AddWithValue("@ProgEntrada", progentrada)
                sqlCmd.Parameters.AddWithValue("@USER_REG", user_reg)

                'Grabamos la información en la BD
                conexion.Close()


            Catch ex As Exception


            End Try

            Try

                conexion.Open()
                ' The command was built with the connection closed and is opened only for this
                ' insert. A failure is appended to the error text, so the call returns text
                ' instead of the path even though the files are already in place.
                sqlCmd.ExecuteNonQuery()
                conexion.Close()
            Catch exception1 As Exception
                strError = strError & " - Error añadiendo " & exception1.ToString
            End Try

            'save registro en un dojo del cliente
            Dim fichero2 As String
            ' Applies the same prefix rewrite for the two optional rows below.
            fichero2 = Replace(nombrefichero, "\\nas.example\Registro\DATA\registros" & Date.Now.Year & "\entrada\\\", "\\")

            'Insertamos el registro en la tabla FABOGADOSDOCUMENTOS

            Try
                ' The member-documents row is written only when Ncoleg is positive. The SQL is
                ' built by concatenation with single quotes doubled in each text value, and any
                ' failure is dropped silently.
                If entrada.Ncoleg > 0 Then
                    Dim insertadosier As String = ""

                    'OJO la ruta del fichero se le pasa ya convertida en pdf

                    insertadosier = "insert into [CAbogados].[dbo].[FABOGADOSDOCUMENTOS]  (ABOGADO,[ENTRADASALIDA],[ARCHIVO],[FECHAHORA],[RESUMEN])"
                    insertadosier = insertadosier & "VALUES (" & entrada.Ncoleg & ",'E','" & Replace(fichero2, "'", "''") & "','" & Replace(entrada.FechaCaptura, "'", "''") & "','" & Replace(entrada.Resumen, "'", "''") & "')"

                    icb.ExecSql(insertadosier)

                End If
            Catch ex As Exception
            End Try

            Try
                If entrada.NEXPNIE.Length > 0 Then
                    ' claveunica maps the case number to an id, and only a positive id produces
                    ' the FSENDFILEREGISTRO row against TbAsigna. A Nothing NEXPNIE throws on
                    ' Length and is swallowed like any other failure here.
                    Dim idIniciado = icb.claveunica(entrada.NEXPNIE)
                    ' Overwrites the usuario argument with the Windows account, so this row
                    ' records the process user, not the user passed in.
                    usuario = System.Environment.UserName
                    Dim computername As String = System.Environment.MachineName

                    If idIniciado > 0 Then
                        Dim insertafichero As String = "INSERT INTO [dbo].[FSENDFILEREGISTRO] ([TABLENAME],[TABLECLAVEUNICA],[FECHAHORA],[USERNAME],[COMPUTERNAME],[ARCHIVOWORD],[ARCHIVO],[PAGINA],[ENTRADASALIDA])"
                        insertafichero = insertafichero & "VALUES('TbAsigna', " & idIniciado & ",'" & Replace(entrada.FechaCaptura, "'", "''") & "','" & Replace(usuario, "'", "''") & "','" & computername & "','','" & Replace(fichero2, "'", "''") & "',0,'E') "
                        icb.ExecSql(insertafichero)


                    End If

                End If
            Catch ex As Exception

            End Try

            'Borramos el ultimo fichero escaneado

            Try

                System.IO.File.Delete(nombreescaneado)

            Catch ex As Exception

            End Try

            Try
                System.IO.File.Delete(strrutatmp)
            Catch ex As Exception

            End Try


            Try

                System.IO.File.Delete(strruta & nombreescaneado & ".pdf")

            Catch ex As Exception

            End Try
            Try

                ' Removes the unstamped copy from the register folder, leaving only the _F or _SF
                ' file there; the plain PDF remains in the originals folder.
                System.IO.File.Delete(strruta & nombreescaneado)

            Catch ex As Exception

            End Try


        Catch exception As Exception


            ' Any unhandled step lands here, after whatever rows and files were already written;
            ' the message is appended to earlier error text.
            strError = strError & " Error - Se ha producido una excepción: " & exception.Message
            blnError = 1
        End Try


        ' A clean run returns the full _F path. A failed code lookup followed by an otherwise
        ' successful run still returns only the error text.
        If Len(Trim(strError)) = 0 Then
            registrarPdfDoc = IIf(blnError = 0, nombrefichero, strError)
        Else
            registrarPdfDoc = strError
        End If


    End Function

    ''' <summary>
    ''' Calls the BusquedaParametros procedure with the key as varchar(50) and returns the valor
    ''' column of the first row. No row, or any failure, gives an empty string. Failures also raise
    ''' a modal message box that holds the calling thread until it is dismissed.
    ''' </summary>
    Public Function getParametro(clave As String) As String

        Dim resultado As String = ""

        Dim con As New SqlConnection(My.Settings.resConnectionString)
        Dim cmd As New SqlCommand("BusquedaParametros", con)
        cmd.CommandType = CommandType.StoredProcedure

        Dim parametroClave As SqlParameter = cmd.Parameters.Add("@clave", SqlDbType.VarChar, 50)
        parametroClave.Value = clave
        Dim dr As SqlDataReader

        Try
            con.Open()
            dr = cmd.ExecuteReader()

            If dr.HasRows = True Then
                dr.Read()
                resultado = dr("valor")
            End If
            dr.Close()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
        Finally
            con.Close()
            cmd.Dispose()
        End Try
        Return resultado
    End Function

    '--------------------------------------------------------------------------------------
    Private Sub pdftotext(codigoRegistro As Integer, nombrefichero As String)
        ' Runs pdftotext.exe from the folder held in the rutapdftotext parameter, writing to a
        ' randomly named temp file. It then stores the text against the register code as page 0.
        ' Errors are caught into a local and dropped, so the caller sees nothing.
        Dim pi As New ProcessStartInfo
        Dim textoOCR As String
        Dim ficheroNoUsado As String = nombreFicheroAleatorio()
        Try

            pi.FileName = Path.GetFullPath(getParametro("rutapdftotext") & "pdftotext.exe")
            ' Both paths are wrapped in double quotes, so spaces in folder names stay inside
            ' single arguments.
            pi.Arguments = """" & Path.GetFullPath(nombrefichero) & """ """ & Path.GetFullPath(Path.GetTempPath() & ficheroNoUsado) & """"
            pi.RedirectStandardError = True
            pi.RedirectStandardOutput = True
            pi.UseShellExecute = False
            pi.CreateNoWindow = True
            ' Waits for the tool to exit before reading; leerFichero adds its own wait of about
            ' ten seconds for the output file.
            Process.Start(pi).WaitForExit()

            textoOCR = leerFichero(Path.GetFullPath(Path.GetTempPath() & ficheroNoUsado))
            insertarDocumento(codigoRegistro, textoOCR, My.Settings.ConnectionString)

        Catch ex As Exception
            Dim strError As String = "Se ha producido una excepción: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Stores one text blob per call through RegistraDocumentoEntrada, always as page 0. A
    ''' connection or procedure failure is caught and dropped.
    ''' </summary>
    Private Sub insertarDocumento(ByVal codigoRegistro As Integer, ByVal textoOCR As String, ByVal cadenaconexion As String)
        Dim conector As SqlConnection = Nothing
        Dim comando As SqlCommand = Nothing

        Try

            conector = New SqlConnection(cadenaconexion)
            conector.Open()

            comando = New SqlCommand("RegistraDocumentoEntrada", conector)
            comando.CommandType = CommandType.StoredProcedure

            Dim parametro As SqlParameter
            parametro = comando.Parameters.Add("@codigoRegistro", SqlDbType.Int)
            parametro.Value = codigoRegistro
            parametro = comando.Parameters.Add("@numeroPagina", SqlDbType.Int)
            parametro.Value = 0
            parametro = comando.Parameters.Add("@contenido", SqlDbType.Text)
            parametro.Value = textoOCR

            comando.ExecuteNonQuery()
        Catch ex As Exception
            Dim strError As String = "Se ha producido una excepción: " & ex.Message
        Finally
            If comando IsNot Nothing Then comando.Dispose()
            conector.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the file, then joins its nonempty lines, deletes the file and returns the text. If
    ''' the file never appears, the returned value is the error message itself, which
    ''' insertarDocumento then stores as if it were content.
    ''' </summary>
    Private Function leerFichero(ByVal nombreFichero As String) As String
        Dim textoFichero As String = ""
        Dim contador As Integer = 0
        Dim strError As String = ""
        Dim blnError As Integer = 0

        ' Up to 21 pauses of 500 ms, about 10.5 seconds: contador starts at 0, and the test still
        ' passes at 20 before the last increment.
        While System.IO.File.Exists(nombreFichero) = False And contador <= 20
            contador = contador + 1
            Threading.Thread.Sleep(500)
        End While

        Dim lector As StreamReader

        If IO.File.Exists(nombreFichero) Then
            ' Encoding.Default with byte-order-mark detection, so a file that starts with a mark
            ' is read in the marked encoding instead.
            lector = New StreamReader(nombreFichero, System.Text.Encoding.Default, True)
            While lector.Peek <> -1
                Dim linea As String
                linea = lector.ReadLine
                ' Lines are concatenated with no separator, so lines "abc", "" and "def" give
                ' "abcdef", and words at line ends run together.
                If Not String.IsNullOrEmpty(linea) Then textoFichero = textoFichero & linea
            End While

            lector.Close()
            System.IO.File.Delete(nombreFichero)
        Else
            strError = "Error - No se puede guardar el OCR"
            blnError = 1
        End If

        Return IIf(blnError = 0, textoFichero, strError)
    End Function

    ''' <summary>
    ''' Concatenates three GetRandomFileName results with the dots removed. Each is an 8.3 name, so
    ''' the result has 33 lowercase letters and digits.
    ''' </summary>
    Private Function nombreFicheroAleatorio() As String
        Dim nombreFichero As String = ""
        Dim contador = 1
        Do
            nombreFichero = nombreFichero & Path.GetRandomFileName().Replace(".", "")
            contador = contador + 1
        Loop While contador <= 3
        Return nombreFichero
    End Function

    ''' <summary>
    ''' Same construction as nombreFicheroAleatorio; the 33-character value serves as the control
    ''' token that identifies a new register row.
    ''' </summary>
    Private Function controlAleatorio() As String
        Dim nombreFichero As String = ""
        Dim contador = 1
        Do
            nombreFichero = nombreFichero & Path.GetRandomFileName().Replace(".", "")
            contador = contador + 1
        Loop While contador <= 3
        Return nombreFichero
    End Function


    ''' <summary>
    ''' Inserts the base row into registrosentrada with borrado 0, storing the control token
    ''' received in the codigoregistro parameter. Returns OK or an error text.
    ''' </summary>
    Private Function registra(ficha As RegistroEntradaFicha, archivo As String, numeroregistro As Long, codigoregistro As String) As String
        Dim resultado As String
        Try
            Dim strError As String = ""
            Dim blnError As Integer = 0
            Dim codigoDepartamento As Integer

            Try
                codigoDepartamento = ficha.DepEnt
            Catch ex As Exception

                codigoDepartamento = 0
            End Try


            ' The register date is the moment of insertion, separate from the document date taken
            ' from FechaCaptura.
            Dim fecha As Date = Date.Now()
            Dim numeroExpediente As String
            Try
                ' An empty or Nothing NEXPNIE stores "0"; Nothing reaches the outer Catch through
                ' Length.
                If ficha.NEXPNIE.Length = 0 Then
                    numeroExpediente = "0"
                Else
                    Try

                        numeroExpediente = ficha.NEXPNIE

                    Catch ex As Exception
                        numeroExpediente = "0"
                    End Try
                End If
            Catch ex As Exception
                numeroExpediente = "0"
            End Try

            Dim procedencia As String
            Try

                ' Origen is read through Value and stored as text; when that throws, the row gets
                ' "0".
                procedencia = ficha.Origen.Value

            Catch ex As Exception
                procedencia = "0"
            End Try

            Dim remite As String
            Try

                remite = ficha.ApeNom

            Catch ex As Exception
                remite = "API"
            End Try

            Dim fechaDocumento As Date
            Try

                fechaDocumento = ficha.FechaCaptura

            Catch ex As Exception
                fechaDocumento = System.DateTime.Now
            End Try

            Dim resumenDocumento As String
            Try
                ' An empty or Nothing Resumen is replaced by the text Registro API.
                If ficha.Resumen.Length = 0 Then
                    resumenDocumento = "Registro API"
                Else
                    Try
                        resumenDocumento = ficha.Resumen
                    Catch ex As Exception
                        resumenDocumento = "Registro API"
                    End Try
                End If
            Catch ex As Exception
                resumenDocumento = "Registro API"
            End Try

            Dim registrocmd As SqlClient.SqlCommand
            Dim registroconn As SqlClient.SqlConnection
            registroconn = New SqlClient.SqlConnection(My.Settings.resConnectionString)


            Dim registrosetencia As String = "INSERT INTO REGES.dbo.registrosentrada (codigoDepartamento,fecha,numeroExpediente,numeroRegistro"
            registrosetencia = registrosetencia & ",procedencia,remite,fechaDocumento,resumenDocumento,control,borrado)"
            registrosetencia = registrosetencia & "VALUES  (@codigoDepartamento,@fecha,@numeroExpediente,@numeroRegistro,@procedencia"
            registrosetencia = registrosetencia & ",@remite,@fechaDocumento,@resumenDocumento,@control,@borrado)"

            registrocmd = New SqlClient.SqlCommand(registrosetencia, registroconn)

            registrocmd.CommandType = CommandType.Text

            registrocmd.Parameters.AddWithValue("@codigoDepartamento", codigoDepartamento)
            registrocmd.Parameters.AddWithValue("@fecha", fecha)
            registrocmd.Parameters.AddWithValue("@numeroExpediente", numeroExpediente)
            registrocmd.Parameters.AddWithValue("@numeroRegistro", numeroregistro)
            registrocmd.Parameters.AddWithValue("@procedencia", procedencia)
            registrocmd.Parameters.AddWithValue("@remite", remite)
            registrocmd.Parameters.AddWithValue("@fechaDocumento", fechaDocumento)
            registrocmd.Parameters.AddWithValue("@resumenDocumento", resumenDocumento)
            registrocmd.Parameters.AddWithValue("@control", codigoregistro)
            registrocmd.Parameters.AddWithValue("@borrado", 0)


            ' Close on a connection that was never opened does nothing, so in effect the pair only
            ' opens it.
            registroconn.Close()
            registroconn.Open()

            registrocmd.ExecuteNonQuery()
            registroconn.Close()
            resultado = "OK"
        Catch ex As Exception

            ' Any failure, including a failed open, returns this text. registrarPdfDoc notices it
            ' only through the missing control row.
            resultado = " - Error añadiendo"
        End Try

        Return resultado

    End Function

    ''' <summary>
    ''' Runs BusquedaCodigoDepartamento for the fixed user Sistema. Returns the first codigo as
    ''' text, "0" when no row comes back, or the error text on failure.
    ''' </summary>
    Private Function getCodigoDepartamento(ByVal cadenaconexion As String) As String
        Dim strError As String = ""
        Dim blnError As Integer = 0
        Dim codigoDepartamento As Long

        Dim conector As SqlConnection = New SqlConnection(cadenaconexion)
        Dim comando As SqlCommand = New SqlCommand("BusquedaCodigoDepartamento", conector)
        comando.CommandType = CommandType.StoredProcedure

        Dim usuarioPC As SqlParameter = comando.Parameters.Add("@usuario", SqlDbType.VarChar, 15)
        usuarioPC.Value = "Sistema"

        Dim selectedRow As SqlDataReader
        Try
            conector.Open()
            selectedRow = comando.ExecuteReader()
            If selectedRow.HasRows Then
                selectedRow.Read()
                codigoDepartamento = selectedRow("codigo")
            Else
                codigoDepartamento = 0
            End If
            selectedRow.Close()
        Catch ex As Exception
            strError = "Error - No se ha podido obtener el Código de Registro"
            blnError = 1
            codigoDepartamento = 0
        Finally
            conector.Close()
            comando.Dispose()
        End Try

        Return IIf(blnError = 0, codigoDepartamento, strError)
    End Function
    ''' <summary>
    ''' Reserves the next register number: takes the row lock, reads the stored value for the
    ''' current year and adds one, then writes that value back while clearing the lock. For a stored
    ''' 1202 it returns 1203 and leaves 1203 stored, so the next caller gets 1204.
    ''' </summary>
    Private Function getNumeroRegistroEntrada(ByVal cadenaconexion As String) As Long
        Dim numeroRegistro As Long = 0
        Dim strError As String = ""
        Dim blnError As Integer = 0
        Dim bloqueado As Boolean = False

        Try
            'bloquea y obtiene el numero de registro
            bloqueaNumeroRegistroEntrada(cadenaconexion)
            bloqueado = True

            Dim sql As String = "SELECT valor FROM Parametros WHERE clave = 'registroentrada" & Year(Now) & "';"

            ' The lock is a flag in the row, not a transaction, so it holds across the separate
            ' connections used for locking, reading and unlocking.
            Dim connectorOBT As SqlConnection = New SqlConnection(cadenaconexion)
            connectorOBT.Open()
            Dim comandoOBT As SqlCommand = New SqlCommand(sql, connectorOBT)

            Dim lector As SqlDataReader
            lector = comandoOBT.ExecuteReader()
            If lector.HasRows Then
                lector.Read()
                ' lector(0) is an Object, so the addition relies on late-bound conversion of the
                ' stored value.
                numeroRegistro = lector(0) + 1
            Else
                strError = "No se puede obtener un número de registro"
                blnError = 1
            End If

            comandoOBT.Dispose()
            connectorOBT.Close()
            lector.Close()

        Catch ex As Exception
            strError = "Se ha producido una excepción: " & ex.Message
            blnError = 1
        End Try

        'desbloquear activo, si se llegó a bloquear
        If bloqueado Then desbloqueaNumeroRegistroEntrada(numeroRegistro, cadenaconexion)

        Return IIf(blnError = 0, numeroRegistro, strError)
    End Function

    ''' <summary>
    ''' Acts as a lock on the yearly counter row. The UPDATE only matches while bloqueado = 0, so a
    ''' row count above zero means this caller has taken the lock. The loop retries with no pause
    ''' and no limit until whoever holds the lock clears it, and ends at once when the year's row
    ''' does not exist. A failure is passed on to the caller, which then holds no lock.
    ''' </summary>
    Private Sub bloqueaNumeroRegistroEntrada(ByVal cadenaconexion As String)
        Dim bloqueado As Boolean = False
        Try
            ' The key is built from the current year, so each year needs its own registroentrada
            ' row in Parametros before numbers can be issued.
            Dim sql As String = "UPDATE Parametros SET bloqueado = 1 WHERE clave = 'registroentrada" & Year(Now) & "' AND bloqueado = 0;"
            Dim connector As SqlConnection = New SqlConnection(cadenaconexion)
            connector.Open()
            Dim comando As SqlCommand = New SqlCommand(sql, connector)
            Dim existe As New SqlCommand("SELECT COUNT(*) FROM Parametros WHERE clave = @clave;", connector)
            existe.Parameters.AddWithValue("@clave", "registroentrada" & Year(Now))
            ' Each pass re-checks that the row exists, so a row removed mid-wait also ends the
            ' loop without a lock.
            While Not bloqueado AndAlso existe.ExecuteScalar() > 0
                bloqueado = (comando.ExecuteNonQuery() > 0)
            End While
            comando.Dispose()
            connector.Close()
        Catch ex As Exception
            Dim strError As String = "Se ha producido una excepción: " & ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes the new counter value and clears the lock in one statement. It only matches a row
    ''' that is still locked. When the read failed, numeroRegistro is still 0 and the stored value
    ''' is left as it is.
    ''' </summary>
    Private Function desbloqueaNumeroRegistroEntrada(ByVal numeroRegistro As Long, ByVal cadenaconexion As String) As Long
        Dim desbloqueado As Long = 0
        Try
            ' numeroRegistro 1203 gives SET valor = 1203, while 0 gives SET valor = valor. Errors
            ' are caught and dropped, so the caller cannot tell whether the flag was cleared, and
            ' the returned value is always 0.
            Dim sql As String = "UPDATE Parametros SET valor = " & IIf(numeroRegistro = 0, "valor", numeroRegistro) & ", bloqueado = 0 WHERE clave = 'registroentrada" & Year(Now) & "' AND bloqueado = 1;"
            Dim connector As SqlConnection = New SqlConnection(cadenaconexion)
            connector.Open()
            Dim comando As SqlCommand = New SqlCommand(sql, connector)
            comando.ExecuteNonQuery()
            comando.Dispose()
            connector.Close()
        Catch ex As Exception
            Dim strError As String = "Se ha producido una excepción: " & ex.Message
        End Try
        Return desbloqueado
    End Function

    '--------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------
    'convierte de tiff a pdf
    Private Function ConvertirTifPdf(ByVal nombrepdf As String, ByVal imagen As String) As String
        'create new document
        Dim doc = New iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 5, 5, 5, 5)
        ' The FileStream creates the PDF file at once, before any page is written.
        Dim ns = New FileStream(nombrepdf, FileMode.Create)
        Dim writer = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, ns)

        Dim bitmap = New System.Drawing.Bitmap(imagen)

        ' Counts frames along the page dimension: 1 for a single-page TIFF, n for an n-page one.
        Dim frameNum As Integer = bitmap.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)

        doc.Open()
        Dim cb As iTextSharp.text.pdf.PdfContentByte = writer.DirectContent

        For frame As Integer = 0 To frameNum - 1

            bitmap.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, frame)
            Dim bmp As New MemoryStream()
            ' Each frame is re-encoded as BMP in memory, because the image is handed to iTextSharp
            ' as bytes.
            bitmap.Save(bmp, System.Drawing.Imaging.ImageFormat.Bmp)
            Dim image As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(bmp.ToArray())
            ' Scales to physical size. A 200 dpi frame is scaled to 36 percent, since 72 / 200 ×
            ' 100 = 36. Only DpiX is used, for both axes.
            image.ScalePercent((72 / image.DpiX) * 100)
            ' Positions count from the bottom-left corner, so each frame sits 5 points in from the
            ' bottom and left edges of the A4 page.
            image.SetAbsolutePosition(5, 5)
            cb.AddImage(image)

            ' A new page follows every frame of a multi-page file; a single-frame file stays on
            ' one page.
            If frameNum > 1 Then
                doc.NewPage()
            End If
        Next
        ' Closing the document finishes the PDF output; the source bitmap is released only
        ' afterwards.
        doc.Close()
        bitmap.Dispose()
        Return nombrepdf
    End Function

    'convierte de jpg a pdf
    Private Function ConvertirjpgPdf(ByVal nombrepdf As String, ByVal imagen As String) As String

        ' Crear el documento PdfSharp
        Dim document As PdfSharp.Pdf.PdfDocument = New PdfSharp.Pdf.PdfDocument()

        ' Añadir una página al nuevo documento
        document.Pages.Add(New PdfSharp.Pdf.PdfPage())

        ' Obtener un objeto XGraphics para la edición
        Dim xgr As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(document.Pages(0))

        ' Cargar una imagen
        Dim xImage As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromFile(imagen)

        ' Se muestra la imagen
        xgr.DrawImage(xImage, 0, 0)
        ' The image is drawn from the top-left corner at its natural size on a single page of
        ' default size. Any part beyond the page edges is not visible.
        xgr.Dispose()
        xImage.Dispose()

        ' Guardar el documento
        document.Save(nombrepdf)
        ' ...y cerrarlo
        document.Close()
        ' Returns the path it was given; the caller ignores it and polls for the file instead.
        Return nombrepdf
    End Function


End Class
End Namespace
