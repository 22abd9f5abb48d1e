' Stand-in for Aspose.Words (a paid library that is not served here), written for this project.
' It keeps only what the back end calls: New Document(fileName) and SaveToPdf(fileName), and
' converts DOC and DOCX to PDF for real by handing the file to LibreOffice headless (soffice).
Imports System
Imports System.Diagnostics
Imports System.IO

Namespace Aspose.Words

    Public Class Document

        Private ReadOnly ficheroOrigen As String

        Public Sub New(ByVal fileName As String)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("No existe el documento", fileName)
            ficheroOrigen = Path.GetFullPath(fileName)
        End Sub

        Public Sub SaveToPdf(ByVal fileName As String)
            Dim carpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Directory.CreateDirectory(carpeta)
            Try
                Dim inicio As New ProcessStartInfo("soffice")
                inicio.Arguments = "-env:UserInstallation=file://" & carpeta & "/perfil --headless --convert-to pdf --outdir """ & carpeta & """ """ & ficheroOrigen & """"
                inicio.UseShellExecute = False
                inicio.RedirectStandardOutput = True
                inicio.RedirectStandardError = True
                Using proceso As Process = Process.Start(inicio)
                    Dim errores As String = proceso.StandardError.ReadToEnd()
                    proceso.StandardOutput.ReadToEnd()
                    proceso.WaitForExit()
                    Dim resultado As String = Path.Combine(carpeta, Path.GetFileNameWithoutExtension(ficheroOrigen) & ".pdf")
                    If Not File.Exists(resultado) Then Throw New IOException("No se ha podido convertir a PDF: " & errores)
                    File.Copy(resultado, fileName, True)
                End Using
            Finally
                Directory.Delete(carpeta, True)
            End Try
        End Sub

    End Class

End Namespace
