Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Security
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports Aspose.Words
Imports System.Data.SqlClient
''' <summary>
''' Provides the helpers of a document registry: a TripleDES string cipher that stores ciphertext as
''' hex text, lookups of users, departments and lawyers through connabog that return "NULO" (or
''' "NO") when nothing matches, and selloRegistro, which stamps page one of a PDF and passes it to
''' Firmapfx for signing. getParametro reads configuration values by key through a stored procedure,
''' and selloRegistro takes every image path and coordinate from it. Registro hands out sequential
''' numbers per register type and year from a Parametros row. That row must be locked, read, and
''' then written back and unlocked, in that order.
''' </summary>
Public Class CYROBEXProc

    ''' <summary>
    ''' Reverses EncryptString, so the key derivation and cipher mode must match the ones used to
    ''' encrypt. The input is hex text with two characters per byte, and an empty input returns ""
    ''' without any decryption.
    ''' </summary>
    Public Shared Function DecryptString(InputString As String, _
                                         SecretKey As String, _
                                         Optional CyphMode As CipherMode = CipherMode.ECB) As String
        
        ' Check if There's something to process
        If InputString = String.Empty Then Return ""
        Dim objDESprovider As TripleDESCryptoServiceProvider = _
                                        New TripleDESCryptoServiceProvider
    
        ' Create byte array to hold input
        Dim arrInput(CInt(InputString.Length / 2 - 1)) As Byte
        Dim md5 As New MD5CryptoServiceProvider()

        ' MD5 of the ASCII key bytes is always 16 bytes, which is a valid TripleDES key length, so
        ' any secret string yields a usable key. Only Key and Mode are set; the default ECB mode
        ' uses no IV.
        objDESprovider.Key = md5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(SecretKey))
        objDESprovider.Mode = CyphMode
        ' Loop through and translate Hex to Decimal
        Dim intX As Integer
        For intX = 0 To arrInput.Length - 1
            ' Each pair of hex digits is parsed in base 16; for example "4F" becomes 79.
            Dim HexSubSet As Integer = Convert.ToInt32(InputString.Substring(intX * 2, 2), 16)
            arrInput(intX) = CByte(HexSubSet)

        Next

        ' Create memory stream for translation to take place
        Dim objMemoryStream As New MemoryStream
        ' Create transforms
        Dim objDESStream As New CryptoStream(objMemoryStream, _
                                        objDESprovider.CreateDecryptor, _
                                        CryptoStreamMode.Write)
        ' Write input array TO DES
        objDESStream.Write(arrInput, 0, arrInput.Length)
        ' Finishes the last block and strips the padding. A wrong key or damaged input usually
        ' throws CryptographicException here, and this method does not catch it.
        objDESStream.FlushFinalBlock()
        Dim objSB As New StringBuilder
        Dim arrOutput() As Byte = objMemoryStream.ToArray()
        objMemoryStream.Close()
        For intX = 0 To UBound(arrOutput)
            ' Each decrypted byte becomes one character through Chr, one byte at a time, with no
            ' decoding of multi-byte sequences.
            objSB.Append(Chr(arrOutput(intX)))
        Next

        Return objSB.ToString
  
    End Function

    ' ========================== End DeCrypt Function =====================

    ' ========================== Encryption Function =====================

    ' Returns the encrypted version of a string in a format which can be 
    ' immediately displayed or used as regular text (Write Output, store in DB.. etc)
    Public Shared Function EncryptString(InputString As String, _
                                         SecretKey As String, _
                                         Optional CyphMode As CipherMode = CipherMode.ECB) As String
        ' Only CryptographicException is caught, and it yields "". An empty InputString still
        ' encrypts to one padded 8-byte block, i.e. 16 hex characters, not "".
        Try

            Dim objDESprovider As TripleDESCryptoServiceProvider = _
                            New TripleDESCryptoServiceProvider
            ' Convert input to byte array
            Dim arrInput() As Byte = Encoding.UTF8.GetBytes(InputString)
            Dim md5 As New MD5CryptoServiceProvider()
            ' Same key derivation as DecryptString; the two must stay identical for round trips to
            ' work.
            objDESprovider.Key = md5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(SecretKey))
            objDESprovider.Mode = CyphMode
            ' Create memory stream for translation
            Dim objMemoryStream As New MemoryStream
            ' Create transforms
            Dim objDESStream As New CryptoStream(objMemoryStream, _
                                                 objDESprovider.CreateEncryptor(), _
                                                 System.Security.Cryptography.CryptoStreamMode.Write)
            ' Write input array TO DES
            objDESStream.Write(arrInput, 0, arrInput.Length)
            ' Flushing writes the final block with padding, so the ciphertext length is always a
            ' multiple of 8 bytes.
            objDESStream.FlushFinalBlock()
            Dim objSB As New StringBuilder
            Dim arrOutput() As Byte = objMemoryStream.ToArray()
            ' close now that output is in array
            objMemoryStream.Close()

            Dim intX As Integer
            ' Put individual hex values into a string...
            With objSB
                For intX = 0 To UBound(arrOutput)
                    ' X2 gives two uppercase hex digits per byte; for example 10 becomes "0A". The
                    ' output is therefore twice the ciphertext length, which is exactly the format
                    ' DecryptString parses.
                    .AppendFormat("{0:X2}", arrOutput(intX))
                Next
            End With
            Return objSB.ToString

        Catch objException As CryptographicException

            Return "" 
        End Try

    End Function

    ''' <summary>
    ''' Joins usuarios to Oficina and departamentos for one user name. It returns "codep-codof" from
    ''' the first row, so department 3 in office 12 gives "3-12", or "NULO" when the user has no
    ''' row.
    ''' </summary>
    Public Function departamento(ByVal usuario As String) As String
        Dim cx As New connabog
        Dim consulta As String
        consulta = "SELECT Oficina.codigo as codof, Oficina.descripcion, departamentos.descripcion AS nombredep, departamentos.codigo AS codep"
        consulta = consulta + " FROM reges.dbo.usuarios INNER JOIN reges.dbo.Oficina ON usuarios.codigoOficina = Oficina.codigo INNER JOIN"
        ' Single quotes are doubled so a name containing an apostrophe stays inside the SQL string
        ' literal.
        consulta = consulta + " reges.dbo.departamentos ON usuarios.codigoDepartamento = departamentos.codigo where usuario='" & Replace(usuario, "'", "''") & "'"

        Dim dsusuario As DataSet = cx.CreateDataSet(consulta)
        If dsusuario.Tables(0).Rows.Count = 0 Then Return "NULO"
        Return dsusuario.Tables(0).Rows(0).Item("codep") & "-" & dsusuario.Tables(0).Rows(0).Item("codof")


    End Function


    ''' <summary>
    ''' Returns the nombre of the fabogado row with this codigo. The first column of the first row
    ''' is converted to String, and "NULO" is returned when there is no row.
    ''' </summary>
    Public Function buscarncolegiadonom(ByVal codigo As Integer) As String
        Dim cx As New connabog
        Dim consulta As String

        consulta = "Select nombre from cabogados.dbo.fabogado where codigo=" & codigo

        Dim dsusuario As DataSet = cx.CreateDataSet(consulta)
        If dsusuario.Tables(0).Rows.Count > 0 Then
            Return dsusuario.Tables(0).Rows(0).Item(0)
        Else
            Return "NULO"
        End If


    End Function

    ''' <summary>
    ''' Same lookup as buscarncolegiadonom, but it returns the cif column.
    ''' </summary>
    Public Function buscarncolegiadocif(ByVal codigo As Integer) As String
        Dim cx As New connabog
        Dim consulta As String

        consulta = "Select cif from cabogados.dbo.fabogado where codigo=" & codigo

        Dim dsusuario As DataSet = cx.CreateDataSet(consulta)
        If dsusuario.Tables(0).Rows.Count > 0 Then
            Return dsusuario.Tables(0).Rows(0).Item(0)
        Else
            Return "NULO"
        End If


    End Function
    ''' <summary>
    ''' Inverse of buscarncolegiadocif: it finds the codigo for a cif and returns it as text, or
    ''' "NULO".
    ''' </summary>
    Public Function buscarcifcolegiadoncoleg(ByVal cif As String) As String
        Dim cx As New connabog
        Dim consulta As String

        consulta = "Select codigo from cabogados.dbo.fabogado where cif='" & Replace(cif, "'", "''") & "'"

        Dim dsusuario As DataSet = cx.CreateDataSet(consulta)
        If dsusuario.Tables(0).Rows.Count > 0 Then
            Return dsusuario.Tables(0).Rows(0).Item(0)
        Else
            Return "NULO"
        End If


    End Function

    ''' <summary>
    ''' Reads the department row and returns column index 1 (descripcion), or "NULO" when the code
    ''' is unknown.
    ''' </summary>
    Public Function nombdep(ByVal codigodep As String) As String
        Dim cx As New connabog
        Dim consulta As String

        consulta = "SELECT [codigo],[descripcion],GrupoDatos FROM [REGES].[dbo].[departamentos] where codigo='" & Replace(codigodep, "'", "''") & "'"

        Dim dsusuario As DataSet = cx.CreateDataSet(consulta)
        If dsusuario.Tables(0).Rows.Count > 0 Then
            Return dsusuario.Tables(0).Rows(0).Item(1)
        Else
            Return "NULO"
        End If


    End Function

    ''' <summary>
    ''' Runs the same query as nombdep but returns column index 2 (GrupoDatos).
    ''' </summary>
    Public Function depgrupo(ByVal codigodep As String) As String
        Dim cx As New connabog
        Dim consulta As String

        consulta = "SELECT [codigo],[descripcion],GrupoDatos FROM [REGES].[dbo].[departamentos] where codigo='" & Replace(codigodep, "'", "''") & "'"

        Dim dsusuario As DataSet = cx.CreateDataSet(consulta)
        If dsusuario.Tables(0).Rows.Count > 0 Then
            Return dsusuario.Tables(0).Rows(0).Item(2)
        Else
            Return "NULO"
        End If

     
    End Function
    ''' <summary>
    ''' Unlike the other lookups, a missing user yields "NO" rather than "NULO".
    ''' </summary>
    Public Function dniusuario(ByVal usuarios As String) As String
        Dim consulta As String
        consulta = "Select nombre,dni,seguridad,usuario from reges.dbo.usuarios where usuario='" & Replace(usuarios, "'", "''") & "'"
        Dim dsw As New DataSet
        Dim cx As New connabog

        dsw = cx.CreateDataSet(consulta)
        Dim dnit As String = "NO"

        If dsw.Tables(0).Rows.Count > 0 Then
            ' The dni column of the first matching row is converted to String.
            dnit = dsw.Tables(0).Rows(0).Item("dni")
        End If

        Return dnit

    End Function

    Public Function fechaiso() As String
        Dim fecha As DateTime
        fecha = DateTime.Now
        Dim cadenafecha As String
        ' Builds an ISO-style local timestamp such as "...T09:05:07" from the current time, with
        ' no fractional seconds and no time-zone offset.
        cadenafecha = Format(fecha, "yyyy") & "-" & Format(fecha, "MM") & "-" & Format(fecha, "dd") & "T" & Format(fecha, "HH:mm:ss")
        Return cadenafecha
    End Function
    ''' <summary>
    ''' Returns "OK" when the file can be opened for writing and "KO" when that raises an
    ''' IOException, such as a lock held by another process. Other exception types propagate to the
    ''' caller.
    ''' </summary>
    Private Function IsFileOpen(ByVal filePath As String) As String

        Dim respuesta As String

        respuesta = "OK"
        Try
            ' OpenWrite creates the file when it does not exist, so a missing path also yields
            ' "OK".
            Dim fs As FileStream = File.OpenWrite(filePath)

            fs.Close()

        Catch ex As IOException

            respuesta = "KO"
        End Try

        Return respuesta

    End Function

    ''' <summary>
    ''' Stamps a registration image plus the number, date and time on page one of sourceFile,
    ''' writing the result to outputFile. It then signs it through Firmapfx. tipo "entrada" selects
    ''' the entrada parameters, and any other value selects salida.
    ''' </summary>
    Public Sub selloRegistro(ByVal sourceFile As String, _
                      ByVal outputFile As String, _
                      ByVal numeroRegistro As String, _
                      ByVal tipo As String, _
                      ByVal ficheroreg As String, _
                      ByVal dni As String, _
                      Optional ByVal watermarkFont As BaseFont = Nothing, _
                      Optional ByVal watermarkFontSize As Single = 14.0F, _
                      Optional ByVal watermarkFontColor As BaseColor = Nothing, _
                      Optional ByVal watermarkFontOpacity As Single = 100.0F, _
                      Optional ByVal watermarkRotation As Single = 0.0F _
                      )


        ' These start as Nothing so the Catch block can tell which resources were actually opened
        ' before closing them.
        Dim reader As iTextSharp.text.pdf.PdfReader = Nothing
        Dim stamper As iTextSharp.text.pdf.PdfStamper = Nothing
        Dim graphicsState As iTextSharp.text.pdf.PdfGState = Nothing
        Dim overContent As iTextSharp.text.pdf.PdfContentByte = Nothing
        Dim pageRect As iTextSharp.text.Rectangle = Nothing
        Dim numeroPaginas As Integer = 0
        Dim Imagen As iTextSharp.text.Image = Nothing
        Dim dicPage As PdfDictionary = Nothing
        Dim ruta As String
        Dim salidaSello As FileStream = Nothing


        ' IIf is an ordinary function, so both getParametro calls run and two queries are made,
        ' even though only one result is used.
        Imagen = iTextSharp.text.Image.GetInstance(IIf(tipo = "entrada", getParametro("selloentrada"), getParametro("sellosalida")))

        If tipo = "entrada" Then
            ' The folder of the stamp image is also where the default font HELVETICA.TTF is looked
            ' for below.
            ruta = Path.GetDirectoryName(getParametro("selloentrada"))
        Else
            ruta = Path.GetDirectoryName(getParametro("sellosalida"))
        End If

        Try


            reader = New iTextSharp.text.pdf.PdfReader(sourceFile)
            ' Only page one's size, with any existing rotation applied, decides the orientation. A
            ' page that is wider than tall (for example 842 by 595) makes every page get /Rotate
            ' 90, replacing any rotation it had.
            pageRect = reader.GetPageSizeWithRotation(1)
            If pageRect.Width > pageRect.Height Then


                For currentPageIndex As Integer = 1 To reader.NumberOfPages


                    dicPage = reader.GetPageN(currentPageIndex)

                    dicPage.Put(PdfName.ROTATE, New PdfNumber(90))


                Next

            End If
            ' The stamper writes the whole modified document, including the rotations set above,
            ' into this stream.
            salidaSello = New FileStream(outputFile, FileMode.Create)
            stamper = New iTextSharp.text.pdf.PdfStamper(reader, salidaSello)
            ' Defaults are applied only when the caller passed Nothing. The font is embedded with
            ' the CP1252 encoding.
            If watermarkFont Is Nothing Then watermarkFont = iTextSharp.text.pdf.BaseFont.CreateFont(ruta & "\HELVETICA.TTF", iTextSharp.text.pdf.BaseFont.CP1252, iTextSharp.text.pdf.BaseFont.EMBEDDED)
            If watermarkFontColor Is Nothing Then watermarkFontColor = iTextSharp.text.BaseColor.BLACK

            ' Define the graphic state for transparency.
            graphicsState = New iTextSharp.text.pdf.PdfGState()
            ' The same opacity value is used for fill and stroke through this graphics state.
            graphicsState.FillOpacity = watermarkFontOpacity
            graphicsState.StrokeOpacity = watermarkFontOpacity


            numeroPaginas = reader.NumberOfPages


            ' The coordinates come from getParametro as strings and are converted implicitly. A
            ' missing key returns the error message text instead, whose conversion throws and ends
            ' in the Catch block.
            Imagen.SetAbsolutePosition(IIf(tipo = "entrada", getParametro("selloentradacoordenadax"), getParametro("sellosalidacoordenadax")), IIf(tipo = "entrada", getParametro("selloentradacoordenaday"), getParametro("sellosalidacoordenaday")))
            ' Only page one receives the image and the text.
            overContent = stamper.GetOverContent(1)
            overContent.AddImage(Imagen)


            ' Add the primary watermark for the current page.

            With overContent
                ' SaveState and RestoreState bracket the text so the opacity and colour do not
                ' carry into any later content of the page.
                .SaveState()


                ' Set the graphics state with the transparency.
                .SetGState(graphicsState)

                ' Set color and position, then render the watermark text.
                .SetColorFill(watermarkFontColor)

                .BeginText()

                ' Set font face, size, coordinates, and rotation.
                .SetFontAndSize(watermarkFont, watermarkFontSize)

                'Sello nregistro
                .SetTextMatrix(30.0F, 30.0F)
                ' Writes the registration number, then the current date and time, each at its own
                ' coordinates read from the entrada or salida parameters, all with the same
                ' rotation.
                .ShowTextAligned(Element.ALIGN_TOP, numeroRegistro, IIf(tipo = "entrada", getParametro("selloentradanumeroregistrocoordenadax"), getParametro("sellosalidanumeroregistrocoordenadax")), IIf(tipo = "entrada", getParametro("selloentradanumeroregistrocoordenaday"), getParametro("sellosalidanumeroregistrocoordenaday")), watermarkRotation)

                .ShowTextAligned(Element.ALIGN_TOP, Format(DateTime.Now, "dd/MM/yyyy"), IIf(tipo = "entrada", getParametro("selloentradafechacoordenadax"), getParametro("sellosalidafechacoordenadax")), IIf(tipo = "entrada", getParametro("selloentradafechacoordenaday"), getParametro("sellosalidafechacoordenaday")), watermarkRotation)

                .ShowTextAligned(Element.ALIGN_TOP, Format(DateTime.Now, "HH:mm:ss"), IIf(tipo = "entrada", getParametro("selloentradahoracoordenadax"), getParametro("sellosalidahoracoordenadax")), IIf(tipo = "entrada", getParametro("selloentradahoracoordenaday"), getParametro("sellosalidahoracoordenaday")), watermarkRotation)

                .EndText()
                .RestoreState()

            End With


            ' Close the stamper and the reader, saving the document.
            stamper.Close()
            ' Closing the stamper writes the output PDF and also closes salidaSello, so outputFile
            ' is complete before its size is read below.
            reader.Close()


            ' Waits according to output size: over 5,000,000 bytes 900 ms, over 1,000,000 700 ms,
            ' over 500,000 600 ms, otherwise 500 ms. For example, a 2,000,000-byte file waits 700
            ' ms.
            If FileLen(outputFile) > 500000 Then
                If FileLen(outputFile) > 1000000 Then
                    If FileLen(outputFile) > 5000000 Then
                        Threading.Thread.Sleep(900)
                    Else
                        Threading.Thread.Sleep(700)

                    End If
                Else
                    Threading.Thread.Sleep(600)
                End If
            Else
                Threading.Thread.Sleep(500)
            End If

            Dim passw As String
            Dim vrutaCertificado As String
            Dim ficherofirmado As String
            passw = "CERTIFICATE_PASSWORD"

            ' The certificate is tried in four folders in turn. A folder is skipped when
            ' IsFileOpen reports "KO", and the fourth is used without checking.
            vrutaCertificado = "c:\firma\Sello\api\SELLOCAMERFIRMA.p12"

            If IsFileOpen(vrutaCertificado) = "KO" Then
                vrutaCertificado = "c:\firma\Sello\api2\SELLOCAMERFIRMA.p12"
                If IsFileOpen(vrutaCertificado) = "KO" Then
                    vrutaCertificado = "c:\firma\Sello\api3\SELLOCAMERFIRMA.p12"
                    If IsFileOpen(vrutaCertificado) = "KO" Then
                        vrutaCertificado = "c:\firma\Sello\api4\SELLOCAMERFIRMA.p12"
                    End If
                End If
            End If

            ' The two branches differ only in the reason text given to Firmapfx. Both pass the
            ' stamped file, ficheroreg, the certificate path, the password and a timestamp service
            ' URL.
            If tipo = "entrada" Then

                Dim f As New Firmapfx

                f.location = "Organización Ejemplo - Calle Ejemplo 1 - 00000 - CIUDAD "
                f.reason = "Firma del sistema Registro E/S - Entrada "

                ficherofirmado = f.firmapdf(outputFile, ficheroreg, vrutaCertificado, passw, "http://ca.signfiles.com/TSAServer.aspx")

            Else


                Dim f2 As New Firmapfx

                f2.location = "Organización Ejemplo - Calle Ejemplo 1 - 00000 - CIUDAD "
                f2.reason = "Firma del sistema Registro E/S - Salida "

                ficherofirmado = f2.firmapdf(outputFile, ficheroreg, vrutaCertificado, passw, "http://ca.signfiles.com/TSAServer.aspx")


            End If
            ' "Error Firma" is the failure value returned by firmapdf. The unsigned file is then
            ' renamed by replacing every case-sensitive "_F.pdf" with "_SF.pdf", so "123_F.pdf"
            ' becomes "123_SF.pdf", and ficheroreg is deleted with any error ignored.
            If ficherofirmado = "Error Firma" Then
                If File.Exists(outputFile) Then
                    Dim ficheronfir As String
                    ficheronfir = Replace(outputFile, "_F.pdf", "_SF.pdf", 1, -1, CompareMethod.Binary)
                    File.Move(outputFile, ficheronfir)
                    ficherofirmado = ficheronfir
                    Try
                        System.IO.File.Delete(ficheroreg)
                    Catch ex As Exception

                    End Try
                End If
            End If


        Catch ex As Exception
            ' El llamador no debe dar por sellado un fichero que no lo está
            If reader IsNot Nothing Then reader.Close()
            ' The stamper is not closed here; only the reader and the output stream are.
            If salidaSello IsNot Nothing Then salidaSello.Close()
            ' Rethrows the original exception with its stack, so callers see the failure.
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Runs the BusquedaParametros procedure and returns the valor column of the first row. When
    ''' there is no row, or any exception occurs (including a NULL valor), it returns a message text
    ''' instead. Callers can only tell a value from an error by its content.
    ''' </summary>
    Public Shared Function getParametro(ByVal clave As String) As String

        Dim valor As String = ""
        Dim mensaje As String = ""
        Dim codigoError As Integer = 0

        ' 1. Definimos la conexión
        ' Ruta del archivo de conexión generado automáticamente cuando modificamos o añadimos una conexión a la base de datos
        Dim objConexionBD As New SqlClient.SqlConnection(My.Settings.ConnectionString)

        ' Carga del Procedimiento
        Dim objCommand As New SqlClient.SqlCommand("BusquedaParametros", objConexionBD)
        ' The key is sent as a VarChar(50) parameter, not concatenated into SQL text.
        objCommand.CommandType = CommandType.StoredProcedure
        ' Adición de los parámetros de entrada
        Dim objParameter As SqlClient.SqlParameter = objCommand.Parameters.Add("@clave", SqlDbType.VarChar, 50)
        objParameter.Value = clave

        Try
            ' Apertura de la conexión
            objConexionBD.Open()

            ' Definimos un objeto de tipo reader
            Dim objReader As SqlClient.SqlDataReader = objCommand.ExecuteReader
            ' Comprobación
            If objReader.HasRows Then
                objReader.Read()
                ' Only the first row is read, even if the procedure returns several.
                valor = objReader.Item("valor")
            Else
                ' La consulta no ha obtenido ningún resultado
                mensaje = "No se ha podido determinar el valor del parámetro"
                codigoError = 1
            End If
            objReader.Close()

        Catch objException As Exception
            ' Captura del error en tiempo de ejecución
            mensaje = "Se ha producido una excepción: " & objException.Message
            codigoError = 1
        Finally
            ' Cerramos la conexión
            objConexionBD.Close()
            ' Finally closes the connection on every path, including failures that skip closing
            ' the reader.
            objCommand.Dispose()
        End Try

        Return IIf(codigoError = 0, valor, mensaje)

    End Function
End Class


''' <summary>
''' Issues sequential register numbers, one counter per Parametros row keyed by the register type
''' followed by the four-digit current year. getNumeroRegistro is the entry point: it locks the row,
''' reads the value, and then desbloqueaNumeroRegistro writes value+1 and clears the lock in one
''' UPDATE.
''' </summary>
Public Class Registro

    ' Esta función se encarga de bloquear el acceso a la tabla Parametros para poder obtener en exclusividad un nuevo
    ' número de registro
    ' Devuelve False cuando ha fallado el acceso a la tabla
    Private Function bloqueaNumeroRegistro(ByVal tipoRegistro As String) As Boolean

        Dim sqlBloqueaNumeroRegistro As String
        Dim queryBloqueaNumeroRegistro As SqlClient.SqlCommand
        Dim resultadoQueryBloqueaNumeroRegistro As Boolean = False

        Try

            ' Definimos el código de la query que bloquea el número de registro
            sqlBloqueaNumeroRegistro = "UPDATE Parametros SET bloqueado = 1 WHERE clave = @clave AND bloqueado = 0;"
            ' Y su conexión
            Dim cnnBloqueoNumeroRegistro As New SqlClient.SqlConnection(My.Settings.ConnectionString)
            cnnBloqueoNumeroRegistro.Open()
            queryBloqueaNumeroRegistro = New SqlClient.SqlCommand(sqlBloqueaNumeroRegistro, cnnBloqueoNumeroRegistro)
            ' The key concatenates the type and the year, so every year starts a new counter row.
            queryBloqueaNumeroRegistro.Parameters.AddWithValue("@clave", tipoRegistro & Year(Now))
            ' Sin fila para la clave (primer número del año) no hay nada que bloquear: getNumeroRegistro la crea bloqueada
            Dim queryExisteNumeroRegistro As New SqlClient.SqlCommand("SELECT COUNT(*) FROM Parametros WHERE clave = @clave;", cnnBloqueoNumeroRegistro)
            queryExisteNumeroRegistro.Parameters.AddWithValue("@clave", tipoRegistro & Year(Now))

            ' Ejecutamos mientras no se bloquee el registro
            While (Not resultadoQueryBloqueaNumeroRegistro) AndAlso queryExisteNumeroRegistro.ExecuteScalar() > 0
                resultadoQueryBloqueaNumeroRegistro = (queryBloqueaNumeroRegistro.ExecuteNonQuery <> 0)
            End While
        
            ' Liberamos recursos
            queryBloqueaNumeroRegistro.Dispose()
            ' Cerramos conexión
            cnnBloqueoNumeroRegistro.Close()
            ' True covers both "locked" and "no row yet"; False is returned only after an
            ' exception, which is shown to the user in a message box.
            Return True

        Catch ex As Exception
            MsgBox("No se puede obtener un número de registro. Inténtelo de nuevo pasados unos segundos " & vbCr & ex.Message, MsgBoxStyle.Information)
        End Try
        Return False

    End Function

    ' Esta función se encarga de suministrar nuevos números de registro
    Public Function getNumeroRegistro(ByVal tipoRegistro As String) As Long

        Dim sqlNumeroRegistro As String
        Dim cnnNumeroRegistro As SqlClient.SqlConnection
        Dim queryNumeroRegistro As SqlClient.SqlCommand
        Dim resultadoQueryNumeroRegistro As SqlClient.SqlDataReader
        Dim numeroRegistro As Long = 0
        Dim parametroParaRegistrar As String = ""

        ' If locking fails, the method returns 0 at once and desbloqueaNumeroRegistro is not
        ' called. A return value of 0 always means no number was issued.
        Try

            ' Llamamos a la función que bloquea los números de registro; sin bloqueo no hay número
            If Not bloqueaNumeroRegistro(tipoRegistro) Then Return numeroRegistro

            ' La consulta que obtiene el número de registro
            sqlNumeroRegistro = "SELECT valor FROM Parametros WHERE clave = @clave;"

            ' Definimos la nueva conexión
            cnnNumeroRegistro = New SqlClient.SqlConnection(My.Settings.ConnectionString)
            cnnNumeroRegistro.Open()

            queryNumeroRegistro = New SqlClient.SqlCommand(sqlNumeroRegistro, cnnNumeroRegistro)
            queryNumeroRegistro.Parameters.AddWithValue("@clave", tipoRegistro & Year(Now))
            resultadoQueryNumeroRegistro = queryNumeroRegistro.ExecuteReader

            ' Si hay registros, tomamos el número de registro
            If resultadoQueryNumeroRegistro.HasRows Then
                resultadoQueryNumeroRegistro.Read()
                ' The next number is the stored value plus one; for example, a valor of 41 gives
                ' 42. It is written back only later, by desbloqueaNumeroRegistro.
                numeroRegistro = resultadoQueryNumeroRegistro.Item(0) + 1
            Else
                ' Si no hay registros, quiere decir que estamos en el primer registro del año, así que:
                ' a) Definimos el nuevo parámetro
                If tipoRegistro = "registroentrada" Then
                    parametroParaRegistrar = "Número de registros de entrada del año " & Year(Now)
                Else
                    parametroParaRegistrar = "Número de registros de salida del año " & Year(Now)
                End If

                ' b) Registramos el nuevo parámetro, con el primer número
                numeroRegistro = 1
                ' The row for the new year is created already locked, with valor 1, so the unlock
                ' step below matches it and leaves it at 1 and unlocked. If registraParametro
                ' fails, it only shows a message and this method still returns 1.
                registraParametro(tipoRegistro & Year(Now), parametroParaRegistrar, 1, "int", True)
            End If

            ' Liberamos recursos
            queryNumeroRegistro.Dispose()
            ' Cerramos conexiones
            cnnNumeroRegistro.Close()
            resultadoQueryNumeroRegistro.Close()

        Catch ex As Exception
            ' An exception here shows a message but does not skip the unlock below. numeroRegistro
            ' keeps whatever value was reached, possibly 0.
            MsgBox("No se puede obtener un número de registro. Inténtelo de nuevo pasados unos segundos " & vbCr & ex.Message, MsgBoxStyle.Information)
        End Try

        ' Llamamos a la función que desbloquea los números de registro
        desbloqueaNumeroRegistro(numeroRegistro, tipoRegistro)

        ' The unlock step runs before returning, so the row is released on both success and caught
        ' failure.
        Return numeroRegistro

    End Function

    ' Este procedimiento agrega un registro a la tabla parámetros
    Public Sub registraParametro(ByVal strClave As String, ByVal strParametro As String, ByVal strValor As String, ByVal strTipoValor As String, ByVal blnBloqueado As Boolean)

        ' Inserts a Parametros row through the RegistraParametro procedure with typed,
        ' size-limited parameters. Errors are shown in a message box and not rethrown, so callers
        ' cannot detect a failure.
        Try
            ' Definimos la conexión
            Dim objConexionBD As New SqlClient.SqlConnection(My.Settings.ConnectionString)

            ' Carga del procedimiento
            Dim objCommand As New SqlClient.SqlCommand("RegistraParametro", objConexionBD)
            objCommand.CommandType = CommandType.StoredProcedure

            ' Adición de los parámetros de entrada
            Dim objParameter As SqlClient.SqlParameter = objCommand.Parameters.Add("@clave", SqlDbType.VarChar, 50)
            objParameter.Value = strClave

            objParameter = objCommand.Parameters.Add("@parametro", SqlDbType.VarChar, 255)
            objParameter.Value = strParametro

            objParameter = objCommand.Parameters.Add("@valor", SqlDbType.VarChar, 255)
            objParameter.Value = strValor

            objParameter = objCommand.Parameters.Add("@tipovalor", SqlDbType.VarChar, 15)
            objParameter.Value = strTipoValor

            objParameter = objCommand.Parameters.Add("@bloqueado", SqlDbType.Bit)
            objParameter.Value = blnBloqueado

            ' Apertura de la conexión
            objConexionBD.Open()
            ' The procedure runs once; no result is read back.
            objCommand.ExecuteNonQuery()
            objCommand.Dispose() ' Liberamos recursos
            objConexionBD.Dispose() 'Destruimos el objeto de conexión
            objConexionBD.Close() ' Cerramos la conexión

        Catch objException As Exception
            ' Control de excepciones
            MsgBox(objException.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' Esta función se encarga de desbloquear el acceso a la tabla Parametros además de registrar el nuevo parámetro
    Private Function desbloqueaNumeroRegistro(ByVal numeroRegistro As Long, ByVal tipoRegistro As String) As Long

        Dim sqlDesbloqueaNumeroRegistro As String
        Dim cnnDesbloqueoNumeroRegistro As SqlClient.SqlConnection
        Dim queryDesbloqueoNumeroRegistro As SqlClient.SqlCommand

        ' Runs a single UPDATE that stores the new value and clears the lock. It matches only a
        ' locked row, so an unlocked or missing row leaves the table unchanged. The function
        ' returns its default value of 0, which the caller ignores.
        Try

            ' Definimos el código de la query que desbloquea el número de registro
            ' Sin número (no se pudo leer el contador) el valor guardado no cambia
            sqlDesbloqueaNumeroRegistro = "UPDATE Parametros SET valor = " & IIf(numeroRegistro = 0, "valor", numeroRegistro) & ", bloqueado = 0 WHERE clave = @clave AND bloqueado = 1;"
            ' Y su conexión
            cnnDesbloqueoNumeroRegistro = New SqlClient.SqlConnection(My.Settings.ConnectionString)
            cnnDesbloqueoNumeroRegistro.Open()
            queryDesbloqueoNumeroRegistro = New SqlClient.SqlCommand(sqlDesbloqueaNumeroRegistro, cnnDesbloqueoNumeroRegistro)
            queryDesbloqueoNumeroRegistro.Parameters.AddWithValue("@clave", tipoRegistro & Year(Now))
            queryDesbloqueoNumeroRegistro.ExecuteNonQuery()
      
            ' Liberamos recursos
            queryDesbloqueoNumeroRegistro.Dispose()
            ' Cerramos conexión
            cnnDesbloqueoNumeroRegistro.Close()

        Catch ex As Exception
            ' A failed unlock leaves the row with bloqueado = 1, so later bloqueaNumeroRegistro
            ' calls keep retrying until the flag is cleared.
            MsgBox("No se puede obtener un número de registro. Inténtelo de nuevo pasados unos segundos " & vbCr & ex.Message, MsgBoxStyle.Information)
        End Try

    End Function

End Class
