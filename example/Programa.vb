Imports ApiRes_2

''' <summary>
''' Registers the file named on the command line as an incoming and as an outgoing document, and
''' prints the stored PDF of each (or the error text that the library returns).
''' </summary>
Module Programa

    Sub Main(ByVal args() As String)
        Dim entrada As New RegistroEntradaFicha With {.Destino = "Secretaría", .ApeNom = "Ejemplo"}
        Console.WriteLine("Entrada: " & New APIRESICAC.RegistroEntrada().registrarPdfDoc(entrada, args(0), "Documento de ejemplo", 1, "Ejemplo", Environment.UserName))
        Dim salida As New RegistroSalidaFicha With {.Destino = "Juzgado", .ApeNom = "Ejemplo"}
        Console.WriteLine("Salida: " & New APIRESICAC.RegistroSalida().registrarsalida(salida, args(0), "Documento de ejemplo", 1, "Ejemplo", Environment.UserName))
    End Sub

End Module
