Imports ApiRes_2

''' <summary>The two ficha DALs through Entity Framework, as a caller uses them.</summary>
Public Class FichasTests

    ''' <summary>
    ''' Used to count rows with plain SQL, independently of the DALs being tested.
    ''' </summary>
    Private ReadOnly c As New connabog

    ''' <summary>
    ''' Runs EntityRecursos.Recursos.Registrar once, before the first test in the class uses the
    ''' DALs.
    ''' </summary>
    Shared Sub New()
        EntityRecursos.Recursos.Registrar()
    End Sub

    Private Function Filas(ByVal tabla As String) As Integer
        ' Counts every row of the named REGES.dbo table. The tests compare this count with GetAll1
        ' and use it to show that a failed update adds no row.
        Return CInt(c.CreateDataSet("SELECT COUNT(*) FROM REGES.dbo." & tabla).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub Fichas_de_entrada()
        ' No CLAVEUNICA is set here. The assertion that follows shows that Add writes the
        ' generated key back into the same object.
        Dim ficha As New RegistroEntradaFicha With {.NumeroRegistro = "900", .Resumen = "Demanda", .Ncoleg = 1001, .EstadoElv = "0", .Fecha = New Date(2026, 12, 1)}
        RegistroEntradaFichaDAL.Add(ficha)
        Assert.True(ficha.CLAVEUNICA > 0)
        Dim leida As RegistroEntradaFicha = RegistroEntradaFichaDAL.GetSingle1(Nothing, ficha.CLAVEUNICA)
        Assert.Equal("Demanda", leida.Resumen)
        Assert.Equal(1001, leida.Ncoleg)
        Assert.Equal(New Date(2026, 12, 1), leida.Fecha.Value)

        leida.Resumen = "Demanda corregida"
        RegistroEntradaFichaDAL.Update(leida)
        Assert.Equal("Demanda corregida", RegistroEntradaFichaDAL.GetSingle1(Nothing, ficha.CLAVEUNICA).Resumen)
        ' GetAll1(Nothing) must return every row, so its count equals COUNT(*).
        Assert.Equal(Filas("RegistroEntradaFicha"), RegistroEntradaFichaDAL.GetAll1(Nothing).Count)

        Dim antes As Integer = Filas("RegistroEntradaFicha")
        ' Updating key 999999, which does not exist, must throw InvalidOperationException rather
        ' than insert the record; the unchanged count checks that.
        Assert.Throws(Of InvalidOperationException)(Sub() RegistroEntradaFichaDAL.Update(New RegistroEntradaFicha With {.CLAVEUNICA = 999999, .Resumen = "Nada"}))
        Assert.Equal(antes, Filas("RegistroEntradaFicha"))

        RegistroEntradaFichaDAL.Delete(Nothing, ficha.CLAVEUNICA)
        ' After Delete, GetSingle1 returns Nothing for that key rather than throwing.
        Assert.Null(RegistroEntradaFichaDAL.GetSingle1(Nothing, ficha.CLAVEUNICA))
    End Sub

    <Fact>
    Public Sub Fichas_de_salida()
        ' The outgoing ficha uses upper-case RESUMEN and ANIO, and a numeric EstadoElv where the
        ' incoming ficha uses the string "0".
        Dim ficha As New RegistroSalidaFicha With {.NumeroRegistro = "901", .RESUMEN = "Oficio", .Ncoleg = 1002, .EstadoElv = 0, .ANIO = 2026}
        RegistroSalidaFichaDAL.Add(ficha)
        Assert.True(ficha.CLAVEUNICA > 0)
        Dim leida As RegistroSalidaFicha = RegistroSalidaFichaDAL.GetSingle1(Nothing, ficha.CLAVEUNICA)
        Assert.Equal("Oficio", leida.RESUMEN)
        Assert.Equal(2026, leida.ANIO)

        leida.RESUMEN = "Oficio corregido"
        RegistroSalidaFichaDAL.Update(leida)
        Assert.Equal("Oficio corregido", RegistroSalidaFichaDAL.GetSingle1(Nothing, ficha.CLAVEUNICA).RESUMEN)
        Assert.Equal(Filas("RegistroSalidaFicha"), RegistroSalidaFichaDAL.GetAll1(Nothing).Count)

        Dim antes As Integer = Filas("RegistroSalidaFicha")
        Assert.Throws(Of InvalidOperationException)(Sub() RegistroSalidaFichaDAL.Update(New RegistroSalidaFicha With {.CLAVEUNICA = 999999, .RESUMEN = "Nada"}))
        Assert.Equal(antes, Filas("RegistroSalidaFicha"))

        RegistroSalidaFichaDAL.Delete(Nothing, ficha.CLAVEUNICA)
        Assert.Null(RegistroSalidaFichaDAL.GetSingle1(Nothing, ficha.CLAVEUNICA))
    End Sub

End Class
