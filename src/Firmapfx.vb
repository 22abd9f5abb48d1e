Imports System.IO
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.security
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security

''' <summary>
''' Firma un PDF con el certificado PKCS#12 indicado, con el motivo y el lugar que se le dan y el
''' sello de tiempo (RFC 3161) del servidor urlTsa.
''' </summary>
Public Class Firmapfx

    Public location As String
    Public reason As String

    ''' <summary>
    ''' Devuelve la ruta del fichero firmado, o "Error Firma" cuando no se ha podido firmar; en ese
    ''' caso no deja fichero en destino.
    ''' </summary>
    Public Function firmapdf(ByVal origen As String, ByVal destino As String, ByVal certificado As String, ByVal clave As String, ByVal urlTsa As String) As String
        Try
            Dim almacen As Pkcs12Store = New Pkcs12StoreBuilder().Build()
            Using fs As New FileStream(certificado, FileMode.Open, FileAccess.Read)
                almacen.Load(fs, clave.ToCharArray())
            End Using
            Dim aliasClave As String = almacen.Aliases.First(Function(a) almacen.IsKeyEntry(a))
            Dim cadena = almacen.GetCertificateChain(aliasClave).Select(Function(c) c.Certificate).ToList()

            Dim reader As New PdfReader(origen)
            Using salida As New FileStream(destino, FileMode.Create)
                Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, salida, ControlChars.NullChar)
                Dim apariencia As PdfSignatureAppearance = stamper.SignatureAppearance
                apariencia.Reason = reason
                apariencia.Location = location
                MakeSignature.SignDetached(apariencia, New FirmaClavePrivada(almacen.GetKey(aliasClave).Key), cadena, Nothing, Nothing, New TsaClientBouncyCastle(urlTsa), 0, CryptoStandard.CMS)
            End Using
            reader.Close()
            Return destino
        Catch ex As Exception
            Try
                File.Delete(destino)
            Catch
            End Try
            Return "Error Firma"
        End Try
    End Function

    ' Firma RSA con SHA-256 hecha con la clave privada del certificado.
    Private Class FirmaClavePrivada
        Implements IExternalSignature

        Private ReadOnly clavePrivada As ICipherParameters

        Public Sub New(ByVal clave As ICipherParameters)
            clavePrivada = clave
        End Sub

        Public Function GetHashAlgorithm() As String Implements IExternalSignature.GetHashAlgorithm
            Return "SHA-256"
        End Function

        Public Function GetEncryptionAlgorithm() As String Implements IExternalSignature.GetEncryptionAlgorithm
            Return "RSA"
        End Function

        Public Function Sign(ByVal message As Byte()) As Byte() Implements IExternalSignature.Sign
            Dim firmante As ISigner = SignerUtilities.GetSigner("SHA-256withRSA")
            firmante.Init(True, clavePrivada)
            firmante.BlockUpdate(message, 0, message.Length)
            Return firmante.GenerateSignature()
        End Function
    End Class

End Class
