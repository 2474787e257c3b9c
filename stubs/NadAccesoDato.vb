' Stand-in for Nad2010Dato.NadAccesoDato of the maker's data-access library, which is not to be had
' here: only the members that src/ calls, on PostgreSQL through Npgsql instead of SQL Server.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Nad2010Dato
    Public Class NadAccesoDato

        ' The SQL Server forms of the given SQL, and what PostgreSQL says for each.
        Private Shared ReadOnly Formas As String(,) = {
            {"^\s*Select\s+Top\s+(\d+)\s+(.*)$", "Select $2 Limit $1"},
            {"\bIsNull\(", "Coalesce("},
            {"\bGETDATE\(\)", "LocalTimestamp"},
            {"^\s*Update\s+(\w+)\s+Set\s+(.*?)\s+From\s+\1\s+(\w+)\s+Inner\s+Join\s+(\w+\s+\w+)\s+On\s+(.*?)\s*Where\s*(.*)$",
             "Update $1 $3 Set $2 From $4 Where $5 And $6"},
            {"^\s*Update\s+(\w+)\s+Set\s+(.*?)\s+From\s+\1\s+Where\s", "Update $1 Set $2 Where "}}

        Private Conexion As NpgsqlConnection
        Private Transaccion As NpgsqlTransaction
        ' Values of the SQL built by GetInsertSQL and GetUpdateSQL, bound when Ejecutar runs it.
        Private ReadOnly Parametros As New Dictionary(Of String, Object)

        Public Property AplicacionNombre As String
        Public Property PassConexion As String
        Public Property ArchivoConexion As String

        Public Sub Conectar(ByVal Servidor As String, ByVal BaseDato As String, ByVal Usuario As String, ByVal Clave As String)
            Dim Cadena As New NpgsqlConnectionStringBuilder With {
                .Host = Servidor, .Database = BaseDato, .Username = Usuario, .Password = Clave,
                .ApplicationName = AplicacionNombre}
            CerrarConexion()
            Conexion = New NpgsqlConnection(Cadena.ConnectionString)
            Conexion.Open()
        End Sub

        ' A connection string with the keys Data Source, Initial Catalog, User ID and Password.
        Public Sub Conectar(ByVal StrConexion As String)
            Dim Cadena As New DbConnectionStringBuilder With {.ConnectionString = StrConexion}
            Conectar(Valor(Cadena, "Data Source"), Valor(Cadena, "Initial Catalog"), Valor(Cadena, "User ID"), Valor(Cadena, "Password"))
        End Sub

        ' The .udl file named by ArchivoConexion: its last line is the OLE DB init string.
        Public Sub Conectar()
            Conectar(File.ReadAllLines(ArchivoConexion).Last(Function(Linea) Linea.Trim() <> "" AndAlso Not Linea.StartsWith(";") AndAlso Not Linea.StartsWith("[")))
        End Sub

        Public Sub CerrarConexion()
            If Conexion IsNot Nothing Then Conexion.Dispose()
            Conexion = Nothing
            Transaccion = Nothing
        End Sub

        ' Opens a transaction unless one is open; then the work joins that one.
        Public Sub IniTrans()
            If Transaccion Is Nothing Then Transaccion = Conexion.BeginTransaction()
        End Sub

        Public Sub FinTrans(Optional ByVal Confirmar As Boolean = True)
            If Transaccion Is Nothing Then Return
            If Confirmar Then Transaccion.Commit() Else Transaccion.Rollback()
            Transaccion.Dispose()
            Transaccion = Nothing
        End Sub

        Public Function GetTable(ByVal SQL As String) As DataTable
            GetTable = New DataTable
            Using Adaptador As New NpgsqlDataAdapter(Comando(SQL))
                Adaptador.Fill(GetTable)
            End Using
        End Function

        Public Function GetTableReg(ByVal SQL As String, ByRef dt As DataTable) As Boolean
            dt = GetTable(SQL)
            Return dt.Rows.Count > 0
        End Function

        ' The rows affected, or with Escalar the first value the batch returns.
        Public Function Ejecutar(ByVal SQL As String, Optional ByVal Escalar As Boolean = False) As Object
            Using Cmd As NpgsqlCommand = Comando(SQL)
                If Escalar Then Return Cmd.ExecuteScalar()
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function GetInsertSQL(ByVal dr As DataRow) As String
            Dim Columnas As Dictionary(Of String, String) = ColumnasParametros(dr)
            Return "Insert Into " & dr.Table.TableName & " (" & String.Join(",", Columnas.Keys) & ") Values (" & String.Join(",", Columnas.Values) & ")"
        End Function

        Public Function GetUpdateSQL(ByVal dr As DataRow) As String
            Return "Update " & dr.Table.TableName & " Set " & String.Join(",", ColumnasParametros(dr).Select(Function(Par) Par.Key & " = " & Par.Value))
        End Function

        Public Function GetSQLIdentity(ByVal Tabla As String, ByVal Columna As String) As String
            Return "Select CurrVal(pg_get_serial_sequence('" & Tabla.ToLowerInvariant() & "', '" & Columna.ToLowerInvariant() & "'))::integer"
        End Function

        ' Each column of dr but the AutoIncrement ones, with the name of the parameter holding its value.
        Private Function ColumnasParametros(ByVal dr As DataRow) As Dictionary(Of String, String)
            ColumnasParametros = New Dictionary(Of String, String)
            For Each Col As DataColumn In dr.Table.Columns
                If Not Col.AutoIncrement Then
                    Dim Nombre As String = "@p" & Parametros.Count
                    Parametros.Add(Nombre, dr(Col))
                    ColumnasParametros.Add(Col.ColumnName, Nombre)
                End If
            Next
        End Function

        Private Function Comando(ByVal SQL As String) As NpgsqlCommand
            For Fila As Integer = 0 To Formas.GetUpperBound(0)
                SQL = Regex.Replace(SQL, Formas(Fila, 0), Formas(Fila, 1), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Next
            Comando = New NpgsqlCommand(SQL, Conexion, Transaccion)
            For Each Nombre As Match In Regex.Matches(SQL, "@p\d+\b")
                If Parametros.ContainsKey(Nombre.Value) Then Comando.Parameters.AddWithValue(Nombre.Value, Parametros(Nombre.Value))
            Next
            Parametros.Clear()
        End Function

        Private Shared Function Valor(ByVal Cadena As DbConnectionStringBuilder, ByVal Clave As String) As String
            Dim Dato As Object = Nothing
            Cadena.TryGetValue(Clave, Dato)
            Return CStr(Dato)
        End Function

    End Class
End Namespace
