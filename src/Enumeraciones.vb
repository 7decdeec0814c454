''' <summary>
''' State of a subject for the student, as Regresa_Edo_Materia works it out.
''' </summary>
Public Enum EDOMATERIA
    NOC
    PCU
    PRE
    AP1
    AP2
    AP3
    SDE
    CUR
    RC1
    RC2
    REP
    NOB
    NOP
End Enum

''' <summary>
''' The codes of clave_area in the database.
''' </summary>
Public Enum AREAS
    ART = 1
    DUI = 2
    SS = 3
End Enum

''' <summary>
''' The codes of clave_tipo_examen in the database.
''' </summary>
Public Enum TIPOEXAMEN
    ORDINARIO = 1
    REGU = 2
    TITULO = 3
End Enum

''' <summary>
''' The codes of clave_tipo in the database: 1 obligatory, 2 optional.
''' </summary>
Public Enum TIPOMATERIA
    OBLIGATORIA = 1
    OPTATIVA = 2
End Enum
