Imports System.IO

Public Class ConexionTests

    ' Each way of connecting opens the database for NadDato(), and Liberar closes it.
    <Fact>
    Sub ConectarAbreLaBaseYLiberarLaCierra()
        ' The temp file serves as the .udl file that ConectarUDL reads.
        Dim Udl As String = Path.GetTempFileName()
        Dim Cadena As String = "Data Source=" & Servidor & ";Initial Catalog=" & BaseDato & ";User ID=" & Usuario & ";Password=" & Clave
        ' Written in UTF-16 with the section line, the comment line and the init string last,
        ' since the reader takes the last line that is not blank and does not start with ";" or
        ' "[".
        File.WriteAllText(Udl, "[oledb]" & vbCrLf & "; Everything after this line is an OLE DB initstring" & vbCrLf &
                          "Provider=SQLOLEDB.1;Persist Security Info=True;" & Cadena & vbCrLf, Text.Encoding.Unicode)
        Dim Formas() As Action(Of clsConexion) = {
            Sub(Cx) Cx.Concectar(Servidor, BaseDato, Usuario, Clave),
            Sub(Cx) Cx.ConectarStr(Cadena),
            Sub(Cx) Cx.ConectarUDL(Udl)}
        For Each Conectar As Action(Of clsConexion) In Formas
            Dim Cx As New clsConexion
            Conectar(Cx)
            Dim Dato As Nad2010Dato.NadAccesoDato = Cx.NadDato()
            ' Every way of connecting must name the application TAPuntoCliente.
            Assert.Equal("TAPuntoCliente", CStr(Dato.GetTable("Select current_setting('application_name') As Ap").Rows(0)("Ap")))
            Cx.Liberar(False)
            ' After Liberar, the same access object can no longer query.
            Assert.ThrowsAny(Of Exception)(Function() Dato.GetTable("Select 1"))
        Next
        File.Delete(Udl)
    End Sub

End Class
