''' <summary>
''' Three value types hold database rows as plain fields: a subject with its exams, credits, type
''' code and area; a pair linking a revalidating key to the subject it stands for; and a
''' pre-enrolment with its date, authoriser and area. Fields are Friend, so only this assembly reads
''' or sets them. Each constructor copies its arguments one to one, and Regresa_clave_materia
''' exposes the pre-enrolment key publicly.
''' </summary>
Public Structure MATERIAS
    Friend clave_materia As Integer
    Friend nombre As String
    Friend clave_habitat As String
    Friend num_examenes As Int16
    Friend creditos As Int16
    Friend tipo_materia As Int16
    Friend area As AREAS

    Friend Sub New(ByVal clave_materia1 As Integer, ByVal nombre1 As String, ByVal clave_habitat1 As String, ByVal num_examenes1 As Int16, ByVal creditos1 As Int16, ByVal tipo_materia1 As Int16, ByVal area1 As AREAS)
        clave_materia = clave_materia1
        nombre = nombre1
        clave_habitat = clave_habitat1
        num_examenes = num_examenes1
        creditos = creditos1
        tipo_materia = tipo_materia1
        area = area1
    End Sub
End Structure

''' <summary>
''' mrevalidada is the key that revalidates and mllevada the subject it stands for.
''' </summary>
Public Structure MAT_REVALIDADA
    Friend mrevalidada As Integer
    Friend mllevada As Integer

    Friend Sub New(ByVal clave_materia_revalidada As Integer, ByVal clave_materia As Integer)
        mrevalidada = clave_materia_revalidada
        mllevada = clave_materia
    End Sub
End Structure

Public Structure MAT_PRE_INSCRITAS
    Friend clave_materia As Integer
    Friend fecha As String
    Friend autorizo As String
    Friend area As AREAS

    Friend Sub New(ByVal clave_materia1 As Integer, ByVal fecha1 As String, ByVal autorizo1 As String, ByVal area1 As AREAS)
        clave_materia = clave_materia1
        fecha = fecha1
        autorizo = autorizo1
        area = area1
    End Sub

    Public Function Regresa_clave_materia() As Integer
        Return clave_materia
    End Function
End Structure
