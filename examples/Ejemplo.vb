' A caller's part: a till's terminal and plan, a sale and a refund, the batch close and its totals.
Imports TAPuntoMCliente

Module Ejemplo
    ''' <summary>
    ''' These ids must agree across every step: the card row ties TarId to ConId, and the close and
    ''' totals find transactions by ConId and Terminal rather than by card.
    ''' </summary>
    Const Emp As String = "EJ", Caj As String = "01", Terminal As String = "T0001", ConId As Integer = 1, TarId As Integer = 1

    Sub Main()
        Dim Cx As New clsConexion
        ' Concectar must run first; NadDato then hands out the one access object that every class
        ' below shares.
        Cx.Concectar(Entorno("TAP_SERVIDOR", "127.0.0.1"), Entorno("TAP_BASEDATO", "tapunto"), Entorno("TAP_USUARIO", "tapunto"), Entorno("TAP_CLAVE", "tapunto"))
        Dim Dato As Nad2010Dato.NadAccesoDato = Cx.NadDato()

        ' The card catalogue is the back office's; the card is added here where it is missing.
        If New clsTarjeta(Dato).ConsTarjeta("TarId = " & TarId, "").Rows.Count = 0 Then
            Dim dtTar As New DataTable("Tarjeta")
            dtTar.Columns.Add("TarId", GetType(Integer))
            dtTar.Columns.Add("TarNombre", GetType(String))
            dtTar.Columns.Add("ConId", GetType(Integer))
            ' GetInsertSQL stores the row's values as parameters that only the next Ejecutar binds
            ' and then clears, so no other statement may run between the two calls.
            Dato.Ejecutar(Dato.GetInsertSQL(dtTar.Rows.Add(TarId, "Tarjeta de ejemplo", ConId)))
        End If

        Dim Caja As New clsCaja(Dato)
        Dim drTrc As DataRow = Caja.CrearTarjetaCaja().NewRow()
        drTrc("EmpId") = Emp : drTrc("CajId") = Caj : drTrc("ConId") = ConId
        drTrc("TrcIDTerminal") = Terminal : drTrc("TrcCodComCierre") = "123456"
        Dim drTrcp As DataRow = Caja.CrearTarjetaCajaPlan().NewRow()
        drTrcp("TarId") = TarId : drTrcp("TcpCodComercio") = "123456" : drTrcp("TcpCodComDolar") = "0"
        ' Per CajaTests, saving a known terminal and card again updates them rather than adding
        ' rows, and "0" as the dollar code leaves the stored one as it is.
        Caja.GrabarTarjetaCaja(drTrc, drTrcp)

        Dim Trans As New clsTransPunto(Dato)
        Dim Ultima As DataTable = Trans.UltimaTransaccion(Emp, Caj)
        ' Numbering goes on from the till's last transaction, or starts at 1 on an empty till.
        Dim TransId As Integer = If(Ultima.Rows.Count > 0, CInt(Ultima.Rows(0)("TpoTransId")), 0)
        Dim dtTrans As DataTable = Trans.CrearTransaccion()
        ' A sale of 150 and a refund of 40; per the tests, D is stored negated but summed without
        ' its sign.
        For Each Operacion As (Op As Char, Monto As Decimal) In {("C"c, 150D), ("D"c, 40D)}
            TransId += 1
            Dim dr As DataRow = dtTrans.Rows.Add(TransId)
            dr("EmpId") = Emp : dr("CajId") = Caj : dr("TarId") = TarId : dr("MonId") = 1 : dr("TpoIDTerminal") = Terminal
            ' Lote 0 with mode O places each row in the open batch, which GrabarCierreTrans closes
            ' below.
            dr("TpoOpId") = Operacion.Op : dr("TpoModo") = "O"c : dr("TpoLote") = 0
            dr("TpoMonto") = Operacion.Monto : dr("TpoMontoAcred") = 0 : dr("TpoAcredEmp") = 0 : dr("TpoPunto") = 0
            dr("TpoFecha") = Date.Today : dr("TpoHora") = Date.Now.ToString("HH:mm:ss")
            ' True inserts the row; False would update an existing one.
            Trans.GrabarTarjetaTrans(dr, True)
        Next

        ' The terminal's last closed batch plus one, so a second run never reuses a batch number.
        Dim Lote As Integer = Trans.ConsUltimoLoteTarjeta(Emp, Caj, ConId, Terminal) + 1
        Trans.GrabarCierreTrans(Emp, Caj, ConId, Terminal, Lote, Date.Now)
        For Each Op As String In {"C", "D"}
            Dim Total As Integer, Monto As Decimal
            ' Total and Monto come back ByRef: on a first run, 1 for 150 under C and 1 for 40
            ' under D.
            Trans.SumarTotalLote(Emp, Caj, ConId, Terminal, Op, Lote, Total, Monto)
            Console.WriteLine("Batch {0}, operation {1}: {2} for {3}", Lote, Op, Total, Monto)
        Next
        Cx.Liberar(True)
    End Sub

    Function Entorno(ByVal Nombre As String, ByVal Defecto As String) As String
        ' Only an unset variable falls back to Defecto; a variable set to an empty string is used
        ' as it is.
        Return If(Environment.GetEnvironmentVariable(Nombre), Defecto)
    End Function
End Module
