Imports ApiRes_2

Public Class ConnabogTests

    <Fact>
    Public Sub Validar_NIF_y_Calcular_NIF()
        Dim c As New connabog
        ' The second argument chooses between the full NIF and only its check letter; fewer than
        ' eight digits give an empty string.
        Assert.Equal("12345678Z", c.Calcular_NIF("12345678", False))
        Assert.Equal("Z", c.Calcular_NIF("12345678", True))
        Assert.Equal("", c.Calcular_NIF("123456", False))
        Assert.True(c.Validar_NIF("12345678z"))
        Assert.False(c.Validar_NIF("12345678A"))
        Assert.False(c.Validar_NIF("123456Z"))
        Assert.False(c.Validar_NIF(""))
    End Sub

    <Fact>
    Public Sub codigo_y_nombre_de_delegacion()
        Dim c As New connabog
        Assert.Equal("Sanlucar", c.codigo("05"))
        Assert.Equal("Pto Real", c.codigo("10"))
        Assert.Equal("", c.codigo("99"))
        Assert.Equal("Pto Real", c.nombre("Puerto Real"))
        ' An unknown name leaves the result of the previous call on the same object, while a new
        ' object returns Nothing.
        Assert.Equal("Pto Real", c.nombre("Desconocida"))
        Assert.Null(New connabog().nombre("Desconocida"))
    End Sub

End Class
