Imports ApiRes_2

Public Class CifradoYFechaTests

    <Fact>
    Public Sub EncryptString_y_DecryptString_devuelven_el_texto()
        Dim cifrado As String = CYROBEXProc.EncryptString("Registro de entrada 2026", "clave secreta")
        ' The cipher text is upper-case hexadecimal, two digits per byte, and differs from the
        ' input.
        Assert.Matches("^([0-9A-F]{2})+$", cifrado)
        Assert.NotEqual("Registro de entrada 2026", cifrado)
        Assert.Equal("Registro de entrada 2026", CYROBEXProc.DecryptString(cifrado, "clave secreta"))
        ' An empty cipher text decrypts to an empty string.
        Assert.Equal("", CYROBEXProc.DecryptString("", "clave secreta"))
    End Sub

    <Fact>
    Public Sub fechaiso_da_fecha_y_hora_ISO()
        Dim texto As String = New CYROBEXProc().fechaiso()
        Assert.Matches("^\d{4}-\d{2}-\d{2}T\d{2}:\d{2}:\d{2}$", texto)
        ' Local time within one minute of now, with no fraction of a second.
        Assert.True(Math.Abs((DateTime.ParseExact(texto, "yyyy-MM-ddTHH:mm:ss", Nothing) - DateTime.Now).TotalMinutes) < 1)
    End Sub

End Class
