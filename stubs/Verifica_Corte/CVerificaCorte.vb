' Plain stand-in for the faculty's Verifica_Corte assembly, which can't be had here. Its rules are
' the faculty's and unknown, so it only lets the library run: the subject may go on (True, no error
' text).
Public Class CVerificaCorte
    Public Sub New(ByVal conexion As String, ByVal facultad As String)
    End Sub

    Public Function Verifica_Corte(ByVal modalidad As Int16, ByVal plan As Int16, ByVal carrera As String, ByVal nivel As Int16, ByVal clave_unica As String, ByVal clave_materia As String, _
                                   ByVal mostrar As Boolean, ByVal es_linea As Boolean, ByRef error_corte As String, ByRef valor_corte As Int16) As Boolean
        error_corte = ""
        Return True
    End Function
End Class
