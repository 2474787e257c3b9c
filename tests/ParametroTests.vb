''' <summary>
''' Checks the parameter class's reads of parameter definitions, system values, per-company values
''' and card parameters. ConsParametro and ConsParamEmpresa return one row, indexed directly, and
''' ConsParamEmpresa returns Nothing when the company has no value.
''' </summary>
Public Class ParametroTests

    <Fact>
    Sub ConsultaParametros()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        Grabar(Dato, "Parametro", "ParId", 8, "ParNombre", "Moneda", "ParValorDef", "1")
        Grabar(Dato, "ParamSistema", "ParSisId", 8, "ParSisValor", "S")
        Grabar(Dato, "ParamEmpresa", "ParId", 8, "EmpId", "J8", "ParEmpValor", "2")
        ' This row is found below by company J8, branch L1, card 80 and group 3.
        Grabar(Dato, "TarjetaParam", "TarParId", 1, "TarId", 80, "ParTarId", 8, "ParTarValor", "V", "ParTarEmpGrpId", 3, "ParTarEmpId", "J8", "ParTarLocId", "L1")
        Dim Parametro As New clsParametro(Dato)
        Assert.Equal("Moneda", CStr(Parametro.ConsParametro("ParId = 8", "")("ParNombre")))
        Assert.Equal("S", CStr(Assert.Single(Parametro.ConsParamSistema("ParSisId = 8", "").Rows)("ParSisValor")))
        Assert.Equal("2", CStr(Parametro.ConsParamEmpresa(8, "J8")("ParEmpValor")))
        ' A company with no value gives Nothing, not an empty row.
        Assert.Null(Parametro.ConsParamEmpresa(8, "J9"))
        Assert.Equal("V", CStr(Assert.Single(Parametro.ConsTarjetaParam("J8", "L1", 80, 3).Rows)("ParTarValor")))
    End Sub

    ' An empty company or branch asks for the rows that have none.
    <Fact>
    Sub ConsTarjetaParamSinEmpresaOLocalBuscaNulos()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        ' The three rows are set at the general, company and branch level of card 81.
        Grabar(Dato, "TarjetaParam", "TarParId", 1, "TarId", 81, "ParTarValor", "General")
        Grabar(Dato, "TarjetaParam", "TarParId", 2, "TarId", 81, "ParTarValor", "Empresa", "ParTarEmpId", "R8")
        Grabar(Dato, "TarjetaParam", "TarParId", 3, "TarId", 81, "ParTarValor", "Local", "ParTarEmpId", "R8", "ParTarLocId", "L1")
        Dim Parametro As New clsParametro(Dato)
        ' Empty company and branch match only the row that has neither, so an empty value means
        ' null, not any.
        Assert.Equal("General", CStr(Assert.Single(Parametro.ConsTarjetaParam("", "", 81, 0).Rows)("ParTarValor")))
        Assert.Equal("Empresa", CStr(Assert.Single(Parametro.ConsTarjetaParam("R8", "", 81, 0).Rows)("ParTarValor")))
        ' Each query matches exactly one level, so a more specific row never also brings back the
        ' more general ones.
        Assert.Equal("Local", CStr(Assert.Single(Parametro.ConsTarjetaParam("R8", "L1", 81, 0).Rows)("ParTarValor")))
    End Sub

End Class
