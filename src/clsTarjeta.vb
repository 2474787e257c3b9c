Imports Nad2010Dato
''' <summary>
''' Reads the Tarjeta, TarjetaTipo, TarjetaRango, Concentrador and TarjetaCajaPlan tables into
''' DataTables through the data access object given to the constructor; Tb holds table and column
''' names as constants.
''' </summary>
Public Class clsTarjeta
    Public Structure Tb
        ''' <summary>
        ''' A structure needs at least one instance field, hence the unused Relleno field in each of
        ''' these structures.
        ''' </summary>
        Private Relleno As Object
        Public Structure Concentrador
            Private Relleno As Object
            Const Nombre As String = "Concentrador"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const ConId As String = "ConId"
                Const ConNombre As String = "ConNombre"
            End Structure
        End Structure
        Public Structure Tarjeta
            Private Relleno As Object
            Const Nombre As String = "Tarjeta"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const TarId As String = "TarId"
                Const TarNombre As String = "TarNombre"
                Const ConId As String = "ConId"
                Const TarTipoId As String = "TarTipoId"
            End Structure
        End Structure
        Public Structure TarjetaRango
            Private Relleno As Object
            Const Nombre As String = "TarjetaRango"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const TarId As String = "TarId"
                Const TarRanDesde As String = "TarRanDesde"
                Const TarRanLargo As String = "TarRanLargo"
                Const TarRanHasta As String = "TarRanHasta"
            End Structure
        End Structure
        Public Structure TarjetaTipo
            Private Relleno As Object
            Const Nombre As String = "TarjetaTipo"
            Const AutoIncrement As Boolean = False
            Const Unique As Boolean = True
            Public Structure Cp
                Private Relleno As Object
                Const TarTipoId As String = "TarTipoId"
                Const TarTipoNombre As String = "TarTipoNombre"
            End Structure
        End Structure
    End Structure
    Private NadDato As NadAccesoDato
    ''' <summary>
    ''' Each query method overwrites this before running, so it only holds the last statement.
    ''' </summary>
    Private sSQL As String
    Public Function ConsTarjetaTipo(ByVal Filtro As String, ByVal Orden As String) As DataTable
        ' The join condition already sits in the Where clause, so Filtro is appended with And.
        ' Columns that exist in both tables, such as TarTipoId, need the TAR or TAT alias.
        sSQL = "Select * From Tarjeta TAR, TarjetaTipo TAT Where TAR.TarTipoId = TAT.TarTipoId"
        If Filtro <> "" Then sSQL &= " And " & Filtro
        If Orden <> "" Then sSQL &= " Order By " & Orden Else sSQL &= " Order By TAR.TarNombre"
        ConsTarjetaTipo = NadDato.GetTable(sSQL)
        ConsTarjetaTipo.TableName = "Tarjeta"
    End Function
    Public Function ConsTarjetaRango(ByVal Filtro As String, ByVal Orden As String) As DataTable
        ' The inner join keeps only TarjetaRango rows whose TarId exists in Tarjeta. Sorting by
        ' T.TarId by default keeps each TarId's ranges together.
        sSQL = "Select * From TarjetaRango TR Inner Join Tarjeta T on T.TarId = TR.TarId"
        If Filtro <> "" Then sSQL &= " Where " & Filtro
        If Orden <> "" Then sSQL &= " Order By " & Orden Else sSQL &= " Order By T.TarId"
        ConsTarjetaRango = NadDato.GetTable(sSQL)
        ConsTarjetaRango.TableName = "TarjetaRango"
    End Function
    Public Function ConsConcentrador(ByVal Filtro As String, ByVal Orden As String) As DataTable
        ' Because of the inner join, a Concentrador with no Tarjeta is left out, and one with
        ' three Tarjeta rows appears three times, once per TarNombre.
        sSQL = "Select Con.*, Tar.TarNombre From Concentrador Con Inner Join Tarjeta Tar On Tar.ConId = Con.ConId"
        If Filtro <> "" Then sSQL &= " Where " & Filtro
        If Orden <> "" Then sSQL &= " Order By " & Orden Else sSQL &= " Order By Con.ConId"
        ConsConcentrador = NadDato.GetTable(sSQL)
        ConsConcentrador.TableName = "Concentrador"
    End Function
    ''' <summary>
    ''' Filtro and Orden behave as in the other query methods here; with no order the rows come back
    ''' sorted by TarNombre.
    ''' </summary>
    Public Function ConsTarjeta(ByVal Filtro As String, ByVal Orden As String) As DataTable
        sSQL = "Select * From Tarjeta"
        If Filtro <> "" Then sSQL &= " Where " & Filtro
        If Orden <> "" Then sSQL &= " Order By " & Orden Else sSQL &= " Order By TarNombre"
        ConsTarjeta = NadDato.GetTable(sSQL)
        ConsTarjeta.TableName = "Tarjeta"
    End Function
    Public Function ConsTarjetaPlan(ByVal Filtro As String, ByVal Orden As String) As DataTable
        sSQL = "Select * From TarjetaCajaPlan"
        If Filtro <> "" Then sSQL &= " Where " & Filtro
        If Orden <> "" Then sSQL &= " Order By " & Orden Else sSQL &= " Order By TarId"
        ConsTarjetaPlan = NadDato.GetTable(sSQL)
        ' The TarjetaCajaPlan result is named Tarjeta, the same TableName as the results of
        ' ConsTarjeta and ConsTarjetaTipo.
        ConsTarjetaPlan.TableName = "Tarjeta"
    End Function

    ''' <summary>
    ''' All query methods use this object, so it must be set before any query is run.
    ''' </summary>
    Public Sub New(ByRef Dato As NadAccesoDato)
        NadDato = Dato
    End Sub
End Class
