Imports Nad2010Dato
''' <summary>
''' Reads and writes the register tables CajaEmp, TarjetaCaja, TarjetaCajaPlan and CajaLectura
''' through the NadAccesoDato passed to the constructor. Each statement is built as text: string
''' values go through TextoSQL and numeric values are concatenated directly.
''' </summary>
Public Class clsCaja
    ''' <summary>
    ''' Holds the last statement built by most methods. GrabarTarjetaCaja declares a local sSQL that
    ''' hides this field.
    ''' </summary>
    Dim sSQL As String
    Dim NadDato As NadAccesoDato

#Region " Estructuras"
    ''' <summary>
    ''' Groups table names and column names as constants, so code can write Tb.X.Nombre and
    ''' Tb.X.Cp.Column instead of literal strings. Each nested structure has a Vacio member because
    ''' a Visual Basic structure must declare at least one instance member; only the constants are
    ''' used.
    ''' </summary>
    Structure Tb
        Private Vacio As Object
        Structure TarjetaCaja
            Private Vacio As Object
            Const Nombre = "TarjetaCaja"
            Const AutoIncrement = False
            Const Unique = True
            Structure Cp
                Private Vacio As Object
                Const EmpId = "EmpId"
                Const CajId = "CajId"
                Const ConId = "ConId"
                Const TrcIDTerminal = "TrcIDTerminal"
                Const TrcCodComCierre = "TrcCodComCierre"
                Const TrcUltLineaId = "TrcUltLineaId"
            End Structure
        End Structure
        Structure TarjetaCajaPlan
            Private Vacio As Object
            Const Nombre = "TarjetaCajaPlan"
            Const AutoIncrement = False
            Const Unique = True
            Structure Cp
                Private Vacio As Object
                Const EmpId = "EmpId"
                Const CajId = "CajId"
                Const ConId = "ConId"
                Const TrcIDTerminal = "TrcIDTerminal"
                Const TcpLineaId = "TcpLineaId"
                Const TarId = "TarId"
                Const TcpCodComercio = "TcpCodComercio"
                Const TcpCodComDolar = "TcpCodComDolar"
            End Structure
        End Structure
        Structure CajaLectura
            Private Vacio As Object
            Const Nombre = "CajaLectura"
            ''' <summary>
            ''' CajaLectura is the only table here marked AutoIncrement, matching LecId, whose value
            ''' GrabarCajaLectura reads back from the database after inserting.
            ''' </summary>
            Const AutoIncrement = True
            Const Unique = True
            Structure Cp
                Private Vacio As Object
                Const LecId = "LecId"
                Const LecEmpId = "LecEmpId"
                Const LecCajId = "LecCajId"
                Const LecTexto = "LecTexto"
                Const LecIDClave = "LecIDClave"
            End Structure
        End Structure
        Structure CajaEmp
            Private Vacio As Object
            Const Nombre = "CajaEmp"
            Const AutoIncrement = False
            Const Unique = True
            Structure Cp
                Private Vacio As Object
                Const EmpId = "EmpId"
                Const CajId = "CajId"
                Const CajDescripcion = "CajDescripcion"
                Const LocId = "LocId"
                Const CajEstado = "CajEstado"
                Const CajProceso = "CajProceso"
                Const CajPPPuerto = "CajPPPuerto"
                Const CajPPModelo = "CajPPModelo"
            End Structure
        End Structure

    End Structure

    Enum CAJA_ESTADO
        Incativa = 0
        Activa = 1
    End Enum

    ''' <summary>
    ''' One-letter codes for the CajProceso column, which is the value AcEstadoEmpCaja writes.
    ''' </summary>
    Structure CAJA_PROCESO
        Private Vacio As Object
        Const EnProceso = "P"
        Const Inactiva = "I"
    End Structure

