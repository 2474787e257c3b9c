Imports Nad2010Dato
''' <summary>
''' Reads rows from the Parametro, ParamEmpresa, ParamSistema and TarjetaParam tables through the
''' data access object given to the constructor; Tb holds their names as constants.
''' </summary>
Public Class clsParametro
    ''' <summary>
    ''' Each nested structure maps to one table: Nombre is its table name and Cp its column names,
    ''' so callers can write clsParametro.Tb.Parametro.Cp.ParId instead of a string literal.
    ''' </summary>
    Public Structure Tb
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field, so every structure
        ''' here carries this unused Relleno field.
        ''' </summary>
        Private Relleno As Object
        Public Structure Parametro
            Private Relleno As Object
            Const Nombre As String = "Parametro"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const ParId As String = "ParId"
                Const ParNombre As String = "ParNombre"
                Const ParTipo As String = "ParTipo"
                Const ParTipoDato As String = "ParTipoDato"
                Const ParLargo As String = "ParLargo"
                Const ParValorPer As String = "ParValorPer"
                Const ParValorDef As String = "ParValorDef"
            End Structure
        End Structure
        Public Structure ParamEmpresa
            Private Relleno As Object
            Const Nombre As String = "ParamEmpresa"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const ParId As String = "ParId"
                Const EmpId As String = "EmpId"
                Const ParEmpValor As String = "ParEmpValor"
            End Structure
        End Structure
        Public Structure ParamSistema
            Private Relleno As Object
            Const Nombre As String = "ParamSistema"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const ParSisId As String = "ParSisId"
                Const ParSisValor As String = "ParSisValor"
            End Structure
        End Structure
        Public Structure TarjetaParam
            Private Relleno As Object
            Const Nombre As String = "TarjetaParam"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const TarParId As String = "TarParId"
                Const TarId As String = "TarId"
                Const ParTarId As String = "ParTarId"
                Const ParTarValor As String = "ParTarValor"
                Const ParTarEmpGrpId As String = "ParTarEmpGrpId"
                Const ParTarEmpId As String = "ParTarEmpId"
                Const ParTarLocId As String = "ParTarLocId"
            End Structure
        End Structure
    End Structure
    ''' <summary>
    ''' Each query method overwrites this with its own statement before running it, so it only holds
    ''' the most recent query.
    ''' </summary>
    Private sSQL As String
    Private NadDato As NadAccesoDato
    ''' <summary>
    ''' Returns only the first row, or Nothing when none match; with an empty Orden the rows are
    ''' sorted by ParId, so that row has the lowest ParId among the matches.
    ''' </summary>
    Public Function ConsParametro(ByVal Filtro As String, ByVal Orden As String) As DataRow
        ConsParametro = Nothing
        sSQL = "Select * From Parametro"
        ' Filtro goes in verbatim after Where, so it must be a complete condition on Parametro
        ' columns.
        If Filtro <> "" Then sSQL &= " Where " & Filtro
        If Orden <> "" Then sSQL &= " Order By " & Orden Else sSQL &= " Order By ParId"
        Dim dt As DataTable = NadDato.GetTable(sSQL)
        dt.TableName = "Parametro"
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
    End Function
    Public Function ConsTarjetaParam(ByVal Empresa As String, ByVal Local As String, ByVal TarId As Integer, _
                                     ByVal GrpId As Integer) As DataTable
        ' An empty Empresa or Local matches only rows where that column is NULL, while GrpId 0
        ' drops the group condition. For Empresa "", Local "L1", TarId 5 and GrpId 0 the query
        ' ends "Where TarId = 5 And ParTarEmpId Is NULL And ParTarLocId = 'L1'".
        sSQL = "Select * From TarjetaParam Where TarId = " & TarId
        ' Doubling each single quote keeps the value inside its quoted literal, so A'B is sent as
        ' 'A''B'.
        If Empresa <> "" Then sSQL &= " And ParTarEmpId = '" & Replace(Empresa, "'", "''") & "'" Else sSQL &= " And ParTarEmpId Is NULL"
        If GrpId <> 0 Then sSQL &= " And ParTarEmpGrpId = " & GrpId
        If Local <> "" Then sSQL &= " And ParTarLocId = '" & Replace(Local, "'", "''") & "'" Else sSQL &= " And ParTarLocId Is NULL"
        ConsTarjetaParam = NadDato.GetTable(sSQL)
        ConsTarjetaParam.TableName = "TarjetaParam"
    End Function
    Public Function ConsParamSistema(ByVal Filtro As String, ByVal Orden As String) As DataTable
        sSQL = "Select * From ParamSistema"
        If Filtro <> "" Then sSQL &= " Where " & Filtro
        If Orden <> "" Then sSQL &= " Order By " & Orden Else sSQL &= " Order By ParSisId"
        ConsParamSistema = NadDato.GetTable(sSQL)
        ConsParamSistema.TableName = "ParamSistema"
    End Function
    ''' <summary>
    ''' The result is only assigned when a row comes back, so no match returns Nothing; several
    ''' matches return just the first.
    ''' </summary>
    Public Function ConsParamEmpresa(ByVal ParamId As Integer, ByVal EmpId As String) As DataRow
        sSQL = "Select * From ParamEmpresa Where ParId = " & ParamId & " And EmpId = '" & Replace(EmpId, "'", "''") & "'"
        Dim dt As DataTable = NadDato.GetTable(sSQL)
        dt.TableName = "ParamEmpresa"
        If dt.Rows.Count > 0 Then ConsParamEmpresa = dt.Rows(0)
    End Function
    ''' <summary>
    ''' Every query method dereferences the stored object, so it must not be Nothing. The ByRef
    ''' parameter is only read, never reassigned.
    ''' </summary>
    Public Sub New(ByRef Dato As NadAccesoDato)
        NadDato = Dato
    End Sub
End Class
