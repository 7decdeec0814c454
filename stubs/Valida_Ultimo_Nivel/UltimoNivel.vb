' Plain stand-in for the faculty's Valida_Ultimo_Nivel assembly, which can't be had here. Its rules
' are the faculty's and unknown, so it only lets the library run: the subject may go on (True, no
' error text).
Public Class UltimoNivel
    Public Enum PROCESO_FINAL_REALIZAR
        INSCRIPCION
    End Enum

    Public Function Es_Ultimo_Nivel(ByVal nivel As Int16, ByVal carrera As String, ByVal clave_materia As String, ByVal clave_unica As String, ByVal plan As Int16, ByVal ciclo As String, ByVal periodo As String, _
                                    ByVal proceso As PROCESO_FINAL_REALIZAR, ByRef ultimo_nivel As Boolean, ByVal facultad As String, ByVal conexion As String, ByVal mostrar As Boolean, ByRef error_inscribir As String, ByVal generacion As Int16) As Boolean
        error_inscribir = ""
        Return True
    End Function
End Class
