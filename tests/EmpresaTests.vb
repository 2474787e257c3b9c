''' <summary>
''' Checks the company class's reads of companies and branches, and its per-branch document counter,
''' against rows seeded with Grabar.
''' </summary>
Public Class EmpresaTests

    <Fact>
    Sub ConsultaEmpresasYLocales()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        Grabar(Dato, "Empresa", "EmpId", "J6", "EmpNombre", "Empresa seis")
        Grabar(Dato, "LocalEmp", "EmpId", "J6", "LocId", "L1", "LocNombre", "Local uno")
        Grabar(Dato, "LocalEmp", "EmpId", "J6", "LocId", "L2", "LocNombre", "Local dos")
        Dim Empresa As New clsEmpresa(Dato)
        Assert.Equal("Empresa seis", CStr(Assert.Single(Empresa.ConsEmpId("J6").Rows)("EmpNombre")))
        Assert.Single(Empresa.ConsEmpresa("EmpNombre Like 'Empresa s%'", "").Rows)
        Assert.Equal("Local dos", CStr(Assert.Single(Empresa.ConsLocalId("L2", "J6").Rows)("LocNombre")))
        ' "LocId Desc" puts L2 ahead of L1.
        Assert.Equal("L2", CStr(Empresa.ConsLocal("EmpId = 'J6'", "LocId Desc").Rows(0)("LocId")))
    End Sub

    ' The stored number moves on by one, and the call gives it plus one.
    <Fact>
    Sub ActualizarNroDocLocalTomaElSiguienteNumero()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        Grabar(Dato, "LocalEmp", "EmpId", "J7", "LocId", "L1", "LocNroDocumento", 41)
        Dim Empresa As New clsEmpresa(Dato)
        Dim Nro As Integer
        ' Stored 41 becomes 42, while Nro comes back as 43.
        Assert.True(Empresa.ActualizarNroDocLocal("J7", "L1", Nro))
        Assert.Equal(43, Nro)
        Assert.Equal(42, CInt(Empresa.ConsLocalId("L1", "J7").Rows(0)("LocNroDocumento")))
    End Sub

    <Fact>
    Sub ActualizarNroDocLocalVuelveAUnoYFallaSinLocal()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        ' Near the top of its range the counter wraps: 999998 is stored as 0 and Nro comes back as
        ' 1.
        Grabar(Dato, "LocalEmp", "EmpId", "R7", "LocId", "L1", "LocNroDocumento", 999998)
        Dim Empresa As New clsEmpresa(Dato)
        Dim Nro As Integer
        Assert.True(Empresa.ActualizarNroDocLocal("R7", "L1", Nro))
        Assert.Equal(1, Nro)
        Assert.Equal(0, CInt(Empresa.ConsLocalId("L1", "R7").Rows(0)("LocNroDocumento")))
        ' For a branch with no row the call returns False and sets Nro to 0.
        Assert.False(Empresa.ActualizarNroDocLocal("R7", "L9", Nro))
        Assert.Equal(0, Nro)
    End Sub

End Class
