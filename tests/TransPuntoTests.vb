''' <summary>
''' Checks the transaction class: online and offline saves, the last transaction of a till, batch
''' close and totals. xUnit builds a new instance for each test, so each test gets its own Trans and
''' connection, while the shared constructor seeds card 100 just once. Online and Offline save a row
''' through the class and assert that the save succeeds. Each test uses its own company id, and
''' fixed dates keep the date and time ordering the same on every run.
''' </summary>
Public Class TransPuntoTests
    Private ReadOnly Trans As New clsTransPunto(Conexion().NadDato())

    ' Card 100 of concentrator 10, for every transaction here.
    Shared Sub New()
        ' Card 100 belongs to concentrator 10, so batch queries by concentrator 10 find card 100's
        ' transactions.
        Grabar(Conexion().NadDato(), "Tarjeta", "TarId", 100, "TarNombre", "Cien", "ConId", 10)
    End Sub

    ' Saves an online transaction of till 01 on card 100, its amounts, points and credits all Monto.
    Private Function Online(ByVal Emp As String, ByVal TransId As Integer, ByVal Op As Char, ByVal Monto As Decimal, Optional ByVal Lote As Integer = 0,
                            Optional ByVal Modo As Char = "O"c, Optional ByVal Terminal As String = "T1",
                            Optional ByVal Fecha As Date = #12/1/2026#, Optional ByVal Hora As String = "10:00:00") As DataRow
        ' The leading values are filled by position, in CrearTransaccion's column order.
        Dim dr As DataRow = Trans.CrearTransaccion().Rows.Add(TransId, Emp, "01", 100, 1, Monto, Monto)
        dr("TpoMontoAcred") = Monto : dr("TpoAcredEmp") = Monto : dr("TpoIDTerminal") = Terminal : dr("TpoLote") = Lote
        dr("TpoOpId") = Op : dr("TpoModo") = Modo : dr("TpoFecha") = Fecha : dr("TpoHora") = Hora
        Assert.True(Trans.GrabarTarjetaTrans(dr, True))
        Return dr
    End Function

    ' Saves an offline transaction of till 01 on card 100, and reads its new TpfId.
    Private Function Offline(ByVal Emp As String, ByVal TransId As Integer, Optional ByVal Estado As Char = "P"c,
                             Optional ByVal Fecha As Date = #12/1/2026#, Optional ByVal Hora As String = "10:00:00") As Integer
        ' Nothing leaves TpfId for the database; it is read back from the row after the save.
        Dim dr As DataRow = Trans.CrearTarjetaOFF().Rows.Add(Nothing, TransId, Emp, "01", 100, 1, 10D)
        dr("TpfEstado") = Estado : dr("TpfFecha") = Fecha : dr("TpfHora") = Hora : dr("TpoOpId") = "C"c
        Assert.True(Trans.GrabarTarjetaOFF(dr, True))
        Return dr("TpfId")
    End Function

    Private Function Valores(ByVal dt As DataTable, ByVal Columna As String) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(dr) dr(Columna)))
    End Function

    <Fact>
    Sub TransaccionSeGrabaActualizaYConsulta()
        Dim dr As DataRow = Online("J10", 1, "C"c, 150D)
        dr("TpoAutoriz") = "A1"
        ' False saves the same row again as an update.
        Assert.True(Trans.GrabarTarjetaTrans(dr, False))
        Dim drLeida As DataRow = Assert.Single(Trans.ConsTarjetaTransId("J10", 1, 0).Rows)
        ' TarNombre comes from the card join; 150.00 is the amount as stored.
        Assert.Equal("A1 150.00 Cien", CStr(drLeida("TpoAutoriz") & " " & drLeida("TpoMonto") & " " & drLeida("TarNombre")))
        Assert.Single(Trans.ConsTarjetaTrans("EmpId = 'J10'").Rows)
    End Sub

    ' D, E, F and G are stored negated, and the caller's row keeps what it had.
    <Fact>
    Sub OperacionesDEFGSeGuardanNegadas()
        For Each Op As Char In "CDEFG"
            ' AscW gives each operation its own TransId: 67 for C, 68 for D.
            Dim dr As DataRow = Online("R10", AscW(Op), Op, 150D)
            ' The caller's row keeps 150 after the save.
            Assert.Equal("150 150 150 150", CStr(dr("TpoMonto") & " " & dr("TpoMontoAcred") & " " & dr("TpoAcredEmp") & " " & dr("TpoPunto")))
            Dim drLeida As DataRow = Trans.ConsTarjetaTransId("R10", AscW(Op), 0).Rows(0)
            Dim Signo As String = If(Op = "C"c, "", "-")
            Assert.Equal(Signo & "150.00 " & Signo & "150.00 " & Signo & "150.00 " & Signo & "150.00",
                         CStr(drLeida("TpoMonto") & " " & drLeida("TpoMontoAcred") & " " & drLeida("TpoAcredEmp") & " " & drLeida("TpoPunto")))
        Next
        ' A save that fails throws, and the row keeps what it had for the next save.
        Dim drFalla As DataRow = Online("R10", 99, "D"c, 150D)
        ' A 21-character TpoAutoriz is too long to store, so the update fails.
        drFalla("TpoAutoriz") = New String("A"c, 21)
        Assert.Throws(Of TAPError)(Function() Trans.GrabarTarjetaTrans(drFalla, False))
        ' Even after a failed save, the row is not left negated.
        Assert.Equal(150D, drFalla("TpoMonto"))
    End Sub

    <Fact>
    Sub TransaccionOfflineSeGrabaActualizaYBorra()
        Dim TpfId As Integer = Offline("J11", 0)
        ' The same TpfId with an amount of 12 makes this save an update.
        Dim dr As DataRow = Trans.CrearTarjetaOFF().Rows.Add(TpfId, 0, "J11", "01", 100, 1, 12D)
        dr("TpfEstado") = "P"c : dr("TpoOpId") = "C"c
        Assert.True(Trans.GrabarTarjetaOFF(dr, False))
        Assert.True(Trans.ActualizarEstadoOFF(TpfId, "E", "D-1", True))
        dr = Assert.Single(Trans.ConsTransOFFId(TpfId).Rows)
        Assert.Equal("12.00 E D-1", CStr(dr("TpfMonto") & " " & dr("TpfEstado") & " " & dr("TpfNroDocumento")))
        Assert.True(Trans.ActualizarTarjetaOFF(TpfId, 77, 6, 3, True))
        dr = Assert.Single(Trans.ConsTransOFF("EmpId = 'J11'").Rows)
        ' ActualizarTarjetaOFF sets the transaction id, the ticket and state 3.
        Assert.Equal("77 6 3", CStr(dr("TpfTransId") & " " & dr("TpfTicket") & " " & dr("TpfEstado")))
        Dim Pendiente As Integer = Offline("J11", 0)
        ' Only pending rows are deleted; the first row, now in state 3, survives.
        Trans.BorrarTarjetaPendOFF("J11", "01", True)
        Assert.Equal(CStr(TpfId), Valores(Trans.ConsTransOFF("EmpId = 'J11'"), "TpfId"))
        Assert.True(Trans.BorrarTarjetaPuntoOFF(TpfId))
        Assert.Empty(Trans.ConsTransOFF("EmpId = 'J11'").Rows)
    End Sub

    <Fact>
    Sub UltimaTransaccionDevuelveLaUltimaDeLaCaja()
        Online("J12", 1, "C"c, 1D)
        Online("J12", 2, "C"c, 1D)
        Dim dt As DataTable = Trans.UltimaTransaccion("J12", "01")
        ' TableName tells which table the returned row came from.
        Assert.Equal("TransPunto 2 Cien", dt.TableName & " " & Valores(dt, "TpoTransId") & " " & Valores(dt, "TarNombre"))
    End Sub

    ' The date decides, then the time; with no online row the offline one comes back.
    <Fact>
    Sub UltimaTransaccionEligeEntreOnlineYOffline()
        Offline("R12", 9, Fecha:=#12/1/2026#, Hora:="23:00:00")
        Assert.Equal("TransPuntoOff", Trans.UltimaTransaccion("R12", "01").TableName)
        ' The later date wins here, even though 10:00 is earlier than 23:00.
        Online("R12", 5, "C"c, 1D, Fecha:=#12/2/2026#, Hora:="10:00:00")
        Assert.Equal("TransPunto", Trans.UltimaTransaccion("R12", "01").TableName)
        ' On the same date, the later time decides.
        Offline("R12", 10, Fecha:=#12/2/2026#, Hora:="11:00:00")
        Dim dt As DataTable = Trans.UltimaTransaccion("R12", "01")
        Assert.Equal("TransPuntoOff 10", dt.TableName & " " & Valores(dt, "TpfTransId"))
    End Sub

    <Fact>
    Sub CierreDeLote()
        Online("J13", 1, "C"c, 10D, Fecha:=#12/2/2026#)
        Online("J13", 2, "G"c, 20D, Fecha:=#12/1/2026#)
        Online("J13", 3, "C"c, 30D, Terminal:="T2")
        Dim Fecha As Date
        ' Fecha is the earliest date in the open batch: 12/1, from transaction 2.
        Trans.MinFechaLoteCero("J13", "01", 100, Fecha)
        Assert.Equal(#12/1/2026#, Fecha)
        ' Transaction 3 gets batch 7, which MaxLoteConcentradorCaja reports for T2 below.
        Trans.GrabarLoteTrans("J13", "3", 7, #12/5/2026#)
        ' Closing T1 as batch 4 moves transactions 1 and 2 into it and stamps them with the close
        ' time.
        Trans.GrabarCierreTrans("J13", "01", 10, "T1", 4, #12/5/2026 10:30:00 AM#)
        Assert.Equal(4, Trans.ConsUltimoLoteTarjeta("J13", "01", 10, "T1"))
        Dim dt As DataTable = Trans.ConsTransLote("J13", "01", 10, 4, "T1")
        Assert.Equal("1,2 " & #12/5/2026 10:30:00 AM#, CStr(Valores(dt, "TpoTransId") & " " & dt.Rows(0)("TpoFechaCierre")))
        Assert.Equal(7L, Trans.MaxLoteConcentradorCaja("J13", "01", 100, "T2"))
        ' Without a terminal, the call returns a table with one row per terminal instead of a
        ' number.
        dt = Trans.MaxLoteConcentradorCaja("J13", "01", 10)
        Assert.Equal("T1,T2 4,7", Valores(dt, "TpoIDTerminal") & " " & Valores(dt, "TpoLote"))
    End Sub

    ' A blank terminal takes every terminal of the card; mode M and no rows are left out.
    <Fact>
    Sub MaxLoteConcentradorCajaConTerminalEnBlanco()
        Online("R13", 1, "C"c, 1D, Lote:=3, Terminal:="T1")
        Online("R13", 2, "C"c, 1D, Lote:=5, Terminal:="T2")
        Online("R13", 3, "C"c, 1D, Lote:=9, Modo:="M"c, Terminal:="T2")
        ' " " covers every terminal; the result is 5 because batch 9 is on a mode M row.
        Assert.Equal(5L, Trans.MaxLoteConcentradorCaja("R13", "01", 100, " "))
        Assert.Equal(3L, Trans.MaxLoteConcentradorCaja("R13", "01", 100, "T1"))
        ' A terminal with no rows gives 0.
        Assert.Equal(0L, Trans.MaxLoteConcentradorCaja("R13", "01", 100, "T9"))
    End Sub

    ' The totals drop the sign stored for D, E, F and G.
    <Fact>
    Sub TotalesDeTarjetaYLote()
        Online("J14", 1, "E"c, 100D)
        Online("J14", 2, "E"c, 200D)
        Online("J14", 3, "E"c, 150D)
        Online("J14", 4, "C"c, 80D)
        Dim Total As Integer, Monto As Decimal
        ' Three E rows of 100, 200 and 150 give 3 for 450.00, summed without their stored sign.
        Trans.SumarTotalTarjeta("J14", "01", 100, "T1", "E", 1, 0, Total, Monto)
        Assert.Equal("3 450.00", Total & " " & Monto)
        Trans.SumarTotalLote("J14", "01", 10, "T1", "C", 0, Total, Monto)
        Assert.Equal("1 80.00", Total & " " & Monto)
        Trans.SumarTotalLote("J14", "01", 10, "T1", "D", 0, Total, Monto)
        ' With no D rows, both values come back as zero.
        Assert.Equal("0 0", Total & " " & Monto)
    End Sub

    ' Mode M counts in the open batch (0) and not in a closed one.
    <Fact>
    Sub ModoMSoloCuentaEnElLoteAbierto()
        Online("R14", 1, "C"c, 10D, Modo:="M"c)
        Online("R14", 2, "C"c, 20D)
        Online("R14", 3, "C"c, 30D, Lote:=2, Modo:="M"c)
        Online("R14", 4, "C"c, 40D, Lote:=2)
        Dim Total As Integer, Monto As Decimal
        Trans.SumarTotalTarjeta("R14", "01", 100, "T1", "C", 1, 0, Total, Monto)
        ' Open batch: the M row of 10 plus the O row of 20 give 2 for 30.00.
        Assert.Equal("2 30.00", Total & " " & Monto)
        Trans.SumarTotalTarjeta("R14", "01", 100, "T1", "C", 1, 2, Total, Monto)
        ' In closed batch 2, only the O row of 40 counts.
        Assert.Equal("1 40.00", Total & " " & Monto)
        Trans.SumarTotalLote("R14", "01", 10, "T1", "C", 0, Total, Monto)
        Assert.Equal("2 30.00", Total & " " & Monto)
        Trans.SumarTotalLote("R14", "01", 10, "T1", "C", 2, Total, Monto)
        Assert.Equal("1 40.00", Total & " " & Monto)
    End Sub

End Class
