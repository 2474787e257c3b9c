Imports Nad2010Dato
''' <summary>
''' Wraps an error raised during data work; each constructor also calls FinTrans(False) on the given
''' data access object unless it is Nothing.
''' </summary>
Public Class TAPError
    Inherits ApplicationException
    Public Sub New(ByVal Mensaje As String, ByRef CxDato As NadAccesoDato)
        MyBase.New(Mensaje)
        If Not IsNothing(CxDato) Then CxDato.FinTrans(False)
    End Sub
    Public Sub New(ByVal ex As Exception, ByRef CxDato As NadAccesoDato)
        ' The message stays empty and the caught exception becomes InnerException, so callers must
        ' read InnerException for the text.
        MyBase.New("", ex)
        If Not IsNothing(CxDato) Then CxDato.FinTrans(False)
    End Sub
End Class
