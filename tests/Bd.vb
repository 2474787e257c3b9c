' Shared by the tests: the stand-in database, reached as a caller reaches it, through clsConexion.
Imports Nad2010Dato

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Bd
    Public ReadOnly Servidor As String = Entorno("TAP_SERVIDOR", "127.0.0.1")
    Public ReadOnly BaseDato As String = Entorno("TAP_BASEDATO", "tapunto")
    Public ReadOnly Usuario As String = Entorno("TAP_USUARIO", "tapunto")
    Public ReadOnly Clave As String = Entorno("TAP_CLAVE", "tapunto")

    ' Each run starts on empty tables.
    Sub New()
        Conexion().NadDato().Ejecutar("Truncate CajaEmp, TarjetaCaja, TarjetaCajaPlan, CajaLectura, LocalEmp, Empresa, Parametro, " &
            "ParamEmpresa, ParamSistema, TarjetaParam, Concentrador, Tarjeta, TarjetaRango, TarjetaTipo, TransPunto, TransPuntoOff")
    End Sub

    Function Entorno(ByVal Nombre As String, ByVal Defecto As String) As String
        Return If(Environment.GetEnvironmentVariable(Nombre), Defecto)
    End Function

    Function Conexion() As clsConexion
        Conexion = New clsConexion
        Conexion.Concectar(Servidor, BaseDato, Usuario, Clave)
    End Function

    ' Saves one row of Tabla, given as pairs of column and value, through the data-access library.
    Sub Grabar(ByVal Dato As NadAccesoDato, ByVal Tabla As String, ByVal ParamArray Pares() As Object)
        Dim dt As New DataTable(Tabla)
        For i As Integer = 0 To Pares.Length - 1 Step 2
            dt.Columns.Add(CStr(Pares(i)), Pares(i + 1).GetType())
        Next
        dt.Rows.Add(Enumerable.Range(0, Pares.Length \ 2).Select(Function(i) Pares(2 * i + 1)).ToArray())
        Dato.Ejecutar(Dato.GetInsertSQL(dt.Rows(0)))
    End Sub
End Module
