''' <summary>
''' Checks each read of the card catalogue: card, type, range, concentrator and plan. The filters
''' are passed as raw SQL conditions, so each one must use the alias its query gives the table
''' (TAR., T., Con.).
''' </summary>
Public Class TarjetaTests

    <Fact>
    Sub ConsultaElCatalogoDeTarjetas()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        Grabar(Dato, "Concentrador", "ConId", 9, "ConNombre", "Concentrador nueve")
        Grabar(Dato, "TarjetaTipo", "TarTipoId", 9, "TarTipoNombre", "Credito")
        Grabar(Dato, "Tarjeta", "TarId", 90, "TarNombre", "Noventa", "ConId", 9, "TarTipoId", 9)
        Grabar(Dato, "TarjetaRango", "TarId", 90, "TarRanDesde", "400000", "TarRanLargo", 16, "TarRanHasta", "499999")
        ' The plan row is seeded directly, with no terminal row behind it.
        Grabar(Dato, "TarjetaCajaPlan", "EmpId", "J9", "CajId", "01", "ConId", 9, "TrcIDTerminal", "T1", "TarId", 90, "TcpCodComercio", "9")
        Dim Tarjeta As New clsTarjeta(Dato)
        Assert.Equal("Noventa", CStr(Assert.Single(Tarjeta.ConsTarjeta("TarId = 90", "").Rows)("TarNombre")))
        Assert.Equal("Credito", CStr(Assert.Single(Tarjeta.ConsTarjetaTipo("TAR.TarId = 90", "").Rows)("TarTipoNombre")))
        Assert.Equal("499999", CStr(Assert.Single(Tarjeta.ConsTarjetaRango("T.TarId = 90", "").Rows)("TarRanHasta")))
        Dim drCon As DataRow = Assert.Single(Tarjeta.ConsConcentrador("Con.ConId = 9", "").Rows)
        ' ConsConcentrador joins the card, so one row carries both names.
        Assert.Equal("Concentrador nueve Noventa", CStr(drCon("ConNombre") & " " & drCon("TarNombre")))
        Assert.Equal("9", CStr(Assert.Single(Tarjeta.ConsTarjetaPlan("EmpId = 'J9'", "").Rows)("TcpCodComercio")))
    End Sub

End Class
