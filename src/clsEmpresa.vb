Imports Nad2010Dato
Imports Nad2010

''' <summary>
''' Queries companies and their locals, and hands out sequential document numbers per local. It uses
''' the NadAccesoDato given to the constructor.
''' </summary>
Public Class clsEmpresa
    Dim sSQL As String
    Dim NadDato As NadAccesoDato
    Dim Fto As New NadFormato

#Region " Estructura "
    ''' <summary>
    ''' Same constant layout as the other classes: table names plus column names under Cp, with
    ''' Vacio satisfying the structure member rule.
    ''' </summary>
    Structure Tb
        Private Vacio As Object

        Structure LocalEmpresa
            Private Vacio As Object
            Const Nombre = "LocalEmp"
            Const AutoIncrement = False
            Const Unique = True
            Structure Cp
                Private Vacio As Object
                Const EmpId = "EmpId"
                Const LocId = "LocId"
                Const LocNombre = "LocNombre"
                Const LocPaisId = "LocPaisId"
                Const LocDptoId = "LocDptoId"
                Const LocCiudad = "LocCiudad"
                Const LocDireccion = "LocDireccion"
                Const LocDirCodPostal = "LocDirCodPostal"
                Const LocTel = "LocTel"
                Const LocMail = "LocMail"
                Const LocContacto = "LocContacto"
                Const LocEstado = "LocEstado"
            End Structure
        End Structure

        Structure Empresa
            Private Vacio As Object
            Const Nombre = "Empresa"
            Const AutoIncrement = False
            Const Unique = True
            Structure Cp
                Private Vacio As Object
                Const EmpId = "EmpId"
                Const EmpRazonSocial = "EmpRazonSocial"
                Const EmpNombre = "EmpNombre"
                Const EmpRUT = "EmpRUT"
                Const EmpDireccion = "EmpDireccion"
                Const EmpDirCodPostal = "EmpDirCodPostal"
                Const EmpPaisId = "EmpPaisId"
                Const EmpDptoId = "EmpDptoId"
                Const EmpCiudad = "EmpCiudad"
                Const EmpTel = "EmpTel"
                Const EmpMail = "EmpMail"
                Const EmpContacto = "EmpContacto"
                Const EmgGrpId = "EmgGrpId"
                Const EmpEstado = "EmpEstado"
                Const EmpFchAlta = "EmpFchAlta"
                Const EmpFchUltModif = "EmpFchUltModif"
                Const ErpId = "ErpId"
            End Structure
        End Structure
    End Structure

