Imports ApiRes_2

''' <summary>
''' getParametro must return the same stored value from all three classes. For a missing key,
''' CYROBEXProc returns a message text while RegistroEntrada and RegistroSalida return an empty
''' string.
''' </summary>
Public Class ParametrosTests

    <Fact>
    Public Sub getParametro_de_las_tres_clases()
        Dim c As New connabog
        ' The row is deleted first so a rerun against the same database does not add a duplicate
        ' key.
        c.ExecSql("DELETE FROM REGES.dbo.Parametros WHERE clave = 'prueba_parametro'")
        c.ExecSql("INSERT INTO REGES.dbo.Parametros (clave, parametro, valor, tipovalor, bloqueado) VALUES ('prueba_parametro', 'Prueba', 'valor de prueba', 'string', 0)")
        Assert.Equal("valor de prueba", CYROBEXProc.getParametro("prueba_parametro"))
        Assert.Equal("valor de prueba", New APIRESICAC.RegistroEntrada().getParametro("prueba_parametro"))
        Assert.Equal("valor de prueba", New APIRESICAC.RegistroSalida().getParametro("prueba_parametro"))
        Assert.Equal("No se ha podido determinar el valor del parámetro", CYROBEXProc.getParametro("no_existe"))
        Assert.Equal("", New APIRESICAC.RegistroEntrada().getParametro("no_existe"))
        Assert.Equal("", New APIRESICAC.RegistroSalida().getParametro("no_existe"))
    End Sub

End Class
