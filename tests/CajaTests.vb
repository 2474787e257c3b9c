''' <summary>
''' Checks the till class against the database: till state, terminal and plan records, the close
''' query's filters and till readings. Each test opens its own connection through Conexion and seeds
''' rows with Grabar. Each test uses a company id no other test uses (J2, J3, R3, J4, J5, J15), so
''' the tests share tables but never read each other's rows; Bd empties the tables once per run.
''' GrabarTerminal builds both rows from the schemas clsCaja hands out and saves them in one
''' GrabarTarjetaCaja call.
''' </summary>
Public Class CajaTests

    ' Saves a terminal of till Caj and its plan for card TarId; "0" as a code leaves it as it is.
    Private Function GrabarTerminal(ByVal Caja As clsCaja, ByVal Emp As String, ByVal Caj As String, ByVal ConId As Integer, ByVal Terminal As String,
                                    ByVal TarId As Integer, ByVal CodComercio As String, ByVal CodCierre As String) As Boolean
        ' Both rows come from clsCaja's own schemas, so they carry every column GrabarTarjetaCaja
        ' expects.
        Dim drTrc As DataRow = Caja.CrearTarjetaCaja().NewRow()
        drTrc("EmpId") = Emp : drTrc("CajId") = Caj : drTrc("ConId") = ConId : drTrc("TrcIDTerminal") = Terminal : drTrc("TrcCodComCierre") = CodCierre
        Dim drTrcp As DataRow = Caja.CrearTarjetaCajaPlan().NewRow()
        drTrcp("TarId") = TarId : drTrcp("TcpCodComercio") = CodComercio : drTrcp("TcpCodComDolar") = "0"
        Return Caja.GrabarTarjetaCaja(drTrc, drTrcp)
    End Function

    <Fact>
    Sub AcEstadoEmpCajaCambiaElProcesoQueLeeConsCaja()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        ' The till starts Inactiva, so the update has an existing row to change.
        Grabar(Dato, "CajaEmp", "EmpId", "J2", "CajId", "01", "CajProceso", clsCaja.CAJA_PROCESO.Inactiva)
        Dim Caja As New clsCaja(Dato)
        Caja.AcEstadoEmpCaja("J2", "01", clsCaja.CAJA_PROCESO.EnProceso)
        ' EnProceso is read back as "P".
        Assert.Equal("P", CStr(Assert.Single(Caja.ConsCaja("J2", "01").Rows)("CajProceso")))
    End Sub

    <Fact>
    Sub GrabarTarjetaCajaGuardaTerminalYPlan()
        Dim Caja As New clsCaja(Conexion().NadDato())
        Assert.True(GrabarTerminal(Caja, "J3", "01", 1, "T1", 10, "111", "900"))
        ' This one row carries both the plan's merchant code and the terminal's close code.
        Dim dr As DataRow = Assert.Single(Caja.ConsTarjetaCaja("J3", "01", 1, 10).Rows)
        Assert.Equal("111", CStr(dr("TcpCodComercio")))
        Assert.Equal("900", CStr(dr("TrcCodComCierre")))
        Assert.Single(Caja.ConsTarjetaCajaTerminal("J3", "01", 1, "T1").Rows)
    End Sub

    ' New terminal, new plan on the known terminal, then an update of both.
    <Fact>
    Sub GrabarTarjetaCajaCreaAgregaPlanYActualiza()
        Dim Caja As New clsCaja(Conexion().NadDato())
        Assert.True(GrabarTerminal(Caja, "R3", "01", 1, "T1", 10, "111", "900"))
        ' A second card on the same terminal adds a plan; close code "0" keeps 900.
        Assert.True(GrabarTerminal(Caja, "R3", "01", 1, "T1", 20, "222", "0"))
        ' Card 10 again updates its plan to 333 and the close code to 901; 901 then shows on both
        ' plans because it lives on the shared terminal row.
        Assert.True(GrabarTerminal(Caja, "R3", "01", 1, "T1", 10, "333", "901"))
        Dim Planes = Caja.ConsTarjetaCajaTerminal("R3", "01", 1, "T1").Rows.Cast(Of DataRow)
        ' Sorted, so the order of the query's rows does not matter.
        Assert.Equal({"10 333 901", "20 222 901"}, Planes.Select(Function(dr) dr("TarId") & " " & dr("TcpCodComercio") & " " & dr("TrcCodComCierre")).OrderBy(Function(x) x))
    End Sub

    ' The till, concentrator and merchant code filters are each optional.
    <Fact>
    Sub ConsTarjetaCajaCierreFiltraPorCajaConcentradorYComercio()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        Grabar(Dato, "Tarjeta", "TarId", 40, "TarNombre", "Cuatro", "ConId", 4)
        ' Card 40 belongs to concentrator 4 and card 50 to concentrator 5.
        Grabar(Dato, "Tarjeta", "TarId", 50, "TarNombre", "Cinco", "ConId", 5)
        Dim Caja As New clsCaja(Dato)
        GrabarTerminal(Caja, "J4", "01", 4, "T1", 40, "1", "A")
        GrabarTerminal(Caja, "J4", "02", 4, "T2", 40, "1", "B")
        GrabarTerminal(Caja, "J4", "01", 5, "T3", 50, "1", "A")
        Dim Terminales = Function(CajId As String, ConId As Integer, Codigo As String) _
            String.Join(",", Caja.ConsTarjetaCajaCierre("J4", CajId, ConId, Codigo).Rows.Cast(Of DataRow).Select(Function(dr) dr("TrcIDTerminal")))
        ' With empty filters all three terminals come back; the expected string also fixes the
        ' order of the rows.
        Assert.Equal("T1,T3,T2", Terminales("", 0, ""))
        Assert.Equal("T1,T3", Terminales("01", 0, ""))
        Assert.Equal("T1,T2", Terminales("", 4, ""))
        ' " A " still matches "A", so the merchant code is compared trimmed.
        Assert.Equal("T1,T3", Terminales("", 0, " A "))
        Assert.Equal("T1", Terminales("01", 4, "A"))
    End Sub

    ' The new LecId comes back in the row.
    <Fact>
    Sub CajaLecturaSeGuardaConsultaYBorra()
        Dim Caja As New clsCaja(Conexion().NadDato())
        Dim dt As DataTable = Caja.CrearCajaLectura()
        ' Nothing leaves LecId for the database to assign; the values follow CrearCajaLectura's
        ' column order.
        Dim dr As DataRow = dt.Rows.Add(Nothing, "01", "J5", "lectura", 7)
        Caja.GrabarCajaLectura(dr)
        ' LecId is read from the same row, so GrabarCajaLectura must write the new id back into
        ' it.
        Assert.Equal("lectura", CStr(Assert.Single(Caja.ConsCajaLectura(CInt(dr("LecId"))).Rows)("LecTexto")))
        Caja.BorrarCajaLectura("J5", "01")
        Assert.Empty(Caja.ConsCajaLectura(CInt(dr("LecId"))).Rows)
    End Sub

    ' A failed statement throws TAPError and rolls back what the open transaction wrote.
    <Fact>
    Sub SentenciaFallidaLanzaTAPErrorYDeshaceLaTransaccion()
        Dim Dato As Nad2010Dato.NadAccesoDato = Conexion().NadDato()
        Grabar(Dato, "CajaEmp", "EmpId", "J15", "CajId", "01", "CajProceso", clsCaja.CAJA_PROCESO.Inactiva)
        Dim Caja As New clsCaja(Dato)
        ' Both calls below run inside this transaction on the shared Dato.
        Dato.IniTrans()
        Caja.AcEstadoEmpCaja("J15", "01", clsCaja.CAJA_PROCESO.EnProceso)
        Assert.Throws(Of TAPError)(Sub() Caja.AcEstadoEmpCaja("J15", "01", "Demasiado largo"))
        ' "I" shows that the first, successful update was undone as well.
        Assert.Equal("I", CStr(Assert.Single(Caja.ConsCaja("J15", "01").Rows)("CajProceso")))
    End Sub

End Class
