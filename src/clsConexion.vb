Imports Nad2010
Imports Nad2010Dato
''' <summary>
''' Owns one NadAccesoDato. It stamps the object with the application name and connection password
''' before any of the three ways of connecting, hands it out through NadDato, and closes it in
''' Liberar.
''' </summary>
Public Class clsConexion

    Private Const ApNombre As String = "TAPuntoCliente"
    Private Const PassCon As String = "<PASS_CONEXION>"
    Private CxDato As New NadAccesoDato

#Region "Propiedades "
    ReadOnly Property PassConexion() As String
        Get
            Return PassCon
        End Get
    End Property
#End Region

#Region " Metodos"

    ''' <summary>
    ''' Connects with explicit server, database and credentials.
    ''' </summary>
    Public Sub Concectar(ByVal Servidor As String, ByVal BaseDato As String, ByVal Usuario As String, ByVal Clave As String)

        CxDato.AplicacionNombre = ApNombre
        CxDato.PassConexion = PassCon
        CxDato.Conectar(Servidor, BaseDato, Usuario, Clave)

    End Sub
    Public Sub ConectarStr(ByVal StrConexion As String)

        CxDato.AplicacionNombre = ApNombre
        CxDato.PassConexion = PassCon
        CxDato.Conectar(StrConexion)

    End Sub
    ''' <summary>
    ''' Connects from a connection file path stored on the data object before Conectar is called.
    ''' </summary>
    Public Sub ConectarUDL(ByVal UdlConexion As String)

        CxDato.AplicacionNombre = ApNombre
        CxDato.PassConexion = PassCon
        CxDato.ArchivoConexion = UdlConexion
        CxDato.Conectar()

    End Sub
    ''' <summary>
    ''' Rebuilds a configured but unconnected object if Liberar(True) cleared the field.
    ''' </summary>
    Public Function NadDato() As NadAccesoDato

        If IsNothing(CxDato) Then
            CxDato = New NadAccesoDato
            CxDato.AplicacionNombre = ApNombre
            CxDato.PassConexion = PassCon
        End If

        NadDato = CxDato

    End Function

    ''' <summary>
    ''' Rolls back any open transaction (the error when none is open is ignored) and closes the
    ''' connection. Cerrar = True also drops the object so the next NadDato call builds a new one.
    ''' Every error here is swallowed.
    ''' </summary>
    Public Sub Liberar(ByVal Cerrar As Boolean)

        Try
            If Not IsNothing(CxDato) Then
                Try
                    CxDato.FinTrans(False)
                Catch ex As Exception 'En caso de no abrir transaccion
                End Try
                CxDato.CerrarConexion()
            End If

            If Cerrar Then
                CxDato = Nothing
            End If

        Catch ex As Exception
        End Try

    End Sub

#End Region


End Class