#End Region
#Region " Caja "

    ''' <summary>
    ''' Returns the CajaEmp rows for one company and register. The table is empty when none match.
    ''' </summary>
    Public Function ConsCaja(ByVal Empresa As String, ByVal Caja As String) As DataTable

        sSQL = "Select * From CajaEmp Where EmpId = '" & TextoSQL(Empresa) & "'" & _
               " And CajId = '" & TextoSQL(Caja) & "'"
        ConsCaja = NadDato.GetTable(sSQL)
        ConsCaja.TableName = Tb.CajaEmp.Nombre

    End Function

    ''' <summary>
    ''' Joins each terminal to its plan rows on all four shared key columns, then keeps company,
    ''' register, ConId and one card TarId. The result has one row per matching plan, and its
    ''' TableName is set to the CajaEmp name.
    ''' </summary>
    Public Function ConsTarjetaCaja(ByVal Empresa As String, ByVal Caja As String, ByVal ConId As Integer, ByVal TarId As Integer) As DataTable

        sSQL = "Select * From TarjetaCaja Tc " & _
               "Inner Join TarjetaCajaPlan Tcp On Tc.EmpId = Tcp.EmpId And Tc.CajId = Tcp.CajId And Tc.ConId = Tcp.ConId And Tc.TrcIDTerminal = Tcp.TrcIDTerminal " & _
               "where Tc.EmpId = '" & TextoSQL(Empresa) & _
               "' And Tc.CajId = '" & TextoSQL(Caja) & _
               "' And Tc.ConId = " & ConId & _
               " And Tcp.TarId = " & TarId

        ConsTarjetaCaja = NadDato.GetTable(sSQL)
        ConsTarjetaCaja.TableName = Tb.CajaEmp.Nombre

    End Function

    ''' <summary>
    ''' Same join as ConsTarjetaCaja, but filtered by terminal id instead of card, so it returns
    ''' every plan row of that one terminal.
    ''' </summary>
    Public Function ConsTarjetaCajaTerminal(ByVal Empresa As String, ByVal Caja As String, ByVal ConId As Integer, ByVal IDTerminal As String) As DataTable

        sSQL = "Select * From TarjetaCaja Tc " & _
               "Inner Join TarjetaCajaPlan Tcp On Tc.EmpId = Tcp.EmpId And Tc.CajId = Tcp.CajId And Tc.ConId = Tcp.ConId And Tc.TrcIDTerminal = Tcp.TrcIDTerminal " & _
               "where Tc.EmpId = '" & TextoSQL(Empresa) & _
               "' And Tc.CajId = '" & TextoSQL(Caja) & _
               "' And Tc.ConId = " & ConId & _
               " And Tc.TrcIDTerminal = '" & TextoSQL(IDTerminal) & "'"

        ConsTarjetaCajaTerminal = NadDato.GetTable(sSQL)
        ConsTarjetaCajaTerminal.TableName = Tb.CajaEmp.Nombre

    End Function

    ''' <summary>
    ''' Writes the CajProceso code of one register. The row count from Ejecutar is ignored, so an
    ''' unknown company or register completes without error. Failures are rethrown wrapped in
    ''' TAPError together with the data object.
    ''' </summary>
    Public Sub AcEstadoEmpCaja(ByVal Empresa As String, ByVal Caja As String, ByVal Proceso As String)

        Try
            sSQL = "UpDate CajaEmp Set CajProceso = '" & TextoSQL(Proceso) & "' " & _
                   " Where EmpId = '" & TextoSQL(Empresa) & "'" & _
                   " And CajId = '" & TextoSQL(Caja) & "'"
            NadDato.Ejecutar(sSQL)
        Catch ex As Exception
            Throw New TAPError(ex, NadDato)
        End Try

    End Sub

    ''' <summary>
    ''' Lists terminals joined to Tarjeta by ConId, adding TarId. Only EmpId is required. An empty
    ''' CajId, a ConId of zero or less, and a blank CodComercio each drop their condition. Example:
    ''' ("E1", "", 3, "") gives Where EmpId = 'E1' And Tc.ConId = 3.
    ''' </summary>
    Public Function ConsTarjetaCajaCierre(ByVal EmpId As String, ByVal CajId As String, _
                                          ByVal ConId As Integer, ByVal CodComercio As String) As DataTable
        Dim DtCajaCierre As DataTable
        Dim Where As String

        sSQL = "Select Tc.*, TarId From TarjetaCaja Tc Inner Join Tarjeta Tar On Tc.ConId = Tar.ConId"
        DtCajaCierre = NadDato.GetTable(sSQL)

        Where = "EmpId = '" & TextoSQL(EmpId) & "'"
        If CajId <> "" Then
            Where = Where & " And CajId = '" & TextoSQL(CajId) & "'"
        End If

        If ConId > 0 Then
            Where = Where & " And Tc.ConId = " & ConId
        End If

        ' The code is trimmed both for the test and for the value compared, so " 123 " filters on
        ' '123'.
        If CodComercio.Trim <> "" Then
            Where = Where & " And TrcCodComCierre = '" & TextoSQL(CodComercio.Trim) & "'"
        End If

        ' Sorted by register, then ConId, then terminal, so each register's terminals come out
        ' together.
        sSQL = sSQL & " Where " & Where & " Order By CajId, Tc.ConId, TrcIDTerminal"
        DtCajaCierre = NadDato.GetTable(sSQL)
        ' The returned table is named TarjetaCaja, unlike the other queries in this class.
        DtCajaCierre.TableName = Tb.TarjetaCaja.Nombre

        Return DtCajaCierre

    End Function

    ''' <summary>
    ''' Saves one terminal (drTrc) and its plan for one card (drTrcp). There are three cases: if
    ''' both exist, both are updated; if the terminal exists without a plan for that TarId, the
    ''' terminal is updated and the plan inserted; if neither exists, both are inserted. The
    ''' terminal write and the plan write are separate Ejecutar calls, and this method opens no
    ''' transaction itself. It returns True, or rethrows as TAPError.
    ''' </summary>
    Public Function GrabarTarjetaCaja(ByVal drTrc As DataRow, ByVal drTrcp As DataRow) As Boolean
        Dim TerminalNueva As Boolean
        Dim PlanNuevo As Boolean
        Dim drTrcVer As DataRow
        Dim dtTrc As DataTable
        Dim Where, WherePlan As String
        Dim sSQL As String

        Try
            TerminalNueva = False
            PlanNuevo = False

            ' This first lookup matches company, register, terminal id and card, but not ConId.
            sSQL = "Select * From TarjetaCaja Tc" & _
                   " Inner Join TarjetaCajaPlan Tcp On Tc.EmpId = Tcp.EmpId And Tc.ConId = Tcp.ConId And Tc.CajId = Tcp.CajId And Tc.TrcIDTerminal = Tcp.TrcIDTerminal" & _
                   " Where Tc.EmpId = '" & TextoSQL(drTrc("EmpId")) & _
                   "' And Tc.CajId = '" & TextoSQL(drTrc("CajId")) & _
                   "' And Tc.TrcIDTerminal = '" & TextoSQL(drTrc("TrcIDTerminal")) & _
                   "' And TarId = " & drTrcp("TarId")

            dtTrc = NadDato.GetTable(sSQL)
            ' Both rows exist. Where and WherePlan key the updates on the terminal id read back
            ' from the found row plus the ConId passed in.
            If dtTrc.Rows.Count > 0 Then 'ya existe
                drTrcVer = dtTrc.Rows(0)

                Where = " Where EmpId = '" & TextoSQL(drTrc("EmpId")) & _
                          "' And CajId = '" & TextoSQL(drTrc("CajId")) & _
                          "' And ConId = " & drTrc("ConId") & _
                          " And TrcIDTerminal = '" & TextoSQL(drTrcVer("TrcIDTerminal")) & "'"

                'Condicion para el TarjetaCajaPlan
                WherePlan = " Where EmpId = '" & TextoSQL(drTrc("EmpId")) & _
                          "' And CajId = '" & TextoSQL(drTrc("CajId")) & _
                          "' And ConId = " & drTrc("ConId") & _
                          " And TrcIDTerminal = '" & TextoSQL(drTrcVer("TrcIDTerminal")) & "'" & _
                          " And TarId = " & drTrcp("TarId")
            Else

                ' No plan exists for this card, so the code checks whether the terminal itself
                ' exists, this time including ConId.
                sSQL = "Select * From TarjetaCaja" & _
                       " Where EmpId = '" & TextoSQL(drTrc("EmpId")) & _
                       "' And CajId = '" & TextoSQL(drTrc("CajId")) & _
                       "' And ConId = " & drTrc("ConId") & _
                       " And TrcIDTerminal = '" & TextoSQL(drTrc("TrcIDTerminal")) & "'"

                dtTrc = NadDato.GetTable(sSQL)
                If dtTrc.Rows.Count > 0 Then 'no existe el plan, busco si existe la terminal
                    drTrcVer = dtTrc.Rows(0)

                    Where = " Where EmpId = '" & TextoSQL(drTrc("EmpId")) & _
                              "' And CajId = '" & TextoSQL(drTrc("CajId")) & _
                              "' And ConId = " & drTrc("ConId") & _
                              " And TrcIDTerminal = '" & TextoSQL(drTrcVer("TrcIDTerminal")) & "'"
                Else
                    ' TerminalNueva is set only when the terminal row is missing. PlanNuevo is set
                    ' in both branches of this Else.
                    TerminalNueva = True
                End If
                PlanNuevo = True
            End If

            If TerminalNueva Then 'no existe la terminal, la inserto
                ' A new terminal starts with TrcUltLineaId = 1.
                sSQL = "Insert Into TarjetaCaja (EmpId,CajId,ConId,TrcIDTerminal,TrcCodComCierre,TrcUltLineaId)" & _
                       " Values('" & TextoSQL(drTrc("EmpId")) & "','" & TextoSQL(drTrc("CajId")) & "'," & drTrc("ConId") & ",'" & TextoSQL(drTrc("TrcIDTerminal")) & "','" & TextoSQL(drTrc("TrcCodComCierre")) & "',1)"
            Else
                ' TrcIDTerminal is always set, to the id the lookup already matched, so the SET
                ' clause is never empty even when no other column changes.
                sSQL = "UpDate TarjetaCaja Set TrcIDTerminal = '" & TextoSQL(drTrc("TrcIDTerminal")) & "'"

                ' A closing code of "0" means keep the stored value. Example: "0" produces only
                ' Set TrcIDTerminal = '...'.
                If drTrc("TrcCodComCierre") <> "0" Then
                    sSQL = sSQL + " ,TrcCodComCierre ='" & TextoSQL(drTrc("TrcCodComCierre")) & "'"
                End If
                ' Where has been built on every path where TerminalNueva is False.
                sSQL = sSQL & Where
            End If

            NadDato.Ejecutar(sSQL)

            If PlanNuevo Then
                ' A new plan starts with TcpLineaId = 1 and takes its terminal id from drTrc.
                sSQL = "Insert Into TarjetaCajaPlan" & _
                       " (EmpId,CajId,ConId,TrcIDTerminal,TarId,TcpCodComercio,TcpCodComDolar,TcpLineaId)" & _
                       " Values('" & TextoSQL(drTrc("EmpId")) & "','" & TextoSQL(drTrc("CajId")) & "'," & drTrc("ConId") & _
                       ",'" & TextoSQL(drTrc("TrcIDTerminal")) & "'," & drTrcp("TarId") & ",'" & TextoSQL(drTrcp("TcpCodComercio")) & _
                       "','" & TextoSQL(drTrcp("TcpCodComDolar")) & "',1)"
            Else
                ' Same pattern as the terminal update: the terminal id keeps the SET clause
                ' non-empty, and each code equal to "0" is left unchanged.
                sSQL = "UpDate TarjetaCajaPlan Set TrcIDTerminal = '" & TextoSQL(drTrc("TrcIDTerminal")) & "'"
                If drTrcp("TcpCodComercio") <> "0" Then
                    sSQL = sSQL + " ,TcpCodComercio ='" & TextoSQL(drTrcp("TcpCodComercio")) & "'"
                End If

                If drTrcp("TcpCodComDolar") <> "0" Then
                    sSQL = sSQL + " ,TcpCodComDolar ='" & TextoSQL(drTrcp("TcpCodComDolar")) & "'"
                End If
                ' WherePlan is built only in the branch where both rows existed, which is the only
                ' branch that leaves PlanNuevo False.
                sSQL = sSQL & WherePlan
            End If

            NadDato.Ejecutar(sSQL)
            GrabarTarjetaCaja = True

        Catch ex As Exception
            Throw New TAPError(ex, NadDato)

        End Try

    End Function

    ''' <summary>
    ''' Builds an empty in-memory table with the TarjetaCaja columns, holding the fields
    ''' GrabarTarjetaCaja reads from drTrc.
    ''' </summary>
    Public Function CrearTarjetaCaja() As DataTable

        CrearTarjetaCaja = New DataTable(Tb.TarjetaCaja.Nombre)
        CrearTarjetaCaja.TableName = Tb.TarjetaCaja.Nombre

        With CrearTarjetaCaja.Columns
            .Add(Tb.TarjetaCaja.Cp.EmpId, GetType(String))
            .Add(Tb.TarjetaCaja.Cp.CajId, GetType(String))
            .Add(Tb.TarjetaCaja.Cp.ConId, GetType(Integer))
            .Add(Tb.TarjetaCaja.Cp.TrcCodComCierre, GetType(String))
            .Add(Tb.TarjetaCaja.Cp.TrcIDTerminal, GetType(String))
            .Add(Tb.TarjetaCaja.Cp.TrcUltLineaId, GetType(String))

        End With

        CrearTarjetaCaja.Columns(Tb.TarjetaCaja.Cp.CajId).AutoIncrement = False
        ' Marking CajId unique lets this table hold one row per register. Adding a second row with
        ' the same CajId raises a ConstraintException.
        CrearTarjetaCaja.Columns(Tb.TarjetaCaja.Cp.CajId).Unique = True

    End Function

    ''' <summary>
    ''' Builds an empty in-memory table with the TarjetaCajaPlan columns, covering the TarId and
    ''' code fields GrabarTarjetaCaja reads from drTrcp.
    ''' </summary>
    Public Function CrearTarjetaCajaPlan() As DataTable

        CrearTarjetaCajaPlan = New DataTable(Tb.TarjetaCajaPlan.Nombre)
        CrearTarjetaCajaPlan.TableName = Tb.TarjetaCajaPlan.Nombre

        With CrearTarjetaCajaPlan.Columns
            .Add(Tb.TarjetaCajaPlan.Cp.EmpId, GetType(String))
            .Add(Tb.TarjetaCajaPlan.Cp.CajId, GetType(String))
            .Add(Tb.TarjetaCajaPlan.Cp.ConId, GetType(Integer))
            .Add(Tb.TarjetaCajaPlan.Cp.TarId, GetType(Integer))
            .Add(Tb.TarjetaCajaPlan.Cp.TcpCodComDolar, GetType(String))
            .Add(Tb.TarjetaCajaPlan.Cp.TcpCodComercio, GetType(String))
            .Add(Tb.TarjetaCajaPlan.Cp.TcpLineaId, GetType(Integer))
            .Add(Tb.TarjetaCajaPlan.Cp.TrcIDTerminal, GetType(String))

        End With

        CrearTarjetaCajaPlan.Columns(Tb.TarjetaCajaPlan.Cp.TarId).AutoIncrement = False
        ' TarId is unique, so this table holds at most one plan row per card.
        CrearTarjetaCajaPlan.Columns(Tb.TarjetaCajaPlan.Cp.TarId).Unique = True

    End Function


#End Region

#Region " CajaLectura "

    ''' <summary>
    ''' Inserts the row using SQL generated from its own columns. In the same batch it asks for the
    ''' new identity of LecId, then writes the value Ejecutar returns into the caller's row, so the
    ''' row carries its database key afterwards.
    ''' </summary>
    Public Sub GrabarCajaLectura(ByRef drCajLec As DataRow)

        Try
            sSQL = NadDato.GetInsertSQL(drCajLec) & ";" & NadDato.GetSQLIdentity(Tb.CajaLectura.Nombre, Tb.CajaLectura.Cp.LecId)
            drCajLec(Tb.CajaLectura.Cp.LecId) = NadDato.Ejecutar(sSQL, True)

        Catch ex As Exception
            Throw New TAPError(ex, NadDato)
        End Try

    End Sub

    ''' <summary>
    ''' Reads a single reading by its LecId. The table is empty if the id does not exist.
    ''' </summary>
    Public Function ConsCajaLectura(ByVal LecId As Integer) As DataTable

        sSQL = "Select * From CajaLectura Where LecId = " & LecId
        ConsCajaLectura = NadDato.GetTable(sSQL)
        ConsCajaLectura.TableName = Tb.CajaEmp.Nombre

    End Function

    ''' <summary>
    ''' Deletes every reading of one company and register inside a transaction, committed with
    ''' FinTrans(True) once the delete runs.
    ''' </summary>
    Public Sub BorrarCajaLectura(ByVal IdEmp As String, ByVal IdCaja As String)

        Try
            NadDato.IniTrans()
            sSQL = "Delete from CajaLectura Where LecCajId = '" & TextoSQL(IdCaja) & "'" & _
                   " And LecEmpId = '" & TextoSQL(IdEmp) & "'"
            NadDato.Ejecutar(sSQL)
            NadDato.FinTrans(True)

        Catch ex As Exception
            Throw New TAPError(ex, NadDato)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an empty CajaLectura table. New rows get local LecId numbers from the column's
    ''' auto-increment until GrabarCajaLectura replaces them with the database value.
    ''' </summary>
    Public Function CrearCajaLectura() As DataTable

        CrearCajaLectura = New DataTable(Tb.CajaLectura.Nombre)
        CrearCajaLectura.TableName = Tb.CajaLectura.Nombre

        With CrearCajaLectura.Columns
            .Add(Tb.CajaLectura.Cp.LecId, GetType(Integer))
            .Add(Tb.CajaLectura.Cp.LecCajId, GetType(String))
            .Add(Tb.CajaLectura.Cp.LecEmpId, GetType(String))
            .Add(Tb.CajaLectura.Cp.LecTexto, GetType(String))
            .Add(Tb.CajaLectura.Cp.LecIDClave, GetType(Integer))
        End With

        CrearCajaLectura.Columns(Tb.CajaLectura.Cp.LecId).AutoIncrement = True
        CrearCajaLectura.Columns(Tb.CajaLectura.Cp.LecId).Unique = True

    End Function

#End Region

    ''' <summary>
    ''' Turns a value into text for a quoted SQL literal. Nothing and DBNull become "", and every
    ''' single quote is doubled, so a'b becomes a''b. It takes Object so DataRow fields can be
    ''' passed directly.
    ''' </summary>
    Private Function TextoSQL(ByVal Valor As Object) As String
        If Valor Is Nothing OrElse IsDBNull(Valor) Then Return ""
        Return CStr(Valor).Replace("'", "''")
    End Function

#Region "Constructores "

    ''' <summary>
    ''' Keeps the caller's data object for every query in this class. The parameter is ByRef but
    ''' only read.
    ''' </summary>
    Public Sub New(ByRef Dato As NadAccesoDato)

        NadDato = Dato

    End Sub

#End Region

End Class