#End Region
#Region " LocalEmpresa "

    ''' <summary>
    ''' Filtro and Orden are inserted as raw SQL text, so callers must quote and escape values
    ''' themselves, as ConsLocalId does. An empty Filtro returns every local, and an empty Orden
    ''' sorts by LocId.
    ''' </summary>
    Public Function ConsLocal(ByVal Filtro As String, ByVal Orden As String) As DataTable

        sSQL = "Select * From LocalEmp"
        If Filtro <> "" Then
            sSQL = sSQL & " Where " & Filtro
        End If

        If Orden <> "" Then
            sSQL = sSQL & " Order By " & Orden
        Else
            sSQL = sSQL & " Order By LocId"
        End If

        ConsLocal = NadDato.GetTable(sSQL)
        ConsLocal.TableName = Tb.LocalEmpresa.Nombre

    End Function

    ''' <summary>
    ''' Same scheme as ConsLocal for the Empresa table, sorting by EmpId by default.
    ''' </summary>
    Public Function ConsEmpresa(ByVal Filtro As String, ByVal Orden As String) As DataTable

        sSQL = "Select * From Empresa"
        If Filtro <> "" Then
            sSQL = sSQL & " Where " & Filtro
        End If

        If Orden <> "" Then
            sSQL = sSQL & " Order By " & Orden
        Else
            sSQL = sSQL & " Order By EmpId"
        End If

        ConsEmpresa = NadDato.GetTable(sSQL)
        ConsEmpresa.TableName = Tb.Empresa.Nombre

    End Function

    ''' <summary>
    ''' Inside one transaction, adds 1 to LocNroDocumento, reads it back and returns the stored
    ''' value plus 1. Example: stored 41 becomes 42 and NroDocLocal is 43. Example: stored 999998
    ''' becomes 999999, the computed 1000000 exceeds the limit, so NroDocLocal is 1 and the stored
    ''' value is reset to 0. It returns True only after commit.
    ''' </summary>
    Public Function ActualizarNroDocLocal(ByVal Empresa As String, ByVal Deposito As String, ByRef NroDocLocal As Integer) As Boolean
        Dim DtLocales As DataTable
        Dim sSQL As String
        Dim Inserto As Boolean

        ActualizarNroDocLocal = False
        ' Cleared first so the paths that return False without computing a number leave 0.
        NroDocLocal = 0

        Try
            Inserto = False
            NadDato.IniTrans()

            sSQL = "UpDate LocalEmp Set LocNroDocumento = LocNroDocumento + 1 " + _
                   "From LocalEmp Where EmpId = '" & TextoSQL(Empresa) & _
                   "' And LocId = '" & TextoSQL(Deposito) & "'"

            ' Ejecutar's result is treated as the affected row count. When no local matches,
            ' nothing is read and the transaction is rolled back.
            If NadDato.Ejecutar(sSQL) > 0 Then
                sSQL = "Select LocNroDocumento From LocalEmp Where EmpId = '" & TextoSQL(Empresa) & _
                       "' And LocId = '" & TextoSQL(Deposito) & "'"
                DtLocales = NadDato.GetTable(sSQL)
                If DtLocales.Rows.Count > 0 Then
                    NroDocLocal = DtLocales.Rows(0).Item("LocNroDocumento") + 1
                    ' Numbers stay within 1..999999.
                    If NroDocLocal > 999999 Then
                        NroDocLocal = 1
                        sSQL = "UpDate LocalEmp Set LocNroDocumento = 0 " + _
                               "From LocalEmp Where EmpId = '" & TextoSQL(Empresa) & _
                               "' And LocId = '" & TextoSQL(Deposito) & "'"
                        If NadDato.Ejecutar(sSQL) > 0 Then
                            Inserto = True
                        End If
                    Else
                        Inserto = True
                    End If

                End If
            End If

            ' Commits only when the counter update and any reset both affected a row. Otherwise it
            ' rolls back and returns False.
            If Inserto Then
                NadDato.FinTrans(True)
                ActualizarNroDocLocal = True
            Else
                NadDato.FinTrans(False)
            End If

        Catch ex As Exception
            NadDato.FinTrans(False)
        End Try

    End Function

    ''' <summary>
    ''' Escapes both values before building the filter. Note that the local id comes first and the
    ''' company second.
    ''' </summary>
    Public Function ConsLocalId(ByVal IdLocal As String, ByVal idEmp As String) As DataTable


        ConsLocalId = ConsLocal("LocId = '" & TextoSQL(IdLocal) & "' And EmpId = '" & TextoSQL(idEmp) & "'", "")

    End Function

    ''' <summary>
    ''' Escapes the id and reuses ConsEmpresa's default EmpId order.
    ''' </summary>
    Public Function ConsEmpId(ByVal idEmp As String) As DataTable

        ConsEmpId = ConsEmpresa("EmpId = '" & TextoSQL(idEmp) & "'", "")

    End Function

#End Region

    ''' <summary>
    ''' Doubles single quotes for a quoted SQL literal, and turns Nothing into "".
    ''' </summary>
    Private Function TextoSQL(ByVal Valor As String) As String
        If Valor Is Nothing Then Return ""
        Return Valor.Replace("'", "''")
    End Function

#Region "Constructores "

    ''' <summary>
    ''' Keeps the caller's data object for every query in this class.
    ''' </summary>
    Public Sub New(ByRef Dato As NadAccesoDato)

        NadDato = Dato

    End Sub

#End Region

End Class
