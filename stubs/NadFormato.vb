' Stand-in for Nad2010.NadFormato of the maker's data-access library, which is not to be had here:
' only the members that src/ calls.
Imports System.Globalization

Namespace Nad2010
    Public Class NadFormato

        ' The date and time as a quoted SQL literal.
        Public Function FechaSQL(ByVal Fecha As Date) As String
            Return "'" & Fecha.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ' Integer; 0 for Nothing or DBNull.
        Public Function CTInt(ByVal Valor As Object) As Integer
            If Valor Is Nothing OrElse IsDBNull(Valor) Then Return 0
            Return CInt(Valor)
        End Function

    End Class
End Namespace
