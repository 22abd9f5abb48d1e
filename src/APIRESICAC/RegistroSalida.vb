' Registers an outgoing document and stores it as a stamped PDF. registrarsalida first reserves
' the next yearly register number from the Parametros table, holding a lock flag while it reads
' and writes it. It then inserts a registrossalida row tagged with a random control string and
' reads back that row's Codigo. Next it copies the source into the originals folder, turning Word,
' TIFF and JPG/GIF/PNG files into PDF with the converters below. The PDF is copied to the register
' folder and stamped, and either the stamped or the unstamped file is kept. Finally the metadata
' is written to RegistroSalidaFicha, with optional rows linking the file to a lawyer and to a case
' file, and the method returns the file path or an error text.
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Data.SqlClient
Imports Aspose.Words
Imports ApiRes_2.APIRESICAC
Imports System.Data.OleDb
Imports System.Data
Imports System.Drawing.Imaging
Imports System.IO

Namespace APIRESICAC
''' <summary>
''' Holds the output-register workflow and its helpers. Each call opens and closes its own
''' connections. The only cross-call state is the Parametros row whose key is registrosalida
''' followed by the four-digit current year; its valor and bloqueado columns act as a shared counter
''' and lock.
''' </summary>
Public Class RegistroSalida
    Dim lngNumeroRegistro As Long
    Dim strNumeroExpediente As String
    ''' <summary>
    ''' Returns the full path of the stored PDF on success, or one of the error texts built below.
    ''' The steps run in a fixed order: read the paths, reserve the number, insert the
    ''' registrossalida row, find its code, convert and stamp the file, then write the metadata.
    ''' Once the number is reserved it is not given back, whatever fails later. salida is filled in
    ''' by this method and then read back for the insert.
    ''' </summary>
    Public Function registrarsalida(ByVal salida As RegistroSalidaFicha, ByVal ficherooriginal As String, ByVal resumen As String, ByVal delegacion As Integer, ByVal remite As String, usuario As String, Optional tiporeg As String = "N") As String
        Dim strerror As String = ""
        Dim marcaerror As Integer = 0
        Dim objBBDD As New ApiRes_2.connabog
        Dim sql As String = ""
        Dim carpetaRaiz, erroresRegistro As String
        Try
            ' Row 0, column 0 is CarpetaRaiz, which replaces the R: drive in the paths read below.
            ' If this read fails, erroresRegistro is set, and the method returns that text instead
            ' of the file path even when the document is stored.
            sql = "SELECT [CarpetaRaiz],[RutaCertificado],[ClaveCertificado],[salt],[borrado] FROM [REGES].[dbo].[General]"
            Dim dts As DataSet = objBBDD.CreateDataSet(sql)
            carpetaRaiz = dts.Tables(0).Rows(0).Item(0)
        Catch ex As Exception
            erroresRegistro = "Error - acceos a BBDD"
        End Try
        Dim archivoOriginal As New System.IO.FileInfo(ficherooriginal)
        ' The key is the parameter name followed by the current four-digit year, so each year
        ' reads its own folders. The value is upper-cased so that a stored r: also matches the
        ' Replace below. Paths are later joined directly to file names and to documentos\ or
        ' Imagenes\, so each stored value must end with a backslash.
        Dim rutaoriginalessalida As String = getParametro("rutaoriginalessalida" + Year(Now).ToString, My.Settings.ConnectionString).ToUpper
        Dim rutaregistrossalida As String = getParametro("rutaregistrossalida" + Year(Now).ToString, My.Settings.ConnectionString).ToUpper
        'si la versión es la productiva obtenemos la ruta productiva.
        rutaoriginalessalida = rutaoriginalessalida.Replace("R:", carpetaRaiz)
        rutaregistrossalida = rutaregistrossalida.Replace("R:", carpetaRaiz)
        Dim intContadorBucle As Integer = 0
        ' registra does not return the new row's identity. This random string is written into the
        ' row's control column so that the SELECT below can find the same row again.
        Dim strcontrol As String = controlAleatorio()
        Dim lngNumRegistro As Long
        Try
            ' The counter is locked, read, incremented and unlocked inside this call. When the
            ' read fails, the error text cannot be converted to Long, so the call throws and this
            ' Catch turns the exception into the returned error.
            lngNumRegistro = getNumeroRegistrosalida(My.Settings.ConnectionString)
        Catch ex As Exception
            Return "Error - Se ha producido una excepción: " & ex.Message
        End Try
        ' registra inserts the registrossalida row and returns "KO" only when its insert throws.
        ' It returns no code, which is why the lookup by control follows.
        Dim strRegistro As String = registra(archivoOriginal, resumen, delegacion, remite, lngNumRegistro, strcontrol)
        If strRegistro = "KO" Then Return "Error - No se ha podido obtener el Código de Registro"
        Dim bbddRes As New SqlConnection(My.Settings.ConnectionString)
        Dim intcodigo As Integer = 0
        ' Opening is retried once. A second failure is not caught here and leaves registrarsalida
        ' as an exception.
        Try
            bbddRes.Open()
        Catch ex As Exception
            bbddRes.Close()
            bbddRes.Open()
        End Try
        Dim comando As New SqlCommand("SELECT Codigo, Fecha FROM Registrossalida WHERE control = @control", bbddRes)
        comando.Parameters.AddWithValue("@control", strcontrol)
        Dim lector As SqlDataReader = comando.ExecuteReader
        ' When no row has this control value, intcodigo stays 0 and every file name carries
        ' codre0.
        If lector.HasRows Then
            lector.Read()
            intcodigo = lector.Item("codigo")
        End If
        lector.Close()
        bbddRes.Close()

        Dim origen As String = ficherooriginal
        Dim strFechaHora As String = Format(Now, "yyyyMMddHHmmss")
        Dim strAnio As String = Year(Now)
        ' The names follow the pattern yyyyMMddHHmmss-codre<Codigo>-numre<number>. The suffixes
        ' are .pdf for the plain copy, _F.pdf for the stamped file, _SF.pdf for the unstamped
        ' fallback and tmp.pdf for destFirmat. All of them share one timestamp, so a rerun in the
        ' same second with the same code and number reuses the names.
        Dim nombreIMG As String = strFechaHora & "-codre" & intcodigo & "-numre" & lngNumRegistro & ".pdf"
        Dim nombrefichero As String = strFechaHora & "-codre" & intcodigo & "-numre" & lngNumRegistro
        Dim nombreIMGFirmat As String = nombrefichero & "_F.pdf"
        Dim destFirmat As String = rutaregistrossalida & nombrefichero & "tmp.pdf"
        'traer fecha ISO desde el TUR
        Dim traerfechaiso As New CYROBEXProc
        ' This ISO timestamp becomes salida.FechaCaptura. It is also written, with quotes doubled,
        ' into the lawyer and case-file link rows.
        Dim fechaISO As String = traerfechaiso.fechaiso()
        'Si el fichero origen existe.
        Try
            If File.Exists(origen) Then
                ' Extensions are compared in upper case, so .Docx and .docx both match. The
                ' untouched original is kept under documentos\, and Aspose converts the source
                ' path, not the copy, into the PDF under the originals folder.
                If Path.GetExtension(origen).ToUpper = ".DOCX" Or Path.GetExtension(origen).ToUpper = ".DOC" Then
                    ' This two-argument File.Copy does not overwrite. An existing target throws,
                    ' and the outer Catch returns the error.
                    System.IO.File.Copy(archivoOriginal.FullName, rutaoriginalessalida & "documentos\" & nombrefichero & Path.GetExtension(origen))
                    ' Polls every half second with no limit until the copy is visible. A copy that
                    ' never appears keeps the method here.
                    Do While Not File.Exists(rutaoriginalessalida & "documentos\" & nombrefichero & Path.GetExtension(origen))
                        Application.DoEvents() 'Será el bucle que usted ha definido
                        Threading.Thread.Sleep(500)
                    Loop

                    Dim converter As New Aspose.Words.Document(origen)
                    converter.SaveToPdf(rutaoriginalessalida & nombreIMG)
                End If
                ' A PDF source needs no conversion; it is copied straight to the PDF name.
                If Path.GetExtension(origen).ToUpper = ".PDF" Then
                    System.IO.File.Copy(origen, rutaoriginalessalida & nombreIMG)
                End If

                ' For TIFF the original is kept under Imagenes\. ConvertirTifPdf writes one PDF
                ' page per TIFF frame.
                If Path.GetExtension(origen).ToUpper = ".TIF" Or Path.GetExtension(origen).ToUpper = ".TIFF" Then
                    System.IO.File.Copy(origen, rutaoriginalessalida & "Imagenes\" & nombrefichero & Path.GetExtension(origen))
                    ConvertirTifPdf(rutaoriginalessalida & nombreIMG, origen)
                    Do While Not File.Exists(rutaoriginalessalida & nombreIMG)
                        Application.DoEvents() 'Será el bucle que usted ha definido
                        Threading.Thread.Sleep(500)
                        intContadorBucle = intContadorBucle + 1
                    Loop
                    Do While Not File.Exists(rutaoriginalessalida & "Imagenes\" & nombrefichero & Path.GetExtension(origen))
                        Application.DoEvents() 'Será el bucle que usted ha definido
                        Threading.Thread.Sleep(500)
                    Loop
                End If

                ' GIF and PNG go through the same single-page converter as JPG. Any extension not
                ' named in these branches, .JPEG for example, produces no PDF and is caught by the
                ' existence check below.
                If Path.GetExtension(origen).ToUpper = ".JPG" Or Path.GetExtension(origen).ToUpper = ".GIF" Or Path.GetExtension(origen).ToUpper = ".PNG" Then
                    ConvertirjpgPdf(rutaoriginalessalida & nombreIMG, origen)
                    System.IO.File.Copy(origen, rutaoriginalessalida & "Imagenes\" & nombrefichero & Path.GetExtension(origen))
                    Do While Not File.Exists(rutaoriginalessalida & nombreIMG)
                        Application.DoEvents() 'Será el bucle que usted ha definido
                        Threading.Thread.Sleep(500)
                        intContadorBucle = intContadorBucle + 1
                    Loop
                    Do While Not File.Exists(rutaoriginalessalida & "Imagenes\" & nombrefichero & Path.GetExtension(origen))
                        Application.DoEvents() 'Será el bucle que usted ha definido
                        Threading.Thread.Sleep(500)
                    Loop
                End If
                'Comprobar que existe el fichero en formato PDF.
                If Not File.Exists(rutaoriginalessalida & nombrefichero & ".pdf") Then
                    ' nombrefichero & ".pdf" is the same name as nombreIMG. Reaching this line
                    ' means no branch above produced a PDF, so no stamping or metadata step runs.
                    strerror = "No se ha podido registrar el documento. No existe la ruta o el fichero"
                    marcaerror = 1
                Else
                    ' Stamping works on a copy in the register folder, so the PDF in the originals
                    ' folder stays unstamped.
                    System.IO.File.Copy(rutaoriginalessalida & nombreIMG, rutaregistrossalida & nombreIMG)
                    Do While Not File.Exists(rutaregistrossalida & nombreIMG)
                        Application.DoEvents() 'Será el bucle que usted ha definido
                        Threading.Thread.Sleep(500)
                        intContadorBucle = intContadorBucle + 1
                    Loop
                    'Ponemos sello del registro para salida
                    Dim sello As New CYROBEXProc
                    ' The stamped output is expected at rutaregistrossalida & nombreIMGFirmat (the
                    ' _F.pdf name). destFirmat is the tmp.pdf path used by the fallback below.
                    sello.selloRegistro(rutaregistrossalida & nombreIMG, destFirmat, lngNumRegistro, "salida", rutaregistrossalida & nombreIMGFirmat, "", Nothing, 14.0F, Nothing, 100.0F, 0.0F)
                End If
                'Si no se ha generado el fichero sellado almenos lo que hay que guardar el que se ha generado.
                Try
                    Dim archivosellado As New System.IO.FileInfo(rutaregistrossalida & nombreIMGFirmat)
                    ' A stamped file under 6000 bytes counts as a failed stamp. It is deleted, and
                    ' destFirmat is moved into its place under the _SF name. When the file is
                    ' missing, FileInfo.Length throws, and the Catch below takes the same
                    ' fallback.
                    If Not File.Exists(rutaregistrossalida & nombreIMGFirmat) Or archivosellado.Length < 6000 Then
                        File.Delete(rutaregistrossalida & nombreIMGFirmat)
                        System.IO.File.Move(destFirmat, rutaregistrossalida & nombrefichero & "_SF.pdf")
                        nombreIMGFirmat = nombrefichero & "_SF.pdf"
                    End If
                Catch ex As Exception
                    File.Delete(rutaregistrossalida & nombreIMGFirmat)
                    System.IO.File.Move(destFirmat, rutaregistrossalida & nombrefichero & "_SF.pdf")
                    nombreIMGFirmat = nombrefichero & "_SF.pdf"
                End Try
                ' If the register folder holds neither the stamped nor the _SF file, destFirmat is
                ' moved into the originals folder under the _SF name.
                If Not File.Exists(rutaregistrossalida & nombreIMGFirmat) Then
                    System.IO.File.Move(destFirmat, rutaoriginalessalida & nombrefichero & "_SF.pdf")
                    nombreIMGFirmat = nombrefichero & "_SF.pdf"
                End If

                Try
                    ' Errors are ignored here because destFirmat has usually been moved already by
                    ' the fallback.
                    System.IO.File.Delete(destFirmat)
                Catch ex As Exception
                End Try

                Try
                    ' Removes the unstamped copy from the register folder, leaving only the _F or
                    ' _SF file there.
                    System.IO.File.Delete(rutaregistrossalida & nombreIMG)
                Catch ex As Exception
                End Try

                ' These values are written onto the caller's object and then read back by the
                ' guarded copies below.
                salida.ANIO = strAnio
                salida.NumeroRegistro = lngNumRegistro
                salida.FICHERO = rutaregistrossalida & nombreIMGFirmat
                salida.FechaCaptura = fechaISO
                salida.RESUMEN = resumen
                salida.DepSalida = delegacion
                salida.USER_REG = usuario
                'Actualizamos los metadatos //// AQUI GRABAMOS EL REGISTRO CON EL DOCUMENTO AGREGADO.
                Try
                    'Desarrollamos el procedimiento de grabación para cada uno de los ficheros
                    bbddRes = New SqlConnection(My.Settings.ConnectionString)
                    ' Each field is read inside its own Try, so a failing property read gives a
                    ' default instead of stopping the insert. The defaults are 0 for most
                    ' integers, 3 for Seguridad and TipoRemitente, 1 for TipoFichero, "0" for
                    ' Destino, "2004" for EstadoElv, the Windows user name for USUARIO and
                    ' USER_REG, "API" for PROGRAMASALIDA and "" for the other texts.
                    Try
                        fechaISO = salida.FechaCaptura
                    Catch ex As Exception
                        fechaISO = Date.Now
                    End Try

                    Dim intOficinaSal As Integer
                    Try
                        intOficinaSal = salida.OficinaSal
                    Catch ex As Exception
                        intOficinaSal = 0
                    End Try

                    Dim intDepSalida As Integer
                    Try
                        intDepSalida = salida.DepSalida
                    Catch ex As Exception
                        intDepSalida = 0
                    End Try

                    Dim intTipoDocumento As Integer
                    Try
                        intTipoDocumento = salida.TipoDocumento
                    Catch ex As Exception
                        intTipoDocumento = 0
                    End Try

                    Dim strUSUARIO As String
                    Try
                        ' Texts are cut to their column lengths: 50 for USUARIO, Destino and
                        ' PROGRAMASALIDA; 20 for EstadoElv; 9 for DNI; 11 for EXPNIE; 70 for
                        ' ApeNom and NombreOrgano. A Nothing value throws on .Length and falls to
                        ' the outer default. For example, a 12-character DNI keeps its first 9
                        ' characters.
                        If salida.USUARIO.Length > 50 Then
                            Try
                                strUSUARIO = salida.USUARIO.Substring(0, 50)
                            Catch ex As Exception
                                strUSUARIO = System.Environment.UserName
                            End Try
                        Else
                            Try
                                strUSUARIO = salida.USUARIO
                            Catch ex As Exception
                                strUSUARIO = System.Environment.UserName
                            End Try
                        End If
                    Catch ex As Exception
                        strUSUARIO = System.Environment.UserName
                    End Try

                    Dim strDestino As String
                    Try
                        If salida.Destino.Length > 50 Then
                            Try
                                strDestino = salida.Destino.Substring(0, 50)
                            Catch ex As Exception
                                strDestino = "0"
                            End Try
                        Else
                            Try
                                strDestino = salida.Destino
                            Catch ex As Exception
                                strDestino = "0"
                            End Try
                        End If
                    Catch ex As Exception
                        strDestino = "0"
                    End Try

                    Dim strEstadoElv As String
                    Try
                        If salida.EstadoElv.ToString.Length > 20 Then
                            Try
                                strEstadoElv = salida.EstadoElv.ToString.Substring(0, 20)
                            Catch ex As Exception
                                ' The integer 2004 is assigned to a String, so the stored default
                                ' is the text "2004".
                                strEstadoElv = 2004
                            End Try
                        Else
                            Try
                                strEstadoElv = salida.EstadoElv
                            Catch ex As Exception
                                strEstadoElv = 2004
                            End Try
                        End If
                    Catch ex As Exception
                        strEstadoElv = 2004
                    End Try

                    Dim intSeguridad As Integer
                    Try
                        intSeguridad = salida.Seguridad
                    Catch ex As Exception
                        intSeguridad = 3
                    End Try

                    Dim intTipoOrigen As Integer
                    Try
                        intTipoOrigen = salida.TipoOrigen
                    Catch ex As Exception
                        intTipoOrigen = 0
                    End Try

                    Dim intTipoFichero As Integer
                    Try
                        intTipoFichero = salida.TipoFichero
                    Catch ex As Exception
                        intTipoFichero = 1
                    End Try

                    Dim intTipoRemitente As Integer
                    Try
                        intTipoRemitente = salida.TipoRemitente
                    Catch ex As Exception
                        intTipoRemitente = 3
                    End Try

                    Dim intNcoleg As Integer
                    Try
                        intNcoleg = salida.Ncoleg
                    Catch ex As Exception
                        intNcoleg = 0
                    End Try

                    Dim strDNI As String
                    Try
                        If salida.DNI.Length > 9 Then
                            Try
                                strDNI = salida.DNI.Substring(0, 9)
                            Catch ex As Exception
                                strDNI = ""
                            End Try
                        Else
                            Try
                                strDNI = salida.DNI
                            Catch ex As Exception
                                strDNI = ""
                            End Try
                        End If
                    Catch ex As Exception
                        strDNI = ""
                    End Try

                    Dim strApeNom As String
                    Try
                        If salida.ApeNom.Length > 70 Then
                            Try
                                strApeNom = salida.ApeNom.Substring(0, 70)
                            Catch ex As Exception
                                strApeNom = ""
                            End Try
                        Else
                            Try
                                strApeNom = salida.ApeNom
                            Catch ex As Exception
                                strApeNom = ""
                            End Try
                        End If
                    Catch ex As Exception
                        strApeNom = ""
                    End Try

                    Dim strEXPNIE As String
                    Try
                        If salida.EXPNIE.Length > 11 Then
                            Try
                                strEXPNIE = salida.EXPNIE.Substring(0, 11)
                            Catch ex As Exception
                                strEXPNIE = ""
                            End Try
                        Else
                            Try
                                strEXPNIE = salida.EXPNIE
                            Catch ex As Exception
                                strEXPNIE = ""
                            End Try
                        End If
                    Catch ex As Exception
                        strEXPNIE = ""
                    End Try

                    Dim strProgramaSalida As String
                    Try
                        If salida.PROGRAMASALIDA.Length > 50 Then
                            Try
                                strProgramaSalida = salida.PROGRAMASALIDA.Substring(0, 50)
                            Catch ex As Exception
                                strProgramaSalida = "API"
                            End Try
                        Else
                            Try
                                strProgramaSalida = salida.PROGRAMASALIDA
                            Catch ex As Exception
                                strProgramaSalida = "API"
                            End Try
                        End If
                    Catch ex As Exception
                        strProgramaSalida = "API"
                    End Try

                    Dim strNombreOrgano As String
                    Try
                        If salida.NombreOrgano.Length > 70 Then
                            Try
                                strNombreOrgano = salida.NombreOrgano.Substring(0, 70)
                            Catch ex As Exception
                                strNombreOrgano = ""
                            End Try
                        Else
                            Try
                                strNombreOrgano = salida.NombreOrgano
                            Catch ex As Exception
                                strNombreOrgano = ""
                            End Try
                        End If
                    Catch ex As Exception
                        strNombreOrgano = ""
                    End Try

                    Dim strUSER_REG As String
                    Try
                        strUSER_REG = salida.USER_REG
                    Catch ex As Exception
                        strUSER_REG = System.Environment.UserName
                    End Try

                    ' The 22 columns listed here must stay in the same order as the 22
                    ' placeholders in VALUES. Each placeholder needs a matching AddWithValue
                    ' below.
                    Dim consulta As String = " INSERT INTO REGES.dbo.RegistroSalidaFicha(NumeroRegistro,FechaCaptura,OficinaSal,DepSalida,TipoDocumento,USUARIO,Destino,EstadoElv,"
                    consulta += " Seguridad,TipoOrigen,TipoFichero,TipoRemitente,Ncoleg,DNI,ApeNom,EXPNIE,FICHERO,PROGRAMASALIDA,RESUMEN,ANIO,NombreOrgano,USER_REG) "
                    consulta += " VALUES(@NumeroRegistro,@FechaCaptura,@OficinaSal,@DepSalida,@TipoDocumento,@USUARIO,@Destino,@EstadoElv,"
                    consulta += "@Seguridad,@TipoOrigen,@TipoFichero,@TipoRemitente,@Ncoleg,@DNI,@ApeNom,@EXPNIE,@FICHERO,@PROGRAMASALIDA,@RESUMEN,@ANIO,@NombreOrgano,@USER_REG)"
                    Dim comando2 As New SqlCommand(consulta, bbddRes)
                    comando2.CommandType = CommandType.Text
                    ' The register number is added without a guard. Every later parameter is
                    ' wrapped so that a failure there adds DBNull instead, except NombreOrgano,
                    ' whose fallback is "OMITIDO".
                    comando2.Parameters.AddWithValue("@NumeroRegistro", lngNumRegistro)
                    Try
                        comando2.Parameters.AddWithValue("@FechaCaptura", fechaISO)
                    Catch
                        comando2.Parameters.AddWithValue("@FechaCaptura", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@OficinaSal", intOficinaSal)
                    Catch
                        comando2.Parameters.AddWithValue("@OficinaSal", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@DepSalida", intDepSalida)
                    Catch
                        comando2.Parameters.AddWithValue("@DepSalida", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@TipoDocumento", intTipoDocumento)
                    Catch
                        comando2.Parameters.AddWithValue("@TipoDocumento", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@USUARIO", usuario)
                    Catch
                        comando2.Parameters.AddWithValue("@USUARIO", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@Destino", strDestino)
                    Catch
                        comando2.Parameters.AddWithValue("@Destino", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@EstadoElv", strEstadoElv)
                    Catch
                        comando2.Parameters.AddWithValue("@EstadoElv", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@Seguridad", intSeguridad)
                    Catch
                        comando2.Parameters.AddWithValue("@Seguridad", DBNull.Value)
                    End Try

                    Try
                        comando2.Parameters.AddWithValue("@TipoOrigen", intTipoOrigen)
                    Catch
                        comando2.Parameters.AddWithValue("@TipoOrigen", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@TipoFichero", intTipoFichero)
                    Catch
                        comando2.Parameters.AddWithValue("@TipoFichero", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@TipoRemitente", intTipoRemitente)
                    Catch
                        comando2.Parameters.AddWithValue("@TipoRemitente", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@Ncoleg", intNcoleg)
                    Catch
                        comando2.Parameters.AddWithValue("@Ncoleg", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@DNI", strDNI)
                    Catch
                        comando2.Parameters.AddWithValue("@DNI", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@ApeNom", strApeNom)
                    Catch
                        comando2.Parameters.AddWithValue("@ApeNom", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@EXPNIE", strEXPNIE)
                    Catch
                        comando2.Parameters.AddWithValue("@EXPNIE", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@FICHERO", rutaregistrossalida & nombreIMGFirmat)
                    Catch
                        comando2.Parameters.AddWithValue("@FICHERO", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@PROGRAMASALIDA", strProgramaSalida)
                    Catch
                        comando2.Parameters.AddWithValue("@PROGRAMASALIDA", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@RESUMEN", resumen)
                    Catch
                        comando2.Parameters.AddWithValue("@RESUMEN", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@ANIO", strAnio)
                    Catch
                        comando2.Parameters.AddWithValue("@ANIO", DBNull.Value)
                    End Try
                    Try
                        comando2.Parameters.AddWithValue("@NombreOrgano", strNombreOrgano)
                    Catch
                        comando2.Parameters.AddWithValue("@NombreOrgano", "OMITIDO")
                    End Try

                    Try
                        comando2.Parameters.AddWithValue("@USER_REG", strUSER_REG)
                    Catch
                        comando2.Parameters.AddWithValue("@USER_REG", DBNull.Value)
                    End Try
                    ' The connection is opened only after every parameter is built, so it stays
                    ' open just for the single ExecuteNonQuery.
                    bbddRes.Open()

                    comando2.ExecuteNonQuery()
                    bbddRes.Close()
                Catch ex As Exception
                    ' A failed insert is only added to erroresRegistro. The files stay in place, and
                    ' the method returns this text instead of the path.
                    erroresRegistro += "Error - acceso a Fichero"
                End Try
                'anotamos el movimiento manual en el colegiado si el expedientes contiene numero de codcolegiado.
                If salida.Ncoleg > 0 Then
                    ' Runs only for a positive Ncoleg. It adds an 'S' (salida) row for that lawyer
                    ' through connabog.ExecSql. The SQL is built by concatenation, with single
                    ' quotes doubled in the path, date and summary. Ncoleg is read directly from
                    ' salida here, so an exception goes to the outer Catch.
                    Dim strinsertarMovimiento As String = "insert into [CAbogados].[dbo].[FABOGADOSDOCUMENTOS]  (ABOGADO,[ENTRADASALIDA],[ARCHIVO],[FECHAHORA],[RESUMEN])"
                    strinsertarMovimiento = strinsertarMovimiento & "VALUES (" & salida.Ncoleg & ",'S','" & Replace(rutaregistrossalida & nombreIMGFirmat, "'", "''") & "','" & Replace(salida.FechaCaptura, "'", "''") & "','" & Replace(salida.RESUMEN, "'", "''") & "')"
                    objBBDD.ExecSql(strinsertarMovimiento)
                End If
                'si dispone de código de expediente entonces lo enganchamos al expediente
                'Enlazamos al expediente y pagina el cual es.
                If Len(salida.EXPNIE) > 0 Then
                    ' The case-file text is turned into a numeric key through connabog. A link row
                    ' is written only when that key is positive.
                    Dim cveUnica As Integer = objBBDD.claveunica(salida.EXPNIE)
                    ' This overwrites the usuario argument, so the link row records the Windows
                    ' account of the running process and machine, not the caller's usuario.
                    usuario = System.Environment.UserName
                    Dim maquina As String = System.Environment.MachineName
                    If cveUnica > 0 Then
                        ' Links the stored file to a TbAsigna record on page 0 and marks it 'S'.
                        ' The values are concatenated with single quotes doubled.
                        Dim sqlgesexp As String = "INSERT INTO [dbo].[FSENDFILEREGISTRO] ([TABLENAME],[TABLECLAVEUNICA],[FECHAHORA],[USERNAME],[COMPUTERNAME],[ARCHIVOWORD],[ARCHIVO],[PAGINA],[ENTRADASALIDA])"
                        sqlgesexp += "VALUES('TbAsigna', " & cveUnica & ",'" & Replace(salida.FechaCaptura, "'", "''") & "','" & Replace(usuario, "'", "''") & "','" & Replace(maquina, "'", "''") & "','','" & Replace(rutaregistrossalida & nombreIMGFirmat, "'", "''") & "',0,'S') "
                        objBBDD.ExecSql(sqlgesexp)
                    End If
                End If

                File.Delete(nombreIMG)
                ' destFirmat has normally been moved or deleted already, so this delete usually
                ' finds nothing.
                File.Delete(destFirmat)
            End If

        Catch ex As Exception
            ' Any exception in the file stage returns at once, with the message appended to
            ' erroresRegistro. The number and the registrossalida row stay used.
            strerror = "Error - Se ha producido una excepción: " & ex.Message
            marcaerror = 1
            erroresRegistro += strerror
            Return erroresRegistro
        Finally
        End Try
        ' erroresRegistro starts as Nothing, and Trim and Len treat Nothing as empty, giving 0. So
        ' the path is returned only when no database step added text and marcaerror is still 0;
        ' otherwise strerror or the collected errors are returned.
        If Len(Trim(erroresRegistro)) = 0 Then
            registrarsalida = IIf(marcaerror = 0, rutaregistrossalida & nombreIMGFirmat, strerror)
        Else
            registrarsalida = erroresRegistro
        End If
    End Function
    ''' <summary>
    ''' Inserts the minimal registrossalida row: today's date, expedient 0, the given number, empty
    ''' destination fields, class 'pdf', the escaped summary, archivado set to a single space, the
    ''' control string and borrado 0. Returns "OK", or "KO" when ExecSql throws.
    ''' </summary>
    Private Function registra(ByVal archivo As IO.FileInfo, ByVal resumen As String, ByVal delegacion As String, ByVal remite As String, numeroregistro As Long, strcontrol As String) As String
        Dim bbdd As New connabog

        Dim sql As String = ""
        sql = "INSERT INTO reges.dbo.registrossalida (fecha,numeroExpediente,numeroRegistro,destino,destinatario"
        ' The date is sent as yyyyMMdd text, which SQL Server reads the same whatever its language.
        ' resumen has its single quotes doubled. strcontrol comes from GetRandomFileName, which
        ' yields only letters and digits, so it needs no escaping.
        sql += " ,clasedocumento,resumen,archivado,control,borrado) VALUES('" & Format(Date.Now, "yyyyMMdd")
        sql += "',0," & numeroregistro & ",'','','pdf','" & Replace(resumen, "'", "''") & "','"
        sql += " ','" & strcontrol & "',0)"

        Dim res As String = "OK"
        Try
            bbdd.ExecSql(sql)
        Catch ex As Exception
            res = "KO"
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Looks up a parameter value through the BusquedaParametros procedure on resConnectionString.
    ''' It returns "" when no row matches or when an error occurs, and an error also raises a
    ''' message box. The two-argument overload below returns the error text instead.
    ''' </summary>
    Public Function getParametro(ByVal clave As String) As String
        Dim resultado As String = ""
        Dim con As New SqlConnection(My.Settings.resConnectionString)
        Dim command As New SqlCommand("BusquedaParametros", con)
        command.CommandType = CommandType.StoredProcedure
        Dim parametro As SqlParameter = command.Parameters.Add("@clave", SqlDbType.VarChar, 50)
        parametro.Value = clave
        Try
            con.Open()

            Dim dataReader As SqlDataReader = command.ExecuteReader
            If dataReader.HasRows Then
                dataReader.Read()
                resultado = dataReader.Item("valor")
            End If
            dataReader.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            con.Close()
            command.Dispose()
        End Try
        getParametro = resultado
    End Function
    ''' <summary>
    ''' Takes the yearly counter lock by setting bloqueado to 1. Any exception is rethrown to
    ''' getNumeroRegistrosalida, which then skips the unlock because its bloqueado flag is still
    ''' False.
    ''' </summary>
    Private Sub bloqueaNumeroRegistroSalida(ByVal cadenaconexion As String)
        Dim exito As Boolean = False

        Try
            Dim consulta As String = "UPDATE Parametros SET bloqueado = 1 WHERE clave = @clave AND bloqueado = 0;"

            Dim bd As New SqlConnection(cadenaconexion)
            bd.Open()

            Dim comando As New SqlCommand(consulta, bd)
            comando.Parameters.AddWithValue("@clave", "registrosalida" & Year(Now))
            ' Spins with no pause until this call is the one that flips bloqueado from 0 to 1. The
            ' WHERE clause requires bloqueado = 0, so only one caller can win the flip, and the
            ' counter is held by one registration at a time. Without the row for key registrosalida
            ' plus the current year the loop ends at once, and the read reports it.
            Dim existe As New SqlCommand("SELECT COUNT(*) FROM Parametros WHERE clave = @clave;", bd)
            existe.Parameters.AddWithValue("@clave", "registrosalida" & Year(Now))
            While exito = False AndAlso existe.ExecuteScalar() > 0
                exito = (comando.ExecuteNonQuery > 0)
            End While

            comando.Dispose()
            bd.Close()
        Catch ex As Exception
            Dim mensaje As String = "Se ha producido una excepción: " & ex.Message
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Path.GetRandomFileName gives an 8.3 name of letters and digits. With the dot removed, each
    ''' part has 11 characters, so the result is 33 characters.
    ''' </summary>
    Private Function controlAleatorio() As String
        controlAleatorio = ""
        For intcontador As Integer = 1 To 3
            controlAleatorio += Path.GetRandomFileName().Replace(".", "")
        Next
    End Function
    ''' <summary>
    ''' Returns the next register number: lock, read valor, add 1, then store the new value and
    ''' unlock. For example, a stored valor of 41 returns 42 and leaves 42 stored. The number is
    ''' counted as used from this point, whether or not the registration finishes.
    ''' </summary>
    Private Function getNumeroRegistrosalida(ByVal cadenaconexion As String) As Long
        Dim numeroRegistro As Long = 0
        Dim mensajeError As String = ""
        Dim marcaError As Integer = 0
        Dim bloqueado As Boolean = False

        Try
            bloqueaNumeroRegistroSalida(cadenaconexion)
            bloqueado = True

            Dim consulta As String = "SELECT valor FROM Parametros WHERE clave = @clave;"
            Dim bd As New SqlConnection(cadenaconexion)
            bd.Open()

            Dim comando As New SqlCommand(consulta, bd)
            comando.Parameters.AddWithValue("@clave", "registrosalida" & Year(Now))
            Dim lector As SqlDataReader = comando.ExecuteReader

            If lector.HasRows Then
                lector.Read()
                ' valor plus 1 is the number handed out. desbloqueaNumeroRegistroSalida then
                ' writes this same value back.
                numeroRegistro = lector.Item(0) + 1
            Else
                mensajeError = "No se puede obtener un número de registro"
                marcaError = 1
            End If

            comando.Dispose()
            bd.Close()
            lector.Close()
        Catch ex As Exception
            mensajeError = "Se ha producido una excepción: " & ex.Message
            marcaError = 1
        End Try

        ' Runs outside the Try, so the counter lock is released even when the read failed; not
        ' when it was never taken.
        If bloqueado Then desbloqueaNumeroRegistroSalida(numeroRegistro, cadenaconexion)

        ' Both branches of IIf are evaluated. On failure the message string is returned as a Long;
        ' that conversion throws, and the exception reaches the caller's Catch.
        getNumeroRegistrosalida = IIf(marcaError = 0, numeroRegistro, mensajeError)
    End Function
    ''' <summary>
    ''' Stores numeroRegistro as the new counter value and clears bloqueado in one statement.
    ''' Because of the bloqueado = 1 condition, it only writes while the lock is held. A
    ''' numeroRegistro of 0 (the read failed) leaves the stored value as it is. It always returns 0,
    ''' and errors are swallowed.
    ''' </summary>
    Private Function desbloqueaNumeroRegistroSalida(ByVal numeroRegistro As Long, ByVal cadenaconexion As String) As Long
        desbloqueaNumeroRegistroSalida = 0

        Try
            ' With numeroRegistro 42 the statement sets valor = @valor, storing 42. With 0 it sets
            ' valor = valor, so only bloqueado is cleared.
            Dim consulta As String = "UPDATE Parametros SET valor = " & IIf(numeroRegistro = 0, "valor", "@valor") & ", bloqueado = 0 WHERE clave = @clave AND bloqueado = 1;"
            Dim bd As New SqlConnection(cadenaconexion)
            bd.Open()

            Dim comando As New SqlCommand(consulta, bd)
            comando.Parameters.AddWithValue("@valor", numeroRegistro)
            comando.Parameters.AddWithValue("@clave", "registrosalida" & Year(Now))
            comando.ExecuteNonQuery()
            comando.Dispose()

            bd.Close()
        Catch ex As Exception
            Dim mensaje As String = "Se ha producido una excepción: " & ex.Message
        End Try

        Return desbloqueaNumeroRegistroSalida
    End Function
    ''' <summary>
    ''' Returns the text after the last occurrence of Caracter. For example, "a.b.pdf" with "."
    ''' gives InStrRev 4 and Right(7 - 4) = "pdf". A path with no dot returns "". For any other
    ''' missing character, InStrRev is 0 and the whole path comes back.
    ''' </summary>
    Private Function extensionFichero(ByVal Path As String, ByVal Caracter As String) As String
        If Caracter = "." And InStr(Path, Caracter) = 0 Then
            extensionFichero = ""
        Else
            extensionFichero = Right(Path, Len(Path) - InStrRev(Path, Caracter))
        End If
    End Function
    ''' <summary>
    ''' Unlike the public overload, this one uses the given connection string. It returns "" when no
    ''' row matches and the exception message when the lookup fails. registrarsalida uses that
    ''' result as a folder path without checking it.
    ''' </summary>
    Private Function getParametro(ByVal clave As String, ByVal cadenaconexion As String) As String
        getParametro = ""
        Dim mensajeError As String = ""
        Dim marcaError As Integer = 0

        Dim con As New SqlConnection(cadenaconexion)
        Dim command As New SqlCommand("BusquedaParametros", con)

        command.CommandType = CommandType.StoredProcedure
        Dim parametro As SqlParameter = command.Parameters.Add("@clave", SqlDbType.VarChar, 50)
        parametro.Value = clave

        Try
            con.Open()

            Dim dataReader As SqlDataReader = command.ExecuteReader
            If dataReader.HasRows Then
                dataReader.Read()
                getParametro = dataReader.Item("valor")
            End If

            dataReader.Close()

        Catch ex As Exception
            mensajeError = ex.Message
            marcaError = 1
        Finally
            con.Close()
            command.Dispose()
        End Try

        getParametro = IIf(marcaError = 0, getParametro, mensajeError)
    End Function
    ''' <summary>
    ''' Stores the extracted text for a register code as page 0 through the RegistraDocumentoSalida
    ''' procedure. Errors are kept only in a local variable and are not reported.
    ''' </summary>
    Private Sub insertarDocumento(ByVal codigoRegistro As Integer, ByVal textoOCR As String, ByVal cadenaconexion As String)
        Dim mensajeError As String = ""
        Dim command As SqlCommand = Nothing
        Dim con As SqlConnection = Nothing

        Try
            con = New SqlConnection(cadenaconexion)
            con.Open()

            command = New SqlCommand("RegistraDocumentoSalida", con)
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@codigoRegistro", SqlDbType.Int).Value = codigoRegistro
            command.Parameters.Add("@numeroPagina", SqlDbType.Int).Value = 0
            command.Parameters.Add("@contenido", SqlDbType.Text).Value = textoOCR

            command.ExecuteNonQuery()
        Catch ex As Exception
            mensajeError = ex.Message
        Finally
            If command IsNot Nothing Then command.Dispose()
            con.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Waits for the file in up to 21 half-second checks, about 10.5 seconds. It then joins all
    ''' non-empty lines with no separator between them and deletes the file. When the file never
    ''' appears, it shows a message box and returns "".
    ''' </summary>
    Private Function leerFichero(ByVal nombreFichero As String) As String
        Dim linea As String = ""
        Dim textoOCR As String = ""

        Dim cont = 0

        While Not IO.File.Exists(nombreFichero) And cont <= 20
            Threading.Thread.Sleep(500)
            cont = cont + 1
        End While

        Dim sr As IO.StreamReader

        If IO.File.Exists(nombreFichero) Then
            ' Lines are read with the system default code page, but a byte-order mark in the file
            ' takes precedence.
            sr = New IO.StreamReader(nombreFichero, System.Text.Encoding.Default, True)
            'Read .TXT file.
            While sr.Peek <> -1
                linea = sr.ReadLine()
                If Not String.IsNullOrEmpty(linea) Then textoOCR += linea
            End While

            sr.Close()
            IO.File.Delete(nombreFichero)

            Return textoOCR
        Else
            MsgBox("Error - No se puede guardar el OCR")
            Return textoOCR
        End If
    End Function
    ''' <summary>
    ''' Produces a 33-character name of letters and digits, built the same way as controlAleatorio.
    ''' pdftotext uses it as the temporary output file.
    ''' </summary>
    Private Function nombreFicheroAleatorio() As String
        nombreFicheroAleatorio = ""
        For contador As Integer = 1 To 3
            nombreFicheroAleatorio += Path.GetRandomFileName().Replace(".", "")
        Next
    End Function
    ''' <summary>
    ''' Runs pdftotext.exe from the folder held in the rutapdftotext parameter. The source PDF is
    ''' written as text to a random file in the temp folder. The text is then read back with
    ''' leerFichero and stored for the given code with insertarDocumento.
    ''' </summary>
    Private Sub pdftotext(ByVal codigo As Integer, ByVal rutaoriginalessalida As String, ByVal cadenaconexion As String)
        Dim proc As New ProcessStartInfo
        Dim archivoConversion As String = nombreFicheroAleatorio()
        Dim contenidoArchivo As String = ""
        Dim iniciando As Boolean = True
        Dim mensajeError As String = ""

        Try
            proc.FileName = System.IO.Path.GetFullPath(getParametro("rutapdftotext", cadenaconexion) & "pdftotext.exe")
            proc.Arguments = Chr(34) & System.IO.Path.GetFullPath(rutaoriginalessalida) & Chr(34) & " " & Chr(34) & System.IO.Path.GetFullPath(System.IO.Path.GetTempPath & archivoConversion) & Chr(34)
            proc.RedirectStandardError = True
            proc.RedirectStandardOutput = True
            proc.UseShellExecute = False
            proc.CreateNoWindow = True
            Process.Start(proc)

            ' Repeats until no process named pdftotext is running anywhere on the machine, so it
            ' also waits for runs started by other callers. It does not pause between scans.
            While iniciando = True
                iniciando = False

                For Each Proceso As Process In Process.GetProcesses()
                    If Proceso.ProcessName = "pdftotext" Then
                        iniciando = True
                    End If
                Next
            End While

            contenidoArchivo = leerFichero(System.IO.Path.GetFullPath(System.IO.Path.GetTempPath & archivoConversion))
            insertarDocumento(codigo, contenidoArchivo, cadenaconexion)
        Catch ex As Exception
            mensajeError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Writes a parameter row through the RegistraParametro procedure. The lengths match the
    ''' procedure's declared sizes: 50 for clave, 255 for parametro and valor, and 15 for tipovalor.
    ''' Errors are not reported.
    ''' </summary>
    Private Sub registraParametro(ByVal strClave As String, ByVal strParametro As String, ByVal strValor As String, ByVal strTipoValor As String, ByVal blnBloqueado As Boolean, ByVal cadenaconexion As String)
        Dim mensajeError As String = ""

        Try
            Dim con As New SqlConnection(cadenaconexion)
            Dim command As New SqlCommand("RegistraParametro", con)
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@clave", SqlDbType.VarChar, 50).Value = strClave
            command.Parameters.Add("@parametro", SqlDbType.VarChar, 255).Value = strParametro
            command.Parameters.Add("@valor", SqlDbType.VarChar, 255).Value = strValor
            command.Parameters.Add("@tipovalor", SqlDbType.VarChar, 15).Value = strTipoValor
            command.Parameters.Add("@bloqueado", SqlDbType.Bit).Value = blnBloqueado

            con.Open()
            command.ExecuteNonQuery()

            command.Dispose()
            con.Dispose()
            con.Close()
        Catch ex As Exception
            mensajeError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Stamps only page 1 of sourceFile into outputFile. It places the image named by the
    ''' selloentrada parameter and writes the register number, the current date (dd/MM/yyyy) and the
    ''' time (HH:mm:ss). Every position is read as a parameter and converted with CSng.
    ''' </summary>
    Private Sub selloRegistro(ByVal cadenaconexion As String, ByVal sourceFile As String, ByVal outputFile As String, ByVal numeroRegistro As String, Optional ByVal watermarkFont As BaseFont = Nothing, Optional ByVal watermarkFontSize As Single = 14.0F, Optional ByVal watermarkFontColor As BaseColor = Nothing, Optional ByVal watermarkFontOpacity As Single = 100.0F, Optional ByVal watermarkRotation As Single = 0.0F)
        Dim mensajeError As String = ""
        ' Loaded outside the Try, so a bad or empty selloentrada value throws to the caller. A bad
        ' coordinate value instead throws inside the Try and is swallowed, leaving outputFile
        ' incomplete.
        Dim imagenSello As Image = Image.GetInstance(getParametro("selloentrada", cadenaconexion))

        Try
            Dim reader As New PdfReader(sourceFile)
            Dim tamano As Rectangle = reader.GetPageSizeWithRotation(1)
            Dim stamper As New PdfStamper(reader, New FileStream(outputFile, FileMode.Create))

            If watermarkFont Is Nothing Then watermarkFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
            If watermarkFontColor Is Nothing Then watermarkFontColor = BaseColor.BLACK

            Dim gState As New PdfGState
            gState.FillOpacity = watermarkFontOpacity
            gState.StrokeOpacity = watermarkFontOpacity

            Dim pageCount As Integer = reader.NumberOfPages

            imagenSello.SetAbsolutePosition(CSng(getParametro("selloentradacoordenadax", cadenaconexion)), CSng(getParametro("selloentradacoordenaday", cadenaconexion)))

            Dim pdfContentByte As PdfContentByte = stamper.GetOverContent(1)

            pdfContentByte.AddImage(imagenSello)

            With pdfContentByte
                .SaveState()
                .SetGState(gState)
                .SetColorFill(watermarkFontColor)
                .BeginText()
                .SetFontAndSize(watermarkFont, watermarkFontSize)
                ' ShowTextAligned places each text at its own coordinates, so this text matrix
                ' does not decide where the three values appear.
                .SetTextMatrix(30.0F, 30.0F)

                .ShowTextAligned(Element.ALIGN_TOP, numeroRegistro, CSng(getParametro("selloentradanumeroregistrocoordenadax", cadenaconexion)), CSng(getParametro("selloentradanumeroregistrocoordenaday", cadenaconexion)), watermarkRotation)
                .ShowTextAligned(Element.ALIGN_TOP, Format(Now, "dd/MM/yyyy"), CSng(getParametro("selloentradafechacoordenadax", cadenaconexion)), CSng(getParametro("selloentradafechacoordenaday", cadenaconexion)), watermarkRotation)
                .ShowTextAligned(Element.ALIGN_TOP, Format(Now, "HH:mm:ss"), CSng(getParametro("selloentradahoracoordenadax", cadenaconexion)), CSng(getParametro("selloentradahoracoordenaday", cadenaconexion)), watermarkRotation)

                .EndText()
                .RestoreState()
            End With

            ' Closing the stamper writes the output PDF and closes its FileStream. An exception
            ' before this line leaves that stream open.
            stamper.Close()
            reader.Close()
        Catch ex As Exception
            mensajeError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Builds a multi-page A4 PDF with 5-point margins from a TIFF. Each frame is copied to memory
    ''' as BMP and drawn at the lower-left corner of its own page. The Bitmap keeps the TIFF file
    ''' open until it is disposed at the end.
    ''' </summary>
    Private Function ConvertirTifPdf(ByVal nombrepdf As String, ByVal imagen As String) As String
        ' step 1: creation of a document-object
        'Convertir tif a pdf multi páginas
        Dim documento As New iTextSharp.text.Document(PageSize.A4, 5, 5, 5, 5)
        ' step 2: we create a writer that listens to the document
        Dim writer As PdfWriter = PdfWriter.GetInstance(documento, New FileStream(nombrepdf, FileMode.Create))
        Dim mapaBits As New Bitmap(imagen)
        Dim countPages As Integer = mapaBits.GetFrameCount(FrameDimension.Page)
        ' step 3: we open the document
        documento.Open()
        Dim cb As PdfContentByte = writer.DirectContent

        ' Page loop
        For frame = 0 To countPages - 1
            ' Save writes only the currently selected frame, so each iteration exports one TIFF
            ' page.
            mapaBits.SelectActiveFrame(FrameDimension.Page, frame)
            Dim bmp As New MemoryStream()
            mapaBits.Save(bmp, ImageFormat.Bmp)
            Dim imagenPagina As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(bmp.ToArray())
            ' Scales pixels to points so the page keeps its physical size. For example, at 200 dpi
            ' the factor is 72 / 200 * 100 = 36 percent, and a 1654-pixel-wide scan becomes about
            ' 595 points, the width of A4.
            imagenPagina.ScalePercent(72.0F / imagenPagina.DpiX * 100.0F)
            ' We need to change the absolute position because it doesn't on multi page tiff
            imagenPagina.SetAbsolutePosition(5, 5)
            ' Add the image to the container
            cb.AddImage(imagenPagina)
            ' If the count of pages is higher than 1, we add a new page on pdf (TIFF is counted as 1)
            If countPages > 1 Then documento.NewPage()
        Next

        ' step 5: we close the document
        documento.Close()
        mapaBits.Dispose()
        Return nombrepdf
    End Function
    ''' <summary>
    ''' Creates a single page at PdfSharp's default size and draws the image from the top-left
    ''' corner at its own size, with no scaling to fit. This works for any format XImage can load,
    ''' which is why GIF and PNG also use it.
    ''' </summary>
    Private Function ConvertirjpgPdf(ByVal nombrepdf As String, ByVal imagen As String) As String
        'Convertir imagen jpg a pdf
        Dim pdf As PdfSharp.Pdf.PdfDocument = New PdfSharp.Pdf.PdfDocument()
        pdf.Pages.Add(New PdfSharp.Pdf.PdfPage())
        Dim miPagina As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(pdf.Pages(0))
        Dim miImagen As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromFile(imagen)
        miPagina.DrawImage(miImagen, 0, 0)
        miPagina.Dispose()
        miImagen.Dispose()
        pdf.Save(nombrepdf)
        pdf.Close()
        Return nombrepdf
    End Function
End Class
End Namespace
