' Reads and writes card transactions in two tables, TransPunto and TransPuntoOff. Each joins to
' Tarjeta through TarId. Every method builds a SQL string in the shared sSQL field (some declare a
' local of the same name instead) and runs it through the NadAccesoDato object given to the
' constructor. The nested Tb structures hold the table and column names that CrearTransaccion and
' CrearTarjetaOFF use to build empty in-memory tables. The update methods that take FinTrans open
' a transaction with IniTrans and close it only when asked, while the others run inside whatever
' transaction the caller already holds. Failures in most writers are rethrown as TAPError together
' with NadDato.
Imports Nad2010Dato
Imports Nad2010
Public Class clsTransPunto
    ''' <summary>
    ''' Shared by every method that does not declare its own local sSQL, so two calls on one
    ''' instance at the same time would overwrite each other's statement text.
    ''' </summary>
    Dim sSQL As String
    ''' <summary>
    ''' Set only by the constructor. Every query, update and transaction call in this class goes
    ''' through it.
    ''' </summary>
    Dim NadDato As NadAccesoDato
    ''' <summary>
    ''' Used for FechaSQL when writing closing dates and for CTInt when reading a lot number back.
    ''' </summary>
    Dim Fto As New NadFormato

    ''' <summary>
    ''' Holds constants only. The private Relleno fields exist because a Visual Basic structure must
    ''' declare at least one instance member.
    ''' </summary>
    Public Structure Tb
        Private Relleno As Object
        Structure TransPunto
            Private Relleno As Object
            ''' <summary>
            ''' Nombre becomes the DataTable name, and AutoIncrement and Unique are copied onto the
            ''' key column by CrearTransaccion. TpoTransId is not auto-incremented, so the caller
            ''' must supply it.
            ''' </summary>
            Const Nombre As String = "TransPunto"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Structure Cp
                Const TpoTransId As String = "TpoTransId"
                Const EmpId As String = "EmpId"
                Const CajId As String = "CajId"
                Const TarId As String = "TarId"
                Const MonId As String = "MonId"
                Const TpoMonto As String = "TpoMonto"
                Const TpoPunto As String = "TpoPunto"
                Const TpoNroTarjeta As String = "TpoNroTarjeta"
                Const TpoIDTerminal As String = "TpoIDTerminal"
                Const TpoCodComercio As String = "TpoCodComercio"
                Const TpoTicket As String = "TpoTicket"
                Const TpoLote As String = "TpoLote"
                Const TpoPlan As String = "TpoPlan"
                Const TpoTipoPlan As String = "TpoTipoPlan"
                Const TpoCuotas As String = "TpoCuotas"
                Const TpoFecha As String = "TpoFecha"
                Const TpoHora As String = "TpoHora"
                Const TpoAutoriz As String = "TpoAutoriz"
                Const TpoTextoAdicional As String = "TpoTextoAdicional"
                Const TpoTipoTerminal As String = "TpoTipoTerminal"
                Const TpoModoLectura As String = "TpoModoLectura"
                Const TpoMontoAcred As String = "TpoMontoAcred"
                Const TpoAcredEmp As String = "TpoAcredEmp"
                Const TpoOpId As String = "TpoOpId"
                Const TpoModo As String = "TpoModo"
                Const TpoCI As String = "TpoCI"
                Const TpoTransRefId As String = "TpoTransRefId"
                Const TpoEstado As String = "TpoEstado"
                Const TpoFechaCierre As String = "TpoFechaCierre"
                Const TpoNroDocOriginal As String = "TpoNroDocOriginal"
                Const TpoNroDocumento As String = "TpoNroDocumento"
                Const TpoUsuCI As String = "TpoUsuCI"
                Const TpoFactura As String = "TpoFactura"
                Const TpoInfAdicional As String = "TpoInfAdicional"
            End Structure
        End Structure
        Structure TransPuntoOff
            Private Relleno As Object
            Const Nombre As String = "TransPuntoOff"
            ''' <summary>
            ''' True here, unlike TransPunto, so the TpfId key column of tables built by
            ''' CrearTarjetaOFF numbers itself locally. GrabarTarjetaOFF replaces it with the
            ''' database identity on insert.
            ''' </summary>
            Const AutoIncrement As Boolean = True
            Const Unique As Boolean = True
            Structure Cp
                Const TpfId As String = "TpfId"
                Const TpfTransId As String = "TpfTransId"
                Const EmpId As String = "EmpId"
                Const CajId As String = "CajId"
                Const TarId As String = "TarId"
                Const MonId As String = "MonId"
                Const TpfMonto As String = "TpfMonto"
                Const TpfMontoAcred As String = "TpfMontoAcred"
                Const TpfPunto As String = "TpfPunto"
                Const TpfAcredEmp As String = "TpfAcredEmp"
                Const TpfNroTarjeta As String = "TpfNroTarjeta"
                Const TpfNroTarEnc As String = "TpfNroTarEnc"
                Const TpfVencimiento As String = "TpfVencimiento"
                Const TpfCI As String = "TpfCI"
                Const TpfIDTerminal As String = "TpfIDTerminal"
                Const TpfCodComercio As String = "TpfCodComercio"
                Const TpfTicket As String = "TpfTicket"
                Const TpfLote As String = "TpfLote"
                Const TpfPlan As String = "TpfPlan"
                Const TpfTipoPlan As String = "TpfTipoPlan"
                Const TpfCuotas As String = "TpfCuotas"
                Const TpfFecha As String = "TpfFecha"
                Const TpfHora As String = "TpfHora"
                Const TpfModo As String = "TpfModo"
                Const TpfEstado As String = "TpfEstado"
                Const TpfAutoriz As String = "TpfAutoriz"
                Const TpfTextoAdicional As String = "TpfTextoAdicional"
                Const TpfTipoTerminal As String = "TpfTipoTerminal"
                Const TpfModoLectura As String = "TpfModoLectura"
                Const TpfIDClave As String = "TpfIDClave"
                Const TpfTrackI As String = "TpfTrackI"
                Const TpfTrackII As String = "TpfTrackII"
                ''' <summary>
                ''' Keeps the Tpo prefix instead of Tpf. MinFechaLoteCero filters TransPuntoOff by
                ''' this exact name, so renaming it would break that query.
                ''' </summary>
                Const TpoOpId As String = "TpoOpId"
                Const TpfNroDocumento As String = "TpfNroDocumento"
                Const TpfNroDocOriginal As String = "TpfNroDocOriginal"
                Const TpfUsuCI As String = "TpfUsuCI"
                Const TpfFactura As String = "TpfFactura"
                Const TpfInfAdicional As String = "TpfInfAdicional"
            End Structure
        End Structure
        ''' <summary>
        ''' Name constants for the TransPuntoOp table, keyed by the same TpoOpId letter that the
        ''' transaction tables store.
        ''' </summary>
        Structure TransPuntoOp
            Private Relleno As Object
            Const Nombre As String = "TransPuntoOp"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Structure Cp
                Const TpoOpId As String = "TpoOpId"
                Const TpoOpNombre As String = "TpoOpNombre"
                Const TpoOpNomAbr As String = "TpoOpNomAbr"
            End Structure
        End Structure
    End Structure

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' SQL literal, e.g. O'Neil
    ''' becomes O''Neil. Only string arguments pass through it; numeric arguments are concatenated
    ''' as they are.
    ''' </summary>
    Private Function SqlTexto(ByVal Valor As String) As String
        SqlTexto = Replace(Valor, "'", "''")
    End Function

    ''' <summary>
    ''' Starts a transaction, updates the state and document number of one TransPuntoOff row by
    ''' TpfId, and commits only when FinTrans is True. This lets a caller chain more work before
    ''' closing. A failure throws TAPError, so a False result is never actually returned.
    ''' </summary>
    Public Function ActualizarEstadoOFF(ByVal IdOFF As Integer, ByVal Estado As String, ByVal NroDocumento As String, ByVal FinTrans As Boolean) As Boolean
        Try
            ActualizarEstadoOFF = False
            NadDato.IniTrans()
            sSQL = "UpDate TransPuntoOff Set TpfEstado = '" & SqlTexto(Estado) & "',TpfNroDocumento ='" & SqlTexto(NroDocumento) & "' Where TpfId = " & IdOFF
            NadDato.Ejecutar(sSQL)
            If FinTrans Then NadDato.FinTrans()
            ActualizarEstadoOFF = True
        Catch ex As System.Exception
            Throw New TAPError(ex, NadDato)
        End Try
    End Function

    ''' <summary>
    ''' Same transaction pattern as ActualizarEstadoOFF, but it sets TpfTransId, TpfTicket and
    ''' TpfEstado. The state is written here as a bare number rather than a quoted text.
    ''' </summary>
    Public Function ActualizarTarjetaOFF(ByVal IdOFF As Integer, ByVal TransId As Integer, ByVal Ticket As Integer,
                                             ByVal Estado As Integer, ByVal FinTrans As Boolean) As Boolean
        Try
            ActualizarTarjetaOFF = False
            NadDato.IniTrans()
            sSQL = "UpDate TransPuntoOff Set TpfTransId = " & TransId & ",TpfTicket = " & Ticket &
                    ",TpfEstado = " & Estado & " Where TpfId = " & IdOFF
            NadDato.Ejecutar(sSQL)
            If FinTrans Then NadDato.FinTrans()
            ActualizarTarjetaOFF = True
        Catch ex As System.Exception
            Throw New TAPError(ex, NadDato)
        End Try
    End Function

    ''' <summary>
    ''' No transaction is opened here, so the write joins the caller's transaction if there is one.
    ''' The row is passed ByRef and is changed in place on insert.
    ''' </summary>
    Public Function GrabarTarjetaOFF(ByRef dr As DataRow, ByVal Crear As Boolean) As Boolean
        GrabarTarjetaOFF = False
        Try
            If Crear Then
                ' Sends the insert and the identity query as one batch. Ejecutar with True returns
                ' the scalar result, which is the new TpfId written back into the row so the
                ' caller holds the real key.
                sSQL = NadDato.GetInsertSQL(dr) & ";" & NadDato.GetSQLIdentity("TransPuntoOff", "TpfId")
                dr("TpfId") = NadDato.Ejecutar(sSQL, True)
            Else
                ' The update is keyed only on TpfId, so the row must already carry the key that
                ' was returned when it was created.
                sSQL = NadDato.GetUpdateSQL(dr) & " Where TpfId = " & dr("TpfId")
                NadDato.Ejecutar(sSQL)
            End If
            GrabarTarjetaOFF = True
        Catch ex As System.Exception
            Throw New TAPError(ex, NadDato)
        End Try
    End Function

    ''' <summary>
    ''' Removes every TransPuntoOff row still in state P for one company and register. It runs
    ''' inside the caller's transaction, if any.
    ''' </summary>
    Public Sub BorrarTarjetaPendOFF(ByVal IdEmp As String, ByVal IdCaja As String, ByVal FinTrans As Boolean)
        Try
            sSQL = "Delete from TransPuntoOff Where CajId = '" & SqlTexto(IdCaja) & "' And EmpId = '" & SqlTexto(IdEmp) & "' And TpfEstado ='P'"
            NadDato.Ejecutar(sSQL)
        Catch ex As System.Exception
            Throw New TAPError(ex, NadDato)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other writers, any exception is caught here and reported only through the False
    ''' result.
    ''' </summary>
    Public Function BorrarTarjetaPuntoOFF(ByVal TpfId As Integer) As Boolean
        BorrarTarjetaPuntoOFF = False
        Try
            sSQL = "Delete from TransPuntoOff Where TpfId = " & TpfId
            NadDato.Ejecutar(sSQL)
            BorrarTarjetaPuntoOFF = True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Saves one TransPunto row. For operations D, E, F and G the four amounts are stored with the
    ''' opposite sign. The Finally block flips them back, so the caller's row keeps its original
    ''' signs even when the save throws. For example, TpoMonto 150 with TpoOpId E is stored as -150
    ''' and the row shows 150 again afterwards.
    ''' </summary>
    Public Function GrabarTarjetaTrans(ByRef dr As DataRow, ByVal Crear As Boolean) As Boolean
        GrabarTarjetaTrans = False
        Try
            ' Every row saved here gets reference 0, and this value is not restored afterwards.
            ' ConsTarjetaTransId matches on this column, so such rows are found only with
            ' TransRefId 0.
            dr("TpoTransRefId") = 0
            Select Case dr("TpoOpId")
                Case "D", "E", "F", "G"
                    dr("TpoMonto") = dr("TpoMonto") * -1
                    dr("TpoMontoAcred") = dr("TpoMontoAcred") * -1
                    dr("TpoAcredEmp") = dr("TpoAcredEmp") * -1
                    dr("TpoPunto") = dr("TpoPunto") * -1
            End Select
            If Crear Then
                sSQL = NadDato.GetInsertSQL(dr)
                NadDato.Ejecutar(sSQL)
            Else
                ' An update is keyed on both TpoTransId and EmpId, so the same transaction number
                ' may exist under different companies.
                sSQL = NadDato.GetUpdateSQL(dr) & " Where TpoTransId = " & dr("TpoTransId") & " And EmpId = '" & SqlTexto(dr("EmpId").ToString()) & "'"
                NadDato.Ejecutar(sSQL)
            End If
            GrabarTarjetaTrans = True
        Catch ex As System.Exception
            Throw New TAPError(ex, NadDato)
        Finally
            'Restaurar clausula de OpId D,E,F,G para Sumar o restar del monto de tarjeta trans
            Select Case dr("TpoOpId")
                Case "D", "E", "F", "G"
                    dr("TpoMonto") = dr("TpoMonto") * -1
                    dr("TpoMontoAcred") = dr("TpoMontoAcred") * -1
                    dr("TpoAcredEmp") = dr("TpoAcredEmp") * -1
                    dr("TpoPunto") = dr("TpoPunto") * -1
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Finds one transaction by company, transaction number and reference. A row saved through
    ''' GrabarTarjetaTrans matches only when TransRefId is 0.
    ''' </summary>
    Public Function ConsTarjetaTransId(ByVal EmpId As String, ByVal TransId As Integer, ByVal TransRefId As Integer) As DataTable
        Dim Filtro As String
        Filtro = "EmpId = '" & SqlTexto(EmpId) & "' And TpoTransId = " & TransId & " And  TpoTransRefId = " & TransRefId
        ConsTarjetaTransId = ConsTarjetaTrans(Filtro)
    End Function

    ''' <summary>
    ''' Filtro and Orden are inserted verbatim, so any text values in them must already be quoted
    ''' and escaped by the caller. Without Orden, rows come back by TpoTransId. The result carries
    ''' columns of both TransPunto and Tarjeta and is named TransPunto.
    ''' </summary>
    Public Function ConsTarjetaTrans(ByVal Filtro As String, Optional ByVal Orden As String = "") As DataTable
        sSQL = "Select * From TransPunto Tpo inner join Tarjeta Tar On Tpo.TarId = Tar.TarId"
        If Filtro <> "" Then sSQL = sSQL & " Where " & Filtro
        If Orden <> "" Then
            sSQL = sSQL & " Order By " & Orden
        Else
            sSQL = sSQL & " Order By TpoTransId"
        End If
        ConsTarjetaTrans = NadDato.GetTable(sSQL)
        ConsTarjetaTrans.TableName = "TransPunto"
    End Function

    ''' <summary>
    ''' Returns the single TransPuntoOff row with the given TpfId joined to its card, or an empty
    ''' table if there is none.
    ''' </summary>
    Public Function ConsTransOFFId(ByVal IdTarjetaOFF As Integer) As DataTable
        Dim Filtro As String
        Filtro = "TpfId = " & IdTarjetaOFF
        ConsTransOFFId = ConsTransOFF(Filtro)
    End Function

    ''' <summary>
    ''' Works like ConsTarjetaTrans but against TransPuntoOff, defaults to ordering by TpfId, and
    ''' names the result TransPuntoOff.
    ''' </summary>
    Public Function ConsTransOFF(ByVal Filtro As String, Optional ByVal Orden As String = "") As DataTable
        sSQL = "Select * From TransPuntoOff Tpf inner join Tarjeta Tar On Tpf.TarId = Tar.TarId"
        If Filtro <> "" Then sSQL = sSQL & " Where " & Filtro
        If Orden <> "" Then
            sSQL = sSQL & " Order By " & Orden
        Else
            sSQL = sSQL & " Order By TpfId"
        End If
        ConsTransOFF = NadDato.GetTable(sSQL)
        ConsTransOFF.TableName = "TransPuntoOff"
    End Function

    ''' <summary>
    ''' Lists every TransPunto row of one lot for a company, register, concentrator (Tar.ConId) and
    ''' terminal. There is no Order By, so row order is whatever the database returns.
    ''' </summary>
    Public Function ConsTransLote(ByVal EmpId As String, ByVal CajId As String, ByVal ConId As Integer, ByVal Lote As Integer, ByVal TermId As String) As DataTable
        sSQL = "Select * From TransPunto Tpo inner join Tarjeta Tar On Tpo.TarId = Tar.TarId Where Tpo.EmpId = '" & SqlTexto(EmpId) & "' And Tpo.CajId = '" & _
                SqlTexto(CajId) & "'And Tar.ConId = " & ConId & " And Tpo.TpoLote = " & Lote & " And Tpo.TpoIDTerminal = '" & SqlTexto(TermId) & "'"

        ConsTransLote = NadDato.GetTable(sSQL)
        ConsTransLote.TableName = "TransPunto"
    End Function

    ''' <summary>
    ''' Picks the latest row from each table by its highest transaction id, then returns a copy of
    ''' whichever is more recent by date, and by hour when the dates are equal. On a full tie the
    ''' TransPunto row wins. If both tables are empty, an empty copy with the TransPunto columns is
    ''' returned.
    ''' </summary>
    Public Function UltimaTransaccion(ByVal EmpId As String, ByVal CajaId As String) As DataTable
        Dim dt As DataTable
        Dim dtp As DataTable

        sSQL = "Select Top 1 Tpf.*,Tar.TarNombre,Tar.ConId From TransPuntoOff Tpf Inner Join Tarjeta Tar On Tar.TarId = Tpf.TarId Where EmpId = '" & SqlTexto(EmpId) &
                "' And CajId = '" & SqlTexto(CajaId) & "' Order By TpfTransId Desc"
        dt = NadDato.GetTable(sSQL)
        dt.TableName = "TransPuntoOff"

        sSQL = "Select Top 1 Tp.*,Tar.TarNombre,Tar.ConId From TransPunto Tp Inner Join Tarjeta Tar On Tar.TarId = Tp.TarId Where EmpId = '" & SqlTexto(EmpId) &
                "' And CajId = '" & SqlTexto(CajaId) & "' Order By TpoTransId Desc"
        dtp = NadDato.GetTable(sSQL)
        dtp.TableName = "TransPunto"

        UltimaTransaccion = dtp.Copy
        If dt.Rows.Count > 0 And dtp.Rows.Count > 0 Then
            ' For example, with equal dates an off row at hour 10:15 beats a TransPunto row at
            ' 09:30. With equal dates and hours, the default from dtp.Copy stands.
            If dt.Rows(0)("TpfFecha") > dtp.Rows(0)("TpoFecha") Or (dt.Rows(0)("TpfFecha") = dtp.Rows(0)("TpoFecha") And dt.Rows(0)("TpfHora") > dtp.Rows(0)("TpoHora")) Then UltimaTransaccion = dt.Copy
        ElseIf dt.Rows.Count > 0 Then
            UltimaTransaccion = dt.Copy
        ElseIf dtp.Rows.Count > 0 Then
            UltimaTransaccion = dtp.Copy
        End If
    End Function

    ''' <summary>
    ''' Writes into FechaCierre the earliest date among open-lot (TpoLote 0) TransPunto rows and
    ''' TransPuntoOff rows with operation C, F or G. The TransPuntoOff branch has no lot filter.
    ''' </summary>
    Public Sub MinFechaLoteCero(ByVal Empresa As String, ByVal Caja As String, ByVal IdTarjeta As Short, ByRef FechaCierre As Date)
        Dim dtFecha As DataTable
        Dim sSql As String

        ' Each branch wraps Min in IsNull with GETDATE, so each always yields one row. With no
        ' matching rows at all, the result is the server's current date. Sorting ascending puts
        ' the earliest date in row 0.
        sSql = "Select IsNull(Min(TpoFecha),GETDATE()) Fecha From TransPunto Where EmpId = '" & SqlTexto(Empresa) & "' And CajId = '" & SqlTexto(Caja) &
                "' And TarId = " & IdTarjeta & " And TpoLote = 0 And TpoOpId in('C','F','G') " &
                "Union All " &
                "Select IsNull(Min(TpfFecha),GETDATE()) Fecha From TransPuntoOff Where EmpId = '" & SqlTexto(Empresa) & "' And CajId = '" & SqlTexto(Caja) &
                "' And TarId = " & IdTarjeta & " And TpoOpId in('C','F','G') ORDER BY Fecha Asc"

        dtFecha = NadDato.GetTable(sSql)
        FechaCierre = dtFecha.Rows(0).Item("Fecha")

    End Sub
    'Obtener el ultimo Lote del Concentrador de una caja para un determinado IDTerminal
    Public Function MaxLoteConcentradorCaja(ByVal Empresa As String, ByVal Caja As String, ByVal IdTarjeta As Integer, ByVal IDTerminal As String) As Long
        ' Returns the highest lot for one card, ignoring rows whose TpoModo is M. The terminal
        ' filter is added only when IDTerminal is not blank.
        Dim dt As DataTable
        MaxLoteConcentradorCaja = 0
        Dim sSQL As String = "Select Max(TpoLote) Lote From TransPunto Tpo Inner Join Tarjeta Tar on Tpo.TarId = Tar.TarId Where Tpo.EmpId = '" & SqlTexto(Empresa) &
            "' And Tpo.CajId = '" & SqlTexto(Caja) & "' And Tar.TarId = " & IdTarjeta & " And TpoModo <> 'M'"
        If Trim(IDTerminal) <> "" Then sSQL = sSQL & " And Tpo.TpoIDTerminal = '" & SqlTexto(IDTerminal) & "'"
        dt = NadDato.GetTable(sSQL)
        ' Max over no matching rows still returns one row with a NULL value, so the IsNull check
        ' is what leaves the result at 0.
        If dt.Rows.Count > 0 Then
            If Not dt.Rows(0).IsNull("Lote") Then MaxLoteConcentradorCaja = dt.Rows(0).Item("Lote")
        End If
    End Function

    ''' <summary>
    ''' Returns one row per terminal of a concentrator, with that terminal's highest lot, excluding
    ''' TpoModo M, ordered by terminal id.
    ''' </summary>
    Public Function MaxLoteConcentradorCaja(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select Max(TpoLote) TpoLote, TpoIDTerminal From TransPunto Tpo inner join Tarjeta Tar on Tpo.TarId = Tar.TarId " &
                "Where Tpo.EmpId = '" & SqlTexto(Empresa) & "' And Tpo.CajId = '" & SqlTexto(Caja) & "' And Tar.ConId = " & IDConcentrador & " And Tpo.TpoModo <> 'M' " &
                "Group By Tpo.TpoIDTerminal Order By Tpo.TpoIDTerminal"
        Return NadDato.GetTable(sSQL)
    End Function

    ''' <summary>
    ''' Builds an empty table whose column names come from Tb.TransPunto.Cp, typed as decimals for
    ''' amounts, dates for TpoFecha and TpoFechaCierre, and chars for the one-letter codes.
    ''' </summary>
    Public Function CrearTransaccion() As DataTable
        CrearTransaccion = New DataTable(Tb.TransPunto.Nombre)
        CrearTransaccion.TableName = Tb.TransPunto.Nombre
        With CrearTransaccion.Columns
            .Add(Tb.TransPunto.Cp.TpoTransId, GetType(Integer))
            .Add(Tb.TransPunto.Cp.EmpId, GetType(String))
            .Add(Tb.TransPunto.Cp.CajId, GetType(String))
            .Add(Tb.TransPunto.Cp.TarId, GetType(Integer))
            .Add(Tb.TransPunto.Cp.MonId, GetType(Integer))
            .Add(Tb.TransPunto.Cp.TpoMonto, GetType(Decimal))
            .Add(Tb.TransPunto.Cp.TpoPunto, GetType(Decimal))
            .Add(Tb.TransPunto.Cp.TpoNroTarjeta, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoIDTerminal, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoCodComercio, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoTicket, GetType(Integer))
            .Add(Tb.TransPunto.Cp.TpoLote, GetType(Integer))
            .Add(Tb.TransPunto.Cp.TpoPlan, GetType(Integer))
            .Add(Tb.TransPunto.Cp.TpoTipoPlan, GetType(Integer))
            .Add(Tb.TransPunto.Cp.TpoCuotas, GetType(Integer))
            .Add(Tb.TransPunto.Cp.TpoFecha, GetType(Date))
            .Add(Tb.TransPunto.Cp.TpoHora, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoAutoriz, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoTextoAdicional, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoTipoTerminal, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoModoLectura, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoMontoAcred, GetType(Decimal))
            .Add(Tb.TransPunto.Cp.TpoAcredEmp, GetType(Decimal))
            .Add(Tb.TransPunto.Cp.TpoOpId, GetType(Char))
            .Add(Tb.TransPunto.Cp.TpoModo, GetType(Char))
            .Add(Tb.TransPunto.Cp.TpoCI, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoTransRefId, GetType(Integer))
            .Add(Tb.TransPunto.Cp.TpoEstado, GetType(Char))
            .Add(Tb.TransPunto.Cp.TpoFechaCierre, GetType(Date))
            .Add(Tb.TransPunto.Cp.TpoNroDocOriginal, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoNroDocumento, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoUsuCI, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoFactura, GetType(String))
            .Add(Tb.TransPunto.Cp.TpoInfAdicional, GetType(String))
        End With
        With CrearTransaccion
            ' Non-auto-increment but unique, so adding two rows with the same TpoTransId to this
            ' table throws.
            .Columns(Tb.TransPunto.Cp.TpoTransId).AutoIncrement = Tb.TransPunto.AutoIncrement
            .Columns(Tb.TransPunto.Cp.TpoTransId).Unique = Tb.TransPunto.Unique
        End With
    End Function

    ''' <summary>
    ''' Builds an empty table with the Tb.TransPuntoOff.Cp columns. TpfId numbers itself in memory
    ''' until GrabarTarjetaOFF reads back the database identity.
    ''' </summary>
    Public Function CrearTarjetaOFF() As DataTable
        CrearTarjetaOFF = New DataTable(Tb.TransPuntoOff.Nombre)
        CrearTarjetaOFF.TableName = Tb.TransPuntoOff.Nombre
        With CrearTarjetaOFF.Columns
            .Add(Tb.TransPuntoOff.Cp.TpfId, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfTransId, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.EmpId, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.CajId, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TarId, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.MonId, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfMonto, GetType(Decimal))
            .Add(Tb.TransPuntoOff.Cp.TpfMontoAcred, GetType(Decimal))
            .Add(Tb.TransPuntoOff.Cp.TpfPunto, GetType(Decimal))
            .Add(Tb.TransPuntoOff.Cp.TpfAcredEmp, GetType(Decimal))
            .Add(Tb.TransPuntoOff.Cp.TpfNroTarjeta, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfNroTarEnc, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfVencimiento, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfCI, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfIDTerminal, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfCodComercio, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfTicket, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfLote, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfPlan, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfTipoPlan, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfCuotas, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfFecha, GetType(Date))
            .Add(Tb.TransPuntoOff.Cp.TpfHora, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfModo, GetType(Char))
            .Add(Tb.TransPuntoOff.Cp.TpfEstado, GetType(Char))
            .Add(Tb.TransPuntoOff.Cp.TpfAutoriz, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfTextoAdicional, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfTipoTerminal, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfModoLectura, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfIDClave, GetType(Integer))
            .Add(Tb.TransPuntoOff.Cp.TpfTrackI, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfTrackII, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpoOpId, GetType(Char))
            .Add(Tb.TransPuntoOff.Cp.TpfNroDocumento, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfNroDocOriginal, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfUsuCI, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfFactura, GetType(String))
            .Add(Tb.TransPuntoOff.Cp.TpfInfAdicional, GetType(String))
        End With
        With CrearTarjetaOFF
            .Columns(Tb.TransPuntoOff.Cp.TpfId).AutoIncrement = Tb.TransPuntoOff.AutoIncrement
            .Columns(Tb.TransPuntoOff.Cp.TpfId).Unique = Tb.TransPuntoOff.Unique
        End With
    End Function

    ''' <summary>
    ''' Puts one transaction into a lot and stamps its closing date, clearing TpoTextoAdicional. The
    ''' TpoLote = 0 condition means a row already in a lot is left untouched, and calling this twice
    ''' changes nothing the second time.
    ''' </summary>
    Public Sub GrabarLoteTrans(ByVal EmpId As String, ByVal TransId As String, ByVal Lote As Integer, ByVal FechaCierre As Date)
        Try
            sSQL = "UpDate TransPunto Set TpoFechaCierre = " & Fto.FechaSQL(FechaCierre) & ", TpoLote = " & Lote & ", TpoTextoAdicional=''" &
                " Where EmpId = '" & SqlTexto(EmpId) & "' And TpoTransId = '" & SqlTexto(TransId) & "' And TpoLote = 0"
            NadDato.Ejecutar(sSQL)
        Catch ex As System.Exception
            Throw New TAPError(ex, NadDato)
        End Try
    End Sub

    ''' <summary>
    ''' Closes every open (lot 0) TransPunto row of a register, concentrator and terminal into the
    ''' given lot in one statement. It uses an UPDATE with a FROM join so the concentrator can be
    ''' read from Tarjeta.
    ''' </summary>
    Public Sub GrabarCierreTrans(ByVal EmpId As String, ByVal CajId As String, ByVal ConId As Integer, ByVal IdTerminal As String, _
                              ByVal Lote As Integer, ByVal FechaCierre As Date)
        Try
            sSQL = "Update TransPunto Set TpoLote = " & Lote & ", TpoFechaCierre = " & Fto.FechaSQL(FechaCierre) & ", TpoTextoAdicional ='' " &
                   "From TransPunto Tpo Inner Join Tarjeta Tar On Tar.TarId = Tpo.TarId " & _
            "Where(Tpo.EmpId = '" & SqlTexto(EmpId) & "' And Tpo.CajId = '" & SqlTexto(CajId) & "' And Tar.ConId = " & ConId & _
            " And Tpo.TpoIdTerminal = '" & SqlTexto(IdTerminal) & "'  And Tpo.TpoLote = 0 )"
            NadDato.Ejecutar(sSQL)
        Catch ex As System.Exception
            Throw New TAPError(ex, NadDato)
        End Try
    End Sub

    ''' <summary>
    ''' Counts and sums TpoMonto for one card, terminal, operation, currency and lot. Both outputs
    ''' are reset to 0 first, so no match leaves them at 0.
    ''' </summary>
    Public Sub SumarTotalTarjeta(ByVal Empresa As String, ByVal Caja As String, ByVal IDTarjeta As Integer, ByVal IDTerminal As String,
                               ByVal Op As String, ByVal Moneda As Integer, ByVal Lote As Integer, ByRef TOp As Integer,
                               ByRef TMonto As Decimal)
        Dim dt As DataTable
        Dim sSQL As String
        TOp = 0
        TMonto = 0
        sSQL = "Select Count(*) As TR, Sum(TpoMonto) As TM From TransPunto" & _
                    " Where EmpId = '" & SqlTexto(Empresa) & "' And CajId = '" & SqlTexto(Caja) & "' And TarId = " & IDTarjeta & _
                    " And TpoIDTerminal = '" & SqlTexto(IDTerminal) & "' And TpoOpId = '" & SqlTexto(Op) & "' And MonId = '" & Moneda & "' And TpoLote = " & Lote
        ' For a closed lot, TpoModo M rows are left out of the totals. For lot 0 they are
        ' included.
        If Lote > 0 Then sSQL = sSQL & " And TpoModo <> 'M'"
        ' TarId is fixed by the filter, so grouping by it yields at most one row.
        sSQL = sSQL & " Group By TarId"
        If NadDato.GetTableReg(sSQL, dt) Then
            If Not dt.Rows(0).IsNull("TM") Then
                TOp = dt.Rows(0)("TR")
                ' The absolute value undoes the sign that GrabarTarjetaTrans stores for D, E, F
                ' and G operations. For example, two E rows stored as -100 and -50 give TOp 2 and
                ' TMonto 150.
                TMonto = Math.Abs(dt.Rows(0)("TM"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Totals like SumarTotalTarjeta, but across every card of a concentrator and without a
    ''' currency filter. The same M exclusion applies for lots above 0, and the same absolute value
    ''' is taken.
    ''' </summary>
    Public Sub SumarTotalLote(ByVal EmpId As String, ByVal CajId As String, ByVal ConId As Integer, ByVal IDTerminal As String,
                               ByVal Op As String, ByVal Lote As Integer, ByRef Total As Integer, ByRef Monto As Decimal)
        Dim dt As DataTable
        Dim sSQL As String
        Total = 0
        Monto = 0
        sSQL = "Select Count(*) As TR, Sum(TpoMonto) As TM From TransPunto Tpo Inner Join Tarjeta Tar On Tpo.TarId = Tar.TarId " &
                    "Where Tpo.EmpId = '" & SqlTexto(EmpId) & "' And Tpo.CajId = '" & SqlTexto(CajId) & "' And Tar.ConId = " & ConId & _
                    " And Tpo.TpoIDTerminal = '" & SqlTexto(IDTerminal) & "' And Tpo.TpoOpId = '" & SqlTexto(Op) & "' And Tpo.TpoLote = " & Lote
        If Lote > 0 Then sSQL = sSQL & " And TpoModo <> 'M'"
        sSQL = sSQL & " Group By Tar.ConId "
        If NadDato.GetTableReg(sSQL, dt) Then
            If Not dt.Rows(0).IsNull("TM") Then
                Total = dt.Rows(0)("TR")
                Monto = Math.Abs(dt.Rows(0)("TM"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the highest lot recorded for a concentrator and terminal, or 0 when it has no rows.
    ''' Unlike MaxLoteConcentradorCaja, rows with TpoModo M are counted. If only open rows exist,
    ''' the result is 0.
    ''' </summary>
    Public Function ConsUltimoLoteTarjeta(ByVal EmpId As String, ByVal CajId As String, ByVal ConId As Integer, ByVal IDTerminal As String) As Integer
        Dim dt As DataTable
        sSQL = "Select Top 1 TpoLote From TransPunto Tpo Inner join Tarjeta Tar on Tpo.TarId = Tar.TarId" & _
                    " Where Tpo.EmpId = '" & SqlTexto(EmpId) & "' And Tpo.CajId = '" & SqlTexto(CajId) & "' And Tar.ConId = " & ConId & _
                    " And Tpo.TpoIDTerminal = '" & SqlTexto(IDTerminal) & "' Order By TpoLote Desc"
        dt = NadDato.GetTable(sSQL)

        dt.TableName = Tb.TransPunto.Nombre
        If dt.Rows.Count > 0 Then
            ConsUltimoLoteTarjeta = Fto.CTInt(dt.Rows(0)(Tb.TransPunto.Cp.TpoLote))
        Else
            ConsUltimoLoteTarjeta = 0
        End If
    End Function

    ''' <summary>
    ''' Every method depends on the data access object given here, including the transaction calls
    ''' made by the FinTrans methods.
    ''' </summary>
    Sub New(ByRef Dato As NadAccesoDato)
        NadDato = Dato
    End Sub

End Class
