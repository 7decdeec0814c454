' Decides whether a student may enroll in one subject, and explains every refusal in a message
' box. The full constructor stores the student's kardex, plan, pre-enrollment and authorization
' tables and builds the SQL connection. Valida_Materia_Inscribirla is the entry point; it checks
' in turn that the subject is in the plan or revalidated, is neither approved nor already
' enrolled, is within the allowed level, and has its prerequisites and an authorized
' pre-enrollment. On the way it rebuilds shared ArrayList fields from queries, and later helpers
' read those fields, so they rely on the order in which that method fills them. Subject states are
' derived from kardex rows into EDOMATERIA values, and the SS area follows a separate credit and
' average rule.
Imports System.Data.SqlClient
Imports Valida_Ultimo_Nivel
Imports Verifica_Corte

Public Class CdllInscribirTaller
    ''' <summary>
    ''' These defaults remain only when the parameterless constructor is used; the full constructor
    ''' overwrites all five.
    ''' </summary>
    Private clave_unica As String = "91899"
    Private clave_materia As String = "1293"
    Private carrera_materia As String = "002"
    Private plan_materia As Int16 = 2006
    Private generacion As Int16 = 2004

    ''' <summary>
    ''' Type code of the subject, written by Esta_Materia_PlanEstudios from DT_MateriaenPlan or the
    ''' revalidation lookup, and read by Regresa_Edo_Materia to choose NOB or NOP for a subject not
    ''' yet taken.
    ''' </summary>
    Private clave_tipo As Int16

    ''' <summary>
    ''' Level of the subject being enrolled; its numeric value is compared with the level the
    ''' student's generation allows, and it is passed to the cut check.
    ''' </summary>
    Private nivel As NIVELES = NIVELES.I

    ''' <summary>
    ''' Area code of the subject; Valida_Materia_Inscribirla casts it to AREAS, so that DUI and SS
    ''' take their own paths in Valida_Nivel_PreInscripcion.
    ''' </summary>
    Private area As Int16

    ''' <summary>
    ''' Student's career and plan. plan_alumno is a string but is converted with CShort wherever a
    ''' query or check needs a number, so it must hold a numeric value.
    ''' </summary>
    Private carrera_alumno As String
    Private plan_alumno As String

    Private dt_calificaciones As DataTable

    ''' <summary>
    ''' Student data loaded in Valida_Materia_Inscribirla. Helpers read it by table index: table 1
    ''' as the plan (clave_materia, nivel, nombre, clave_tipo), table 2 for promedio, table 3 for
    ''' the required credit totals, and tables 4 and 5 for the credit rows summed as obligatory and
    ''' optional. It must be loaded before the REQUISITO and SIGUIENTES lists are built, because
    ''' both builders look up levels in table 1.
    ''' </summary>
    Private DS_datosAlumno As DataSet

    ''' <summary>
    ''' Lower month bounds for the cycle search. Busca_Ciclo_Periodo_Actual_DT pairs AGOSTO with DIC
    ''' and ENERO with JULIO from the other enum.
    ''' </summary>
    Public Enum MESES_CICLO_ACTUAL
        ENERO = 1
        AGOSTO = 8
    End Enum


    ''' <summary>
    ''' Upper month bounds. Busca_Ciclo_Periodo_Actual_DT uses only DIC and JULIO from this enum,
    ''' closing the S1 range at December and the S2 range at July.
    ''' </summary>
    Public Enum MESES_CICLO_MAS_1
        MAYO = 5
        JUNIO = 6
        JULIO = 7
        DIC = 12 ' en semestre par
    End Enum

    Public Enum NIVELES
        CB
        I
        II
        III
        IV
        V
        VI
        VII
        VIII
        IX
        X
        ENC
    End Enum

#Region "DIFERENTES TABLAS"

    ''' <summary>
    ''' Kardex rows of the student. The state functions assume that the rows of one subject are
    ''' adjacent, because they walk forward from the first matching row only while clave_materia
    ''' keeps matching.
    ''' </summary>
    Private DT_kardex As DataTable


    ''' <summary>
    ''' Current enrollment rows for this subject. Valida_Materia_PlanEstudios builds the held group
    ''' key from row 0 and takes the professor's name from that row.
    ''' </summary>
    Private DT_DatosMatInscrita As DataTable
    ''' <summary>
    ''' Enrollment catalogs indexed by TABLAS_INSCRIP: MATERIAS feeds list_materias, MATREVAL feeds
    ''' the revalidation lookup, and PROFES supplies professor names.
    ''' </summary>
    Private DS_DatosInscripcion As DataSet
#End Region


    Public Enum APLICACION
        Dll_fox
        Dll_Autentica
        Win_fox
        Win_Autentica
    End Enum

    Private Const TIPO_APLICACION As APLICACION = APLICACION.Dll_fox

#Region "DT que van hacer usados en este proceso"


    ''' <summary>
    ''' Rows for the subject within the student's plan. A non-empty table means the subject is in
    ''' the plan, and row 0 supplies clave_tipo.
    ''' </summary>
    Private DT_MateriaenPlan As DataTable
    ''' <summary>
    ''' Pre-enrollment rows read by Esta_Materia_PreInscrita; an id_edo_preinscripcion of 0 marks
    ''' one that is not yet authorized.
    ''' </summary>
    Private DT_Materias_Pre_Inscritas As DataTable
    ''' <summary>
    ''' Created anew at the start of each Valida_Materia_Inscribirla call. Every query helper here
    ''' goes through it, so none of them can run on this instance before that call.
    ''' </summary>
    Private C_SQL As CSQL
    ''' <summary>
    ''' Authorization tables read by Esta_Materia_Autorizada. The revalidated table is keyed by
    ''' clave_materia_inscribir and is searched first; the plain table is keyed by clave_materia.
    ''' </summary>
    Private DT_Materias_Autorizadas_Revalidadas As DataTable
    Private DT_Materias_Autorizadas As DataTable
    ''' <summary>
    ''' Built in the full constructor from My.Settings.conexion and handed to every C_SQL query.
    ''' </summary>
    Private SqlConnection As System.Data.SqlClient.SqlConnection

#End Region

    Private obj_ciclo_mas_1 As MESES_CICLO_MAS_1
    Private obj_ciclo_actual As MESES_CICLO_ACTUAL

    ''' <summary>
    ''' The enrollment cycle and period select the pre-enrolled list and feed the last-level check.
    ''' The current cycle and period select the enrolled subjects and tell Regresa_Edo_Materia which
    ''' failures belong to this term.
    ''' </summary>
    Private str_ciclo_inscripcion As String = ""
    Private str_periodo_inscripcion As String = ""
    Private str_ciclo_actual As String = ""
    Private str_periodo_actual As String = ""

    Private bandera_periodo_preinscripcion As Boolean = False
    Private bandera_carga As Boolean

    ''' <summary>
    ''' Shared lists rebuilt by the Genera_lista_* builders. The builders assign these fields
    ''' directly as well as returning them, and other helpers read the fields instead of parameters,
    ''' so each list must be filled before any helper that reads it runs.
    ''' </summary>
    Private list_materias As ArrayList
    Private list_matsiguientes As ArrayList
    Private list_mat_opta_oblig As ArrayList
    Private list_mat_preinscritas As ArrayList
    Private list_matrevalidadas As ArrayList
    Private list_matrequisito As ArrayList
    Private list_matinscritas As ArrayList
    ''' <summary>
    ''' Created on first need by Muestra_Boton_Pantalla and only appended to in this class, so its
    ''' entries accumulate over calls on the same instance.
    ''' </summary>
    Private list_matfaltantesynivel As ArrayList

    Private tipo_ingreso As TINGRESO
    ''' <summary>
    ''' Set from the Int16 argument of Valida_Materia_Inscribirla and handed to the cut check in
    ''' Valida_Requistos_Materia.
    ''' </summary>
    Private modalidad_inscripcion As MODALIDAD
    Private facultad As String

    ''' <summary>
    ''' Created with the instance. Valida_Nivel_PreInscripcion returns its Es_Ultimo_Nivel result
    ''' whenever the subject's level is within the allowed range.
    ''' </summary>
    Private ULTIMO_NIVEL As New Valida_Ultimo_Nivel.UltimoNivel
    ''' <summary>
    ''' Built by the full constructor once cadena is in My.Settings.conexion.
    ''' </summary>
    Private VERIFICAR_CORTE As Verifica_Corte.CVerificaCorte

    ''' <summary>
    ''' Leaves the connection, the cut checker and every data table unset.
    ''' Valida_Materia_Inscribirla reads DS_DatosInscripcion at once, so it needs an instance built
    ''' with the full constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the caller's keys and tables in fields. The DataTable and DataSet arguments are
    ''' reference types, so later changes the caller makes to them are visible to this instance.
    ''' </summary>
    Public Sub New(ByVal clave_unica1 As String, ByVal clave_materia1 As String, ByVal carrera_materia1 As String, ByVal plan_materia1 As Int16, ByVal generacion1 As Int16, ByVal nivel1 As NIVELES, ByVal cadena As String, ByVal DT_kardex1 As DataTable, _
                    ByVal area1 As Int16, ByVal ciclo As String, ByVal periodo As String, ByVal ciclo_inscripcion1 As String, _
                    ByVal periodo_inscripcion1 As String, ByVal DT_DatosMatInscrita1 As DataTable, ByVal DS_DatosInscripcion1 As DataSet, ByVal carrera_alumno1 As String, ByVal plan_alumno1 As String, _
                    ByVal DT_MateriaenPlan1 As DataTable, ByVal ciclo_actual As String, ByVal periodo_actual As String, _
                    ByVal DT_Materias_Pre_Inscritas1 As DataTable, ByVal DT_Materias_Autorizadas_Revalidadas1 As DataTable, _
                    ByVal DT_Materias_Autorizadas1 As DataTable, ByVal t_ingreso As TINGRESO, ByVal facultad1 As String)

        ' The connection string must be stored first, because the cut checker and the
        ' SqlConnection below are both built from My.Settings.conexion.
        My.Settings.ChangeConnectionString = cadena
        VERIFICAR_CORTE = New Verifica_Corte.CVerificaCorte(My.Settings.conexion, "015")
        clave_unica = clave_unica1

        clave_materia = clave_materia1

        carrera_materia = carrera_materia1
        plan_materia = plan_materia1
        generacion = generacion1

        ' The connection is only created here and is not opened; each C_SQL query receives it as
        ' it is.
        SqlConnection = New System.Data.SqlClient.SqlConnection(My.Settings.conexion)

        nivel = nivel1


        DT_kardex = DT_kardex1
        area = area1

        str_ciclo_inscripcion = ciclo_inscripcion1
        str_periodo_inscripcion = periodo_inscripcion1

        DT_DatosMatInscrita = DT_DatosMatInscrita1
        DS_DatosInscripcion = DS_DatosInscripcion1

        carrera_alumno = carrera_alumno1
        plan_alumno = plan_alumno1

        DT_MateriaenPlan = DT_MateriaenPlan1

        DT_Materias_Pre_Inscritas = DT_Materias_Pre_Inscritas1
        DT_Materias_Autorizadas_Revalidadas = DT_Materias_Autorizadas_Revalidadas1

        DT_Materias_Autorizadas = DT_Materias_Autorizadas1

        'Agregue nuevamente el 19 de agosto del 2011
        str_ciclo_actual = ciclo_actual
        str_periodo_actual = periodo_actual


        tipo_ingreso = t_ingreso

        facultad = facultad1
    End Sub

    ''' <summary>
    ''' Entry point; returns True when the subject may be enrolled. The ByRef outputs carry the
    ''' rest: clave_materia_new receives the revalidated key, eliminar_inscripcion or
    ''' actualizar_inscripcion record the answer to the existing-enrollment prompt, tipo_modalidad
    ''' comes from the pre-enrollment row, and mostrar_mensaje is set False once a message has been
    ''' shown so the caller adds none. The generacion parameter shadows the field; the level check
    ''' alone uses Me.generacion.
    ''' </summary>
    Public Function Valida_Materia_Inscribirla(ByRef clave_materia_new As String, ByRef mostrar_mensaje As Boolean, ByRef actualizar_inscripcion As Boolean, ByRef gpo_ins As String, _
                                               ByVal gpo_new As String, ByRef eliminar_inscripcion As Boolean, ByRef cadena_autorizada As String, ByVal tlp As TableLayoutPanel, _
                                               ByRef tipo_modalidad As Int16, ByRef presiono_no_eliminar As Boolean, ByVal modalidad_inscripcion1 As Int16, ByVal generacion As Int16) As Boolean

        Dim DT_Requistos_Taller As DataTable = Nothing

        ' A fresh query object on every call. Busca_Ciclo_Periodo_Actual_DT and every list builder
        ' use this field.
        C_SQL = New CSQL

        Dim clave_materia_revalidada As String = ""

        ' Starts True so that prerequisites are checked. Only a successful SS-area level check
        ' clears it, and then Valida_Requistos_Materia accepts after the cut check alone.
        Dim valida_taller_viii As Boolean = True

        Dim fue_revalidada As Boolean = False

        ' Reset so that an answer left from a previous call is not read as this call's answer.
        presiono_no_eliminar = False

        modalidad_inscripcion = CType(modalidad_inscripcion1, MODALIDAD)

        'Esta funcion regresa las materias del plan de estudios con los niveles que tiene cada materia
        list_materias = Regresa_lMaterias(LMATERIAS.TODAS, "", "", "", "", clave_unica, DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATERIAS), generacion)

        ' Stops here when the subject is neither in the plan nor revalidated, is already approved,
        ' or already has an enrollment row. In that last case the prompt's answer is in the ByRef
        ' flags and this method still returns False. On success, clave_materia_revalidada and
        ' fue_revalidada tell the later steps which key to check.
        If Valida_Materia_PlanEstudios(DT_MateriaenPlan, clave_materia, carrera_alumno, CShort(plan_alumno), clave_tipo, DT_DatosMatInscrita, DT_kardex, clave_materia_revalidada, fue_revalidada, mostrar_mensaje, actualizar_inscripcion, gpo_ins, gpo_new, eliminar_inscripcion, tlp, presiono_no_eliminar, generacion) Then
            'Funcion que trae los datos validos del alumno necesarios para la inscripcion a Talleres
            DS_datosAlumno = C_SQL.Consulta_PlanEstudiosxCarreraxPlanxClaveAlumno_BD(clave_unica, SqlConnection, carrera_alumno, plan_alumno, generacion)

            'Esta funcion regresa las materias que el alumno tiene PRE-INSCRITAS el ciclo y periodo de inscripcion
            list_mat_preinscritas = Regresa_lMaterias(LMATERIAS.PRE_INSCRITAS, str_ciclo_inscripcion, str_periodo_inscripcion, plan_alumno, carrera_alumno, clave_unica, Nothing, generacion)

            'valida el nivel de la materia que quiere inscribir 
            If tipo_ingreso = TINGRESO.INTERCAMBIO OrElse tipo_ingreso = TINGRESO.MOVILIDAD_JALVIVIO Then
            ElseIf Not Valida_Nivel_PreInscripcion(str_ciclo_inscripcion, str_periodo_inscripcion, Me.generacion, CInt(nivel), clave_materia, mostrar_mensaje, CType(area, AREAS), valida_taller_viii, fue_revalidada, cadena_autorizada, clave_materia_revalidada, tlp) Then
                ' Valida_Nivel_PreInscripcion clears mostrar_mensaje whenever it shows its own
                ' level message, so this generic error appears only for a failure without a
                ' message, such as a False from the last-level component.
                If mostrar_mensaje Then
                    MessageBox.Show("FALTAN DATOS PARA LOGRAR LA INSCRIPCION DEL ALUMNO", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    tlp.Update()
                End If
                mostrar_mensaje = False
                Return False
            End If

            'Esta funcion regresa las materias que el alumno tiene INSCRITAS el ciclo actual  y periodo actual
            list_matinscritas = Regresa_lMaterias(LMATERIAS.INSCRITAS, str_ciclo_actual, str_periodo_actual, plan_alumno, carrera_alumno, clave_unica, Nothing, generacion)

            'Esta funcion regresa las materias que el alumno tiene en su historial 
            list_matrequisito = Regresa_lMaterias(LMATERIAS.REQUISITO, str_ciclo_actual, str_periodo_actual, plan_alumno, carrera_alumno, clave_unica, Nothing, generacion)

            'Esta funcion regresa las materias que el alumno tiene revalidadas
            list_matrevalidadas = Regresa_lMaterias(LMATERIAS.REVALIDADAS, str_ciclo_actual, str_periodo_actual, plan_alumno, carrera_alumno, clave_unica, Nothing, generacion)

            'Esta funcion regresa las materias posteriores que lleva el alumno
            list_matsiguientes = Regresa_lMaterias(LMATERIAS.SIGUIENTES, str_ciclo_actual, str_periodo_actual, plan_alumno, carrera_alumno, clave_unica, Nothing, generacion)

            'Regresar las materias donde la clave de la materia que quiere inscribir es clave_materia_r, con las materias que son requisito clave_materia
            DT_Requistos_Taller = C_SQL.Consulta_Materias_Requisito_Taller_BD(clave_unica, SqlConnection, carrera_materia, CStr(plan_materia))

            ' When any of these is Nothing because a query returned nothing, the method falls
            ' through to the final Return False without showing a message.
            If DS_datosAlumno IsNot Nothing AndAlso DT_Requistos_Taller IsNot Nothing AndAlso list_matrevalidadas IsNot Nothing AndAlso list_matsiguientes IsNot Nothing AndAlso list_materias IsNot Nothing AndAlso list_matrequisito IsNot Nothing Then
                Dim muestra_boton As Boolean = False
                Dim solo_una_vez As Boolean = True
                ' solo_una_vez is True, and it reaches the Int16 parameter as -1, which is
                ' nonzero, so Muestra_Boton_Pantalla records the subject when its state is still
                ' pending. Muestra_Boton_Pantalla returns False only after showing its own
                ' message, for an approved subject or for one out of chances that has no
                ' authorization.
                muestra_boton = Muestra_Boton_Pantalla(clave_materia, nivel, DT_kardex, list_matinscritas, DT_Requistos_Taller, solo_una_vez, list_matsiguientes, list_mat_preinscritas, clave_tipo, cadena_autorizada, mostrar_mensaje, clave_materia_revalidada, fue_revalidada, tlp)


                If muestra_boton Then

                    If solo_una_vez AndAlso list_matfaltantesynivel IsNot Nothing AndAlso list_matfaltantesynivel.Count > 0 Then
                        solo_una_vez = False
                    End If


                    ' Valida_Requistos_Materia fills this with the prerequisites still missing. It
                    ' stays Nothing when the cut check fails or the prerequisite list is absent,
                    ' which sends the outcome to the last branch below.
                    Dim list_matrequisitos As ArrayList = Nothing
                    Dim valida_requisitos_materia As Boolean = False

                    If tipo_ingreso = TINGRESO.INTERCAMBIO OrElse tipo_ingreso = TINGRESO.MOVILIDAD_JALVIVIO Then
                        valida_requisitos_materia = True
                    Else
                        ' For a revalidated subject, the prerequisites that matter are those of
                        ' the revalidated key, which is the key that will actually be enrolled.
                        If fue_revalidada Then
                            valida_requisitos_materia = Valida_Requistos_Materia(list_matrequisito, clave_materia_revalidada, list_matrequisitos, valida_taller_viii)
                        Else
                            valida_requisitos_materia = Valida_Requistos_Materia(list_matrequisito, clave_materia, list_matrequisitos, valida_taller_viii)
                        End If
                    End If


                    If valida_requisitos_materia Then
                        If fue_revalidada Then
                            ' The caller learns through clave_materia_new which key will be
                            ' enrolled.
                            clave_materia_new = clave_materia_revalidada
                        End If

                        ' Even after the prerequisites pass, enrollment needs an authorized
                        ' pre-enrollment. NO_PRE and NO_AUT reject with a message, while SI_AUT
                        ' falls through to Return True with tipo_modalidad already set.
                        If fue_revalidada Then
                            Select Case Esta_Materia_PreInscrita(clave_materia, tipo_modalidad)
                                Case EDO_PREINSCRITA.NO_PRE
                                    MessageBox.Show("No puede inscribir la Materia   " & vbNewLine & vbNewLine & "Debería haberla Pre-Inscrito   ", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    tlp.Update()
                                    mostrar_mensaje = False
                                    Return False
                                Case EDO_PREINSCRITA.NO_AUT
                                    MessageBox.Show("No puede inscribir la Materia   " & vbNewLine & vbNewLine & "Es necesario que sea Autorizada su PREINSCRIPCION  ", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    tlp.Update()
                                    mostrar_mensaje = False
                                    Return False
                            End Select
                        Else
                            Select Case Esta_Materia_PreInscrita(clave_materia, tipo_modalidad)
                                Case EDO_PREINSCRITA.NO_PRE
                                    MessageBox.Show("No puede inscribir la Materia   " & vbNewLine & vbNewLine & "Debería haberla Pre-Inscrito   ", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    tlp.Update()
                                    mostrar_mensaje = False
                                    Return False
                                Case EDO_PREINSCRITA.NO_AUT
                                    MessageBox.Show("No puede inscribir la Materia   " & vbNewLine & vbNewLine & "Es necesario que sea Autorizada su PREINSCRIPCION  ", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    tlp.Update()
                                    mostrar_mensaje = False
                                    Return False
                            End Select

                        End If

                        Return True
                    ElseIf Not list_matrequisitos Is Nothing Then
                        'MOSTRAR LA LISTA 
                        Dim mensaje_materias As String = ""

                        ' An authorization for the subject overrides missing prerequisites: with
                        ' one, the user sees its text and the method returns True; without one,
                        ' each missing prerequisite is listed and the method returns False.
                        Dim esta_autorizada As Boolean = False

                        If fue_revalidada Then
                            esta_autorizada = Esta_Materia_Autorizada(clave_materia_revalidada, cadena_autorizada)
                        Else
                            esta_autorizada = Esta_Materia_Autorizada(clave_materia, cadena_autorizada)
                        End If

                        If Not esta_autorizada Then
                            ' Valida_Requistos_Materia built each entry's text as a reason
                            ' fragment followed by the prerequisite's name, so this loop yields
                            ' one paragraph for each missing subject.
                            For Each mat As MAT_REQUISITO In list_matrequisitos
                                mensaje_materias &= mat.Regresa_Cadena_Edo() & vbNewLine & vbNewLine
                            Next
                            If mostrar_mensaje Then
                                MessageBox.Show("NO se puede inscribir la Materia   " & vbNewLine & vbNewLine & mensaje_materias, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                tlp.Update()
                                mostrar_mensaje = False
                            End If

                            For indice As Integer = 0 To list_matrequisitos.Count - 1
                                list_matrequisitos.Item(indice) = Nothing
                            Next
                            list_matrequisitos = Nothing

                            mostrar_mensaje = False
                            Return False
                        Else
                            MessageBox.Show("Tiene una autorización  " & vbNewLine & vbNewLine & cadena_autorizada, "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            tlp.Update()
                            Return True
                        End If
                    Else
                        'SI ESTA AUTORIZADA LA CLAVE MATERIA?
                        Dim mensaje_materias As String = ""

                        ' There is no list of missing prerequisites here because the cut check
                        ' failed or the prerequisite list was absent. mensaje_materias stays
                        ' empty, so the rejection message names no subjects, and an authorization
                        ' still turns the result into acceptance.
                        Dim esta_autorizada As Boolean = False

                        If fue_revalidada Then
                            esta_autorizada = Esta_Materia_Autorizada(clave_materia_revalidada, cadena_autorizada)
                        Else
                            esta_autorizada = Esta_Materia_Autorizada(clave_materia, cadena_autorizada)
                        End If

                        If Not esta_autorizada Then
                            If mostrar_mensaje Then
                                MessageBox.Show("NO se puede inscribir la Materia   " & vbNewLine & vbNewLine & mensaje_materias, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                tlp.Update()
                                mostrar_mensaje = False
                            End If

                            list_matrequisitos = Nothing

                            mostrar_mensaje = False
                            Return False
                        Else
                            MessageBox.Show("Tiene una autorización  " & vbNewLine & vbNewLine & cadena_autorizada, "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            tlp.Update()
                            Return True
                        End If
                    End If
                End If
            End If


        End If
        ' Reached when the plan check fails, when a required list is Nothing, or when
        ' Muestra_Boton_Pantalla rejects the subject.
        Return False
    End Function

    ''' <summary>
    ''' Finds the cycle row that contains fecha and stores its key and period as the current cycle.
    ''' A row matches when fecha's year is either year of clave_ciclo_escolar (four digits read at
    ''' offsets 0 and 5) and also equals the last four characters of ciclo_meses, and when the month
    ''' fits the period: S1 takes August to December, S2 takes January to July. Example: October of
    ''' year Y needs an S1 row whose ciclo_meses ends in Y, and March of Y+1 needs an S2 row ending
    ''' in Y+1. It uses C_SQL, which only Valida_Materia_Inscribirla creates.
    ''' </summary>
    Friend Function Busca_Ciclo_Periodo_Actual_DT(ByVal fecha As Date) As Boolean
        Dim dt_ciclos As DataTable = C_SQL.Regresa_CiclosEscolares_TE(SqlConnection)
        ' All four cycle strings are cleared first, but only the current pair is set again. After
        ' any call the enrollment pair is empty, and a False result leaves all four empty.
        str_ciclo_actual = ""
        str_periodo_actual = ""
        str_ciclo_inscripcion = ""
        str_periodo_inscripcion = ""
        If Not dt_ciclos Is Nothing AndAlso dt_ciclos.Rows.Count > 0 Then
            Dim indice As Int16
            Try
                For indice = 0 To dt_ciclos.Rows.Count - 1
                    ' Substring(5, 4) needs a key at least nine characters long. A shorter or
                    ' non-numeric key throws, and the Catch turns that into a message and a False
                    ' result.
                    If fecha.Year = CInt(dt_ciclos.Rows(indice)("clave_ciclo_escolar").ToString.Substring(0, 4)) OrElse fecha.Year = CInt(dt_ciclos.Rows(indice)("clave_ciclo_escolar").ToString.Substring(5, 4)) Then
                        ' ciclo_meses must end with the year, because only its last four
                        ' characters are parsed.
                        If fecha.Year = CInt(dt_ciclos.Rows(indice)("ciclo_meses").ToString.Substring(dt_ciclos.Rows(indice)("ciclo_meses").ToString.Length - 4, 4)) Then
                            If CStr(dt_ciclos.Rows(indice)("periodo")) = "S1" Then
                                If fecha.Month >= MESES_CICLO_ACTUAL.AGOSTO AndAlso fecha.Month <= MESES_CICLO_MAS_1.DIC Then
                                    str_ciclo_actual = CStr(dt_ciclos.Rows(indice)("clave_ciclo_escolar"))
                                    str_periodo_actual = CStr(dt_ciclos.Rows(indice)("periodo"))

                                    ' The table is disposed on every exit path: here, in the S2
                                    ' return below, and after the loop.
                                    If Not dt_ciclos Is Nothing Then
                                        dt_ciclos.Dispose()
                                        dt_ciclos = Nothing
                                    End If
                                    Return True
                                End If
                            ElseIf CStr(dt_ciclos.Rows(indice)("periodo")) = "S2" Then
                                If fecha.Month >= MESES_CICLO_ACTUAL.ENERO AndAlso fecha.Month <= MESES_CICLO_MAS_1.JULIO Then
                                    str_ciclo_actual = CStr(dt_ciclos.Rows(indice)("clave_ciclo_escolar"))
                                    str_periodo_actual = CStr(dt_ciclos.Rows(indice)("periodo"))

                                    If Not dt_ciclos Is Nothing Then
                                        dt_ciclos.Dispose()
                                        dt_ciclos = Nothing
                                    End If
                                    Return True
                                End If
                            End If
                        End If
                    End If

                Next
            Catch ex As Exception
                ' A parsing failure is shown as the full exception text and ends the search for
                ' all remaining rows.
                MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        If Not dt_ciclos Is Nothing Then
            dt_ciclos.Dispose()
            dt_ciclos = Nothing
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds one of the shared lists from a query chosen by tipo_lista, or from DT_Mat for TODAS.
    ''' The builders assign the matching field themselves, so the field is replaced even before the
    ''' caller assigns the result. Returns Nothing when the query returns Nothing, and also for
    ''' REQ_TALLER and PRE_INSCRITASxSESION, which do no work here.
    ''' </summary>
    Private Function Regresa_lMaterias(ByVal tipo_lista As LMATERIAS, ByVal ciclo As String, ByVal periodo As String, ByVal plan_estudios As String, ByVal carrera As String, ByVal clave_alumno As String, ByVal DT_Mat As DataTable, ByVal generacion As Int16) As ArrayList
        Dim row As DataTable = Nothing

        Dim lista As ArrayList = Nothing

        Select Case tipo_lista
            Case LMATERIAS.INSCRITAS
                ' INSCRITAS queries with the current-cycle fields and ignores the ciclo and
                ' periodo parameters. PRE_INSCRITAS below is the case that uses the parameters.
                row = C_SQL.Consulta_MateriasxInscritasxCicloxPeriodo_BD(clave_alumno, str_ciclo_actual, str_periodo_actual, SqlConnection, carrera, CShort(plan_estudios), generacion)
                If Not row Is Nothing Then
                    lista = Genera_lista_mat_inscritas(row)
                    If Not row Is Nothing Then
                        row.Dispose()
                        row = Nothing
                    End If
                End If
            Case LMATERIAS.REQ_TALLER

            Case LMATERIAS.REQUISITO
                ' Prerequisite rows are fetched by plan and career. The builder needs
                ' DS_datosAlumno loaded, because it looks up each prerequisite's level in table 1.
                row = C_SQL.Consulta_Materias_Requisito_BD(clave_alumno, SqlConnection, CShort(plan_estudios), carrera)
                If Not row Is Nothing Then
                    lista = Genera_lista_mat_requisito(row)
                    If Not row Is Nothing Then
                        row.Dispose()
                        row = Nothing
                    End If
                End If
            Case LMATERIAS.REVALIDADAS
                row = C_SQL.Consulta_Materias_Revalidadas_BD(plan_estudios, carrera, SqlConnection)
                If Not row Is Nothing Then
                    lista = Genera_lista_mat_revalidadas(row)
                    If Not row Is Nothing Then
                        row.Dispose()
                        row = Nothing
                    End If
                End If
            Case LMATERIAS.SIGUIENTES
                'POR PLAN DE ESTUDIOS

                Dim DS_Siguientes As DataSet = C_SQL.Consulta_Materias_Siguientes_BD(plan_estudios, carrera, SqlConnection)
                ' The following-subjects query returns a DataSet: table 0 holds the subject pairs
                ' and table 1 holds the type of each following subject.
                If Not DS_Siguientes Is Nothing Then

                    lista = Genera_lista_mat_siguientes(DS_Siguientes)

                    If Not DS_Siguientes Is Nothing Then
                        DS_Siguientes.Dispose()
                        DS_Siguientes = Nothing
                    End If
                End If
            ' TODAS runs no query; it only converts the catalog table passed in.
            Case LMATERIAS.TODAS
                If Not DT_Mat Is Nothing Then
                    lista = Genera_lista_materias(DT_Mat)
                    If Not row Is Nothing Then
                        row.Dispose()
                        row = Nothing
                    End If
                End If
            Case LMATERIAS.PRE_INSCRITAS
                row = C_SQL.Consulta_Materias_Pre_Inscritas_BD(clave_alumno, ciclo, periodo, SqlConnection, CShort(plan_estudios), carrera, generacion)

                If Not row Is Nothing Then
                    lista = Genera_lista_mat_pre_inscritas(row)
                    If Not row Is Nothing Then
                        row.Dispose()
                        row = Nothing
                    End If
                End If

        End Select
        Return lista
    End Function

    ''' <summary>
    ''' Rebuilds list_matinscritas with one MAT_INSCRITA per row, each with usada False. The old
    ''' list's slots are set to Nothing before it is dropped, so any code still holding that list
    ''' sees empty entries.
    ''' </summary>
    Private Function Genera_lista_mat_inscritas(ByVal DT_Inscritas As DataTable) As ArrayList
        Dim mat_insc As MAT_INSCRITA
        Dim indice As Short


        If list_matinscritas IsNot Nothing Then
            For indice = 0 To list_matinscritas.Count - 1
                list_matinscritas.Item(indice) = Nothing
            Next
            list_matinscritas = Nothing
        End If

        list_matinscritas = New ArrayList
        For indice = 0 To DT_Inscritas.Rows.Count - 1
            ' clave_materia and num_oportunidad must be non-null and numeric, because CInt is
            ' applied to them directly.
            mat_insc = New MAT_INSCRITA(CInt(DT_Inscritas.Rows(indice)("clave_materia")), CInt(DT_Inscritas.Rows(indice)("num_oportunidad")))

            list_matinscritas.Add(mat_insc)
        Next

        Return list_matinscritas
    End Function


    ''' <summary>
    ''' Rebuilds list_matrequisito. For each row, mrequisito is clave_materia_r and mAcursar is
    ''' clave_materia. The stored level is the one table 1 of DS_datosAlumno gives for
    ''' clave_materia_r, or ENC when that key is not in the plan. Every entry starts as NOC with an
    ''' empty message text.
    ''' </summary>
    Private Function Genera_lista_mat_requisito(ByVal DT_Requisito As DataTable) As ArrayList
        Dim nivel_prerequisito As NIVELES
        Dim gen_lista_mat As MAT_REQUISITO

        If Not list_matrequisito Is Nothing Then
            For indice As Int16 = 0 To list_matrequisito.Count - 1
                list_matrequisito.Item(indice) = Nothing
            Next
            list_matrequisito = Nothing
        End If

        list_matrequisito = New ArrayList
        nivel_prerequisito = NIVELES.ENC

        For indice_kardex As Int16 = 0 To DT_Requisito.Rows.Count - 1

            ' Reset for each row, so a key missing from the plan gets ENC and not the previous
            ' row's level.
            nivel_prerequisito = NIVELES.ENC
            For ind_plan_est As Int16 = 0 To DS_datosAlumno.Tables(1).Rows.Count - 1
                ' The first plan row with the key decides, and the inner loop exits there.
                If DS_datosAlumno.Tables(1).Rows(ind_plan_est)("clave_materia") = CInt(DT_Requisito.Rows(indice_kardex)("clave_materia_r")) Then
                    nivel_prerequisito = CInt(DS_datosAlumno.Tables(1).Rows(ind_plan_est)("nivel"))
                    Exit For
                End If
            Next

            gen_lista_mat = New MAT_REQUISITO(CInt(DT_Requisito.Rows(indice_kardex)("clave_materia_r")), CInt(DT_Requisito.Rows(indice_kardex)("clave_materia")), nivel_prerequisito, EDOMATERIA.NOC, "")

            list_matrequisito.Add(gen_lista_mat)

        Next

        Return list_matrequisito


    End Function

    ''' <summary>
    ''' Rebuilds list_matrevalidadas with one entry per row, pairing clave_materia_revalidada with
    ''' clave_materia. Regresa_Edo_Materia later matches a subject against either field of each
    ''' entry.
    ''' </summary>
    Private Function Genera_lista_mat_revalidadas(ByVal DT_Revalidadas As DataTable) As ArrayList
        Dim mat_rev As MAT_REVALIDADA
        Dim indice As Short

        If list_matrevalidadas IsNot Nothing Then
            For indice = 0 To list_matrevalidadas.Count - 1
                list_matrevalidadas.Item(indice) = Nothing
            Next
            list_matrevalidadas = Nothing
        End If

        list_matrevalidadas = New ArrayList
        For indice = 0 To DT_Revalidadas.Rows.Count - 1
            mat_rev = New MAT_REVALIDADA(CInt(DT_Revalidadas.Rows(indice)("clave_materia_revalidada")), CInt(DT_Revalidadas.Rows(indice)("clave_materia")))

            list_matrevalidadas.Add(mat_rev)
        Next
        Return list_matrevalidadas
    End Function


    ''' <summary>
    ''' Rebuilds list_mat_preinscritas with the key, fecha, autorizo and the subject's area. The
    ''' area comes from list_materias through Regresa_Area_Materia, so list_materias must be built
    ''' first, as Valida_Materia_Inscribirla does.
    ''' </summary>
    Private Function Genera_lista_mat_pre_inscritas(ByVal DT_Pre_Inscritas As DataTable) As ArrayList
        Dim mat_pre_inscrita As MAT_PRE_INSCRITAS

        Dim indice As Int16

        If list_mat_preinscritas IsNot Nothing Then
            For indice = 0 To list_mat_preinscritas.Count - 1
                list_mat_preinscritas.Item(indice) = Nothing
            Next
            list_mat_preinscritas = Nothing
        End If

        list_mat_preinscritas = New ArrayList
        For indice = 0 To DT_Pre_Inscritas.Rows.Count - 1
            mat_pre_inscrita = New MAT_PRE_INSCRITAS(CInt(DT_Pre_Inscritas.Rows(indice)("clave_materia")), _
                                                     CStr(DT_Pre_Inscritas.Rows(indice)("fecha")), CStr(DT_Pre_Inscritas.Rows(indice)("autorizo")), Regresa_Area_Materia(CInt(DT_Pre_Inscritas.Rows(indice)("clave_materia"))))

            list_mat_preinscritas.Add(mat_pre_inscrita)
        Next
        Return list_mat_preinscritas
    End Function


    ''' <summary>
    ''' Rebuilds list_matsiguientes and empties list_mat_opta_oblig. For each pair in table 0 it
    ''' takes the following subject's type from table 1, and the taken subject's level from the plan
    ''' in DS_datosAlumno, or ENC when that subject is absent. By argument position, table 0's
    ''' tipo_materia becomes mtipo_base and table 1's type becomes mtipo_siguiente; materia_comun
    ''' becomes a Boolean that is True for any nonzero value.
    ''' </summary>
    Private Function Genera_lista_mat_siguientes(ByVal DS_Siguientes As DataSet) As ArrayList
        Dim mat_siguientes As MAT_SIGUIENTE
        Dim ind_siguiente As Short
        Dim tipo_base As String = ""
        Dim nivel_llevada As NIVELES


        Dim indice As Short
        Dim ind_plan_est As Short


        If list_matsiguientes IsNot Nothing Then
            For indice = 0 To list_matsiguientes.Count - 1
                list_matsiguientes.Item(indice) = Nothing
            Next
            list_matsiguientes = Nothing
        End If

        If list_mat_opta_oblig IsNot Nothing Then
            For indice = 0 To list_mat_opta_oblig.Count - 1
                list_mat_opta_oblig.Item(indice) = Nothing
            Next
            list_mat_opta_oblig = Nothing
        End If

        list_mat_opta_oblig = New ArrayList

        list_matsiguientes = New ArrayList
        For ind_siguiente = 0 To DS_Siguientes.Tables(0).Rows.Count - 1
            ' Reset for each row, so a row without its type in table 1 is skipped and not given
            ' the previous row's type and level.
            tipo_base = ""
            nivel_llevada = NIVELES.ENC
            'Busca el tipo de la materia siguiente
            For ind_plan_est = 0 To DS_Siguientes.Tables(1).Rows.Count - 1
                ' Table 1 is searched by the following subject's key, and the first match gives
                ' its type.
                If CInt(DS_Siguientes.Tables(1).Rows(ind_plan_est)("clave_materia_siguiente")) = CInt(DS_Siguientes.Tables(0).Rows(ind_siguiente)("clave_materia_siguiente")) Then
                    tipo_base = CStr(DS_Siguientes.Tables(1).Rows(ind_plan_est)("tipo_materia"))
                    Exit For
                End If
            Next

            For ind_plan_est = 0 To DS_datosAlumno.Tables(1).Rows.Count - 1
                'Hay que buscar en el plan de estudios el nivel en el que esta la materia o el ultimo que es el mas probable
                'llevada es la misma que sigue en el plan de estudios
                If CInt(DS_datosAlumno.Tables(1).Rows(ind_plan_est)("clave_materia")) = CInt(DS_Siguientes.Tables(0).Rows(ind_siguiente)("clave_materia")) Then
                    nivel_llevada = CInt(DS_datosAlumno.Tables(1).Rows(ind_plan_est)("nivel"))
                    Exit For
                End If
            Next

            ' Pairs whose following subject has no type in table 1 are left out of the list.
            If tipo_base <> "" Then

                mat_siguientes = New MAT_SIGUIENTE(CInt(DS_Siguientes.Tables(0).Rows(ind_siguiente)("clave_materia")), _
                                                   CInt(DS_Siguientes.Tables(0).Rows(ind_siguiente)("clave_materia_siguiente")), _
                                                   CInt(DS_Siguientes.Tables(0).Rows(ind_siguiente)("nivel")), _
                                                   CInt(DS_Siguientes.Tables(0).Rows(ind_siguiente)("materia_comun")), _
                                                   CStr(DS_Siguientes.Tables(0).Rows(ind_siguiente)("tipo_materia")), _
                                                   tipo_base, nivel_llevada, EDOMATERIA.NOC)

                list_matsiguientes.Add(mat_siguientes)
            End If

        Next

        Return list_matsiguientes

    End Function

    ''' <summary>
    ''' Area of the first list_materias entry with this key; AREAS.ART when list_materias is
    ''' Nothing.
    ''' </summary>
    Private Function Regresa_Area_Materia(ByVal clave_materia As String) As AREAS
        If Not list_materias Is Nothing Then
            For Each materia As MATERIAS In list_materias
                If materia.clave_materia = clave_materia Then
                    Return materia.area
                End If
            Next
        Else
            Return AREAS.ART
        End If
    End Function

    ''' <summary>
    ''' Works out the state of the subject, or of its revalidated key. It rejects an approved
    ''' subject, and a subject out of chances unless that subject is authorized. It then writes the
    ''' state into the matching entries of list_matsiguientes and list_matrequisito, and for pending
    ''' states records the subject in list_matfaltantesynivel. Returns True in every other case; the
    ''' list updates are side effects on the shared fields.
    ''' </summary>
    Private Function Muestra_Boton_Pantalla(ByVal clave_materia As String, ByVal int_nivel As NIVELES, ByVal dt_kardex As DataTable, ByVal list_matinscritas As ArrayList, ByVal dt_reqtaller As DataTable, _
                                            ByRef modificar_lista As Int16, ByVal list_matsiguientes As ArrayList, ByVal list_mat_preinscritas As ArrayList, ByVal clave_tipo As Int16, ByRef cadena_autorizada As String, _
                                            ByRef mostrar_mensaje As Boolean, ByVal clave_materia_revalidada As String, ByVal fue_revalidada As Boolean, ByVal tlp As TableLayoutPanel) As Boolean

        Dim edo_materia As EDOMATERIA
        ' The state is computed against the current cycle and period, so a failure in this very
        ' term is judged by Tiene_Numero_Examenes_Reprobado_Permitido.
        If fue_revalidada Then
            edo_materia = Regresa_Edo_Materia(clave_materia_revalidada, dt_kardex, list_matinscritas, clave_tipo, list_matrevalidadas, list_mat_preinscritas, str_ciclo_actual, str_periodo_actual)
        Else
            edo_materia = Regresa_Edo_Materia(clave_materia, dt_kardex, list_matinscritas, clave_tipo, list_matrevalidadas, list_mat_preinscritas, str_ciclo_actual, str_periodo_actual)
        End If

        ' AP1, AP2 and AP3 are approvals at the first chance, the second chance or another row;
        ' any of them ends the check here.
        If edo_materia = EDOMATERIA.AP1 OrElse edo_materia = EDOMATERIA.AP2 OrElse edo_materia = EDOMATERIA.AP3 Then
            MessageBox.Show("NO puedes inscribir la Materia, Ya la tienes APROBADA  ", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            tlp.Update()
            mostrar_mensaje = False
            Return False
        ElseIf edo_materia = EDOMATERIA.SDE Then

            ' REVISAR SI TIENE AUTORIZACION PARA PODERLO INSCRIBIR 
            If Not Esta_Materia_Autorizada(clave_materia, cadena_autorizada) Then
                ' SDE is the state after a second failed ordinary chance. Only an authorization
                ' lets the check continue, and then cadena_autorizada holds the text shown.
                MessageBox.Show("Ya NO puedes inscribir la Materia, se agotaron las oportunidades de CURSARLA" & vbNewLine & vbNewLine & "Hace falta tener la autorización para inscribirla", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                tlp.Update()
                mostrar_mensaje = False
                Return False
            Else
                MessageBox.Show("TIENE UNA AUTORIZACION.-" & vbNewLine & vbNewLine & cadena_autorizada, "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                tlp.Update()
            End If

        Else

        End If

        ' MAT_SIGUIENTE is a structure, so CType yields a copy. The changed copy must be stored
        ' back into the ArrayList or the update is lost; the same holds for the MAT_REQUISITO loop
        ' below.
        For indice As Int16 = 0 To list_matsiguientes.Count - 1
            Dim mat_sig As MAT_SIGUIENTE = CType(list_matsiguientes.Item(indice), MAT_SIGUIENTE)
            If mat_sig.mllevada = clave_materia Then
                mat_sig.edo_mllevada = edo_materia
                list_matsiguientes.Item(indice) = mat_sig
            End If
        Next

        ' This reads the field directly; the caller has already checked that it is not Nothing.
        For indice As Int16 = 0 To Me.list_matrequisito.Count - 1
            Dim mat_req As MAT_REQUISITO = CType(list_matrequisito.Item(indice), MAT_REQUISITO)
            If mat_req.mrequisito = clave_materia Then
                mat_req.edo_requisito = edo_materia
                list_matrequisito.Item(indice) = mat_req
            End If
        Next
        'RECORER LA LISTA DE MATERIAS SIGUIENTES Y REGRESAR EL ESTADO DE LAS SIGUIENTES QUE SON REQUISITOS DEL ALUMNO
        If edo_materia = EDOMATERIA.SDE OrElse edo_materia = EDOMATERIA.CUR OrElse edo_materia = EDOMATERIA.RC2 OrElse edo_materia = EDOMATERIA.REP OrElse edo_materia = EDOMATERIA.NOB Then
            If list_matfaltantesynivel Is Nothing Then
                list_matfaltantesynivel = New ArrayList
            End If
            ' modificar_lista is nonzero when the caller passed True, and only then is the entry
            ' added.
            If modificar_lista Then
                Dim mat_faltante As MAT_FALTANTES = New MAT_FALTANTES(clave_materia, int_nivel, edo_materia)
                'Los agregamos a la lista de materias faltantes
                list_matfaltantesynivel.Add(mat_faltante)
            End If

        End If

        If edo_materia = EDOMATERIA.AP1 OrElse edo_materia = EDOMATERIA.AP2 OrElse edo_materia = EDOMATERIA.AP3 Then
            list_matrequisito = Modifica_lista_mat_requisito(clave_materia)

            For indice_sig As Int16 = 0 To list_matsiguientes.Count - 1
                Dim se_encuentra_en_lista As Boolean = False
                Dim mat_sig As MAT_SIGUIENTE = CType(list_matsiguientes.Item(indice_sig), MAT_SIGUIENTE)
                'si el mllevada es igual a clave_materia
                If mat_sig.mllevada = clave_materia AndAlso mat_sig.pasada = False Then      'le agregamos una bandera si ya fue usada para que no lo ocupe 

                    mat_sig.edo_mllevada = edo_materia
                    mat_sig.MarcaUsada()
                    list_matsiguientes.Item(indice_sig) = mat_sig

                    If list_mat_opta_oblig Is Nothing Then
                        list_mat_opta_oblig = New ArrayList
                    End If

                    If mat_sig.mtipo_base = "OPTA" Then  'Si la materia que lleve es optativa
                        'se debe buscar si la materia se encuentra en la lista optativa
                        se_encuentra_en_lista = False
                        For indice As Int16 = 0 To list_mat_opta_oblig.Count - 1

                            Dim mat_falt As MAT_FALTANTES = CType(list_mat_opta_oblig.Item(indice), MAT_FALTANTES)
                            If mat_falt.mfaltante = mat_sig.mllevada Then
                                se_encuentra_en_lista = True
                                Exit For
                            End If
                        Next

                        If Not se_encuentra_en_lista Then
                            'Puede ser que la materia optativa tenga mas de una sola opcion
                            If Busca_MateriaSiguiente_Optativa(CStr(mat_sig.msiguiente)) Then
                                Dim mat_falt As MAT_FALTANTES = New MAT_FALTANTES(mat_sig.msiguiente, mat_sig.nivel_siguiente, EDOMATERIA.NOC)
                                list_mat_opta_oblig.Add(mat_falt)
                            End If
                        Else
Reinicia_Busqueda:
                            For indice As Int16 = 0 To list_mat_opta_oblig.Count - 1

                                Dim mat_falt As MAT_FALTANTES = CType(list_mat_opta_oblig.Item(indice), MAT_FALTANTES)
                                If mat_falt.mfaltante = mat_sig.mllevada Then
                                    'se elimina la materia
                                    list_mat_opta_oblig.RemoveAt(indice)
                                    GoTo Reinicia_Busqueda
                                End If
                            Next
                            Dim mat_falt_nueva As MAT_FALTANTES = New MAT_FALTANTES(mat_sig.msiguiente, mat_sig.nivel_siguiente, EDOMATERIA.NOC)
                            list_mat_opta_oblig.Add(mat_falt_nueva)

                        End If
                    End If
                End If
            Next


        End If
        Return True

    End Function

    ''' <summary>
    ''' Removes every entry of list_matrequisito whose mrequisito equals clave_materia. After each
    ''' removal the scan restarts from index 0, because RemoveAt shifts the later items while the
    ''' For bounds were fixed when the loop began. Any exception is swallowed and the list is
    ''' returned as it stands; the returned object is the field itself.
    ''' </summary>
    Private Function Modifica_lista_mat_requisito(ByVal clave_materia As String) As ArrayList

        Dim mat_requis As MAT_REQUISITO
        Try
Inicio:
            For indice As Int16 = 0 To Me.list_matrequisito.Count - 1
                mat_requis = CType(list_matrequisito.Item(indice), MAT_REQUISITO)
                If CStr(mat_requis.mrequisito) = clave_materia Then
                    list_matrequisito.RemoveAt(indice)
                    GoTo Inicio
                End If
            Next
        Catch ex As Exception
        End Try

        Return list_matrequisito
    End Function

    ''' <summary>
    ''' Only the first entry whose msiguiente matches decides: True if its mtipo_siguiente is OPTA
    ''' and False otherwise. The result is also False when nothing matches or the list is Nothing.
    ''' </summary>
    Private Function Busca_MateriaSiguiente_Optativa(ByVal msiguiente As String) As Boolean
        If list_matsiguientes IsNot Nothing Then
            For Each mat_siguiente As MAT_SIGUIENTE In list_matsiguientes
                If CStr(mat_siguiente.msiguiente) = msiguiente Then
                    If mat_siguiente.mtipo_siguiente = "OPTA" Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Classifies one subject into an EDOMATERIA state, checking in this order: pre-enrolled (PRE),
    ''' kardex approval (AP1 to AP3), kardex failure, current enrollment, revalidation, and subject
    ''' type. ciclo and periodo name the term whose failures are judged by the allowed number of
    ''' exams; an older failure sets rep_sin_examen. Example: failed in an earlier term and enrolled
    ''' now gives RC2; failed earlier and not enrolled gives REP; absent from the kardex and
    ''' enrolled gives CUR; absent and not enrolled gives NOB or NOP by int_tipo, or PCU for any
    ''' other type.
    ''' </summary>
    Private Function Regresa_Edo_Materia(ByVal str_clave As String, ByVal DT_Kardex As DataTable, ByVal list_matinscritas As ArrayList, ByVal int_tipo As Int16, ByVal list_matrevalidadas As ArrayList, ByVal list_mat_preinscritas As ArrayList, ByVal ciclo As String, ByVal periodo As String) As EDOMATERIA

        Dim edo As EDOMATERIA = EDOMATERIA.PCU
        Dim rep_sin_examen As Boolean = False
        Dim cicl As String = ""
        Dim peri As String = ""

        ' Pre-enrollment outranks the kardex: a pre-enrolled subject is reported as PRE even when
        ' the kardex shows it approved.
        If Not list_mat_preinscritas Is Nothing Then
            For Each mat_pre_insc As MAT_PRE_INSCRITAS In list_mat_preinscritas
                If mat_pre_insc.clave_materia = str_clave Then
                    Return EDOMATERIA.PRE
                End If
            Next
        End If

        If Not DT_Kardex Is Nothing Then
            For indice_bucl As Int16 = 0 To DT_Kardex.Rows.Count - 1
                If CStr(DT_Kardex.Rows(indice_bucl)("clave_materia")) = str_clave Then
                    ' These calls scan forward from the matching row over the adjacent rows of the
                    ' same subject.
                    edo = Esta_materia_Aprobada(indice_bucl, DT_Kardex, str_clave, cicl, peri)
                    If edo <> EDOMATERIA.NOC Then
                        Return edo
                    Else
                        edo = Esta_materia_Reprobada(indice_bucl, DT_Kardex, str_clave, cicl, peri)
                        If edo <> EDOMATERIA.NOC Then
                            ' Being out of chances is final whatever the term. A failure in the
                            ' given term is reconsidered by exam count, and an older one is
                            ' remembered so that a current enrollment counts as RC2.
                            If edo = EDOMATERIA.SDE Then
                                Return edo
                            ElseIf cicl = ciclo And peri = periodo Then
                                'Verificar si ya tiene oportunidad de examen de titulo
                                Return Tiene_Numero_Examenes_Reprobado_Permitido(str_clave, ciclo, periodo)
                            Else
                                rep_sin_examen = True
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
            ' edo is still PCU only when no kardex row matched. A subject found in the kardex but
            ' neither approved nor failed leaves edo as NOC, which skips this block, and NOC is
            ' returned.
            If edo = EDOMATERIA.PCU OrElse rep_sin_examen Then
                'Verificar si esta inscrita
                edo = Esta_materia_Inscrita(list_matinscritas, str_clave)

                ' Esta_materia_Inscrita has also marked the matching enrolled entry as used and
                ' stored it back.
                If edo <> EDOMATERIA.NOC Then
                    If rep_sin_examen Then
                        Return EDOMATERIA.RC2
                    Else
                        Return edo
                    End If
                End If
                If rep_sin_examen Then
                    Return EDOMATERIA.REP
                End If


                'Verificar si está revalidada
                For indice_reva As Int16 = 0 To list_matrevalidadas.Count - 1
                    ' A subject counts as being taken when either key of a revalidation pair that
                    ' contains it appears among the enrolled subjects.
                    Dim matrev As MAT_REVALIDADA = CType(list_matrevalidadas.Item(indice_reva), MAT_REVALIDADA)
                    If CStr(matrev.mllevada) = str_clave OrElse CStr(matrev.mrevalidada) = str_clave Then
                        For indice_insc As Int16 = 0 To list_matinscritas.Count - 1
                            Dim minscr As MAT_INSCRITA = CType(list_matinscritas.Item(indice_insc), MAT_INSCRITA)
                            If CStr(matrev.mllevada) = CStr(minscr.minscrita) OrElse CStr(matrev.mrevalidada) = CStr(minscr.minscrita) Then
                                If rep_sin_examen Then
                                    Return EDOMATERIA.RC2
                                Else
                                    Return EDOMATERIA.CUR
                                End If
                            End If
                        Next
                    End If
                Next

                'El tipo es de materias PCU para materias obligatorias
                If int_tipo = TIPOMATERIA.OBLIGATORIA AndAlso Not rep_sin_examen Then
                    Return EDOMATERIA.NOB
                    'El tipo es de materias PCU para materias optativas
                ElseIf int_tipo = TIPOMATERIA.OPTATIVA AndAlso Not rep_sin_examen Then
                    Return EDOMATERIA.NOP
                End If
            End If
        Else
            ' Without a kardex only enrollment is checked, so the result is CUR or the initial
            ' PCU.
            If Esta_materia_Inscrita(list_matinscritas, str_clave) = EDOMATERIA.CUR Then
                edo = EDOMATERIA.CUR
            End If
        End If
        Return edo
    End Function

    ''' <summary>
    ''' Scans forward from int_i while the rows keep the same clave_materia and returns at the first
    ''' approved row, marked A. Chance 1 or 2 with an ORDINARIO, REGU or TITULO exam gives AP1 or
    ''' AP2; any other approved row, including chance 1 with another exam type, gives AP3. The row's
    ''' cycle and period come back through the ByRef arguments; with no approved row they are left
    ''' unchanged and NOC is returned.
    ''' </summary>
    Private Function Esta_materia_Aprobada(ByVal int_i As Int16, ByVal DT_kardex As DataTable, ByVal str_clave As String, ByRef ciclo As String, ByRef periodo As String) As EDOMATERIA
        While int_i < DT_kardex.Rows.Count AndAlso str_clave = DT_kardex.Rows(int_i)("clave_materia")
            ' CChar keeps only the first character of estado_materia, so only that letter is
            ' compared.
            If CChar(DT_kardex.Rows(int_i)("estado_materia")) = "A" Then
                If CShort(DT_kardex.Rows(int_i)("numero_oportunidad")) = 1 AndAlso (CShort(DT_kardex.Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.ORDINARIO OrElse CShort(DT_kardex.Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.REGU OrElse CShort(DT_kardex.Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.TITULO) Then
                    ciclo = CStr(DT_kardex.Rows(int_i)("clave_ciclo_escolar"))
                    periodo = CStr(DT_kardex.Rows(int_i)("periodo"))
                    Return EDOMATERIA.AP1
                ElseIf CShort(DT_kardex.Rows(int_i)("numero_oportunidad")) = 2 AndAlso (CShort(DT_kardex.Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.ORDINARIO OrElse CShort(DT_kardex.Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.REGU OrElse CShort(DT_kardex.Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.TITULO) Then
                    ciclo = CStr(DT_kardex.Rows(int_i)("clave_ciclo_escolar"))
                    periodo = CStr(DT_kardex.Rows(int_i)("periodo"))
                    Return EDOMATERIA.AP2
                Else
                    ciclo = CStr(DT_kardex.Rows(int_i)("clave_ciclo_escolar"))
                    periodo = CStr(DT_kardex.Rows(int_i)("periodo"))
                    Return EDOMATERIA.AP3
                End If
            End If
            int_i += 1
        End While
        Return EDOMATERIA.NOC
    End Function

    Private Function Esta_materia_Inscrita(ByVal list_matinscritas As ArrayList, ByVal str_clave As String) As EDOMATERIA
        Dim minscr As MAT_INSCRITA
        For indice_insc As Int16 = 0 To list_matinscritas.Count - 1
            minscr = CType(list_matinscritas.Item(indice_insc), MAT_INSCRITA)
            If str_clave = CStr(minscr.minscrita) Then
                minscr.MarcaUsada()
                list_matinscritas.Item(indice_insc) = minscr
                Return EDOMATERIA.CUR
            End If
        Next
        Return EDOMATERIA.NOC
    End Function
    ''' <summary>
    ''' Applies the subject's exam count to a failure in the given term. With one exam, the
    ''' subject's first kardex row starts a search for an ORDINARIO failure in that term: none gives
    ''' NOC and any gives REP. With three exams TITULO is searched instead: none gives CUR,
    ''' otherwise the REP or SDE found is returned. A subject missing from list_materias gives NOC.
    ''' </summary>
    Private Function Tiene_Numero_Examenes_Reprobado_Permitido(ByVal clave_materia As String, ByVal ciclo As String, ByVal periodo As String) As EDOMATERIA

        If Not list_materias Is Nothing Then
            For Each materia As MATERIAS In list_materias
                If CDbl(clave_materia) = materia.clave_materia Then
                    If materia.num_examenes = 1 Then
                        'Buscar si esta reprobado
                        If Not DT_kardex Is Nothing Then
                            For indice_bucl As Int16 = 0 To DT_kardex.Rows.Count - 1
                                If CStr(DT_kardex.Rows(indice_bucl)("clave_materia")) = clave_materia Then

                                    Dim edo_ma As EDOMATERIA = Esta_materia_ReprobadaxCicloPeriodo(indice_bucl, DT_kardex, clave_materia, ciclo, periodo, TIPOEXAMEN.ORDINARIO)
                                    If edo_ma = EDOMATERIA.NOC Then
                                        Return edo_ma
                                    Else
                                        Return EDOMATERIA.REP
                                    End If
                                End If
                            Next
                        End If
                        'Si fuera 2 o 3
                    ElseIf materia.num_examenes = 2 Then
                        'Si tiene 2 
                    ElseIf materia.num_examenes = 3 Then

                        'Buscar si esta reprobado
                        If Not DT_kardex Is Nothing Then
                            For indice_bucl As Int16 = 0 To DT_kardex.Rows.Count - 1
                                If CStr(DT_kardex.Rows(indice_bucl)("clave_materia")) = clave_materia Then

                                    Dim edo_ma As EDOMATERIA = Esta_materia_ReprobadaxCicloPeriodo(indice_bucl, DT_kardex, clave_materia, ciclo, periodo, TIPOEXAMEN.TITULO)
                                    If edo_ma = EDOMATERIA.NOC Then
                                        Return EDOMATERIA.CUR
                                    Else
                                        Return edo_ma
                                    End If
                                End If
                            Next
                        End If

                    End If
                End If
            Next

            'NO ESTA AUNQUE NO TENDRIA QUE SUCEDER ESTO
            Return EDOMATERIA.NOC

        End If


    End Function

    ''' <summary>
    ''' Works like Esta_materia_Reprobada but only looks at failed rows, marked R, of the given
    ''' cycle and period. An ordinary-chance failure also counts when its exam type is
    ''' tipo_examen_buscar, or when it is ORDINARIO with calificacion SD or NA. The result depends
    ''' only on the ordinary chance reached: 1 gives REP, 2 gives SDE, and none gives NOC; the REGU
    ''' counters never change it.
    ''' </summary>
    Private Function Esta_materia_ReprobadaxCicloPeriodo(ByVal int_i As Int16, ByVal dt_kardex As DataTable, ByVal str_clave As String, ByVal ciclo As String, ByVal periodo As String, ByVal tipo_examen_buscar As TIPOEXAMEN) As EDOMATERIA
        'Es un pequeño ciclo donde veo si ya tiene la oportunidad necesaria para ver si puede llevarla
        'BUSCA SI ESTA REPROBADA EN EL CICLO Y PERIODO QUE QUIERE INSCRIBIR
        Dim oportunidad_reprobado As Int16 = 0
        Dim clalificacion_texto As String
        Dim tipo_examen_kp = TIPOEXAMEN.ORDINARIO
        Dim oportunidad_reprobado_ord_semana As Int16 = 0
        Dim oportunidad_reprobado_regu_semana As Int16 = 0

        clalificacion_texto = ""

        While int_i < dt_kardex.Rows.Count AndAlso str_clave = dt_kardex.Rows(int_i)("clave_materia")
            If CChar(dt_kardex.Rows(int_i)("estado_materia")) = "R" AndAlso dt_kardex.Rows(int_i)("clave_ciclo_escolar") = ciclo AndAlso dt_kardex.Rows(int_i)("periodo") = periodo Then
                oportunidad_reprobado = CShort(dt_kardex.Rows(int_i)("numero_oportunidad"))
                tipo_examen_kp = CShort(dt_kardex.Rows(int_i)("clave_tipo_examen"))
                clalificacion_texto = CStr(dt_kardex.Rows(int_i)("calificacion"))

                ' And binds tighter than Or, so each of the three clauses carries its own chance
                ' and type test. Example: with TITULO searched, a failed chance-2 row with a
                ' TITULO exam sets the ordinary counter to 2, giving SDE; a failed chance-1
                ' ORDINARIO row with SD gives 1 and REP. Later matching rows overwrite earlier
                ' ones.
                If oportunidad_reprobado = 1 AndAlso tipo_examen_kp = tipo_examen_buscar OrElse oportunidad_reprobado = 1 AndAlso tipo_examen_kp = TIPOEXAMEN.ORDINARIO AndAlso clalificacion_texto = "SD" OrElse _
                    oportunidad_reprobado = 1 AndAlso tipo_examen_kp = TIPOEXAMEN.ORDINARIO AndAlso clalificacion_texto = "NA" Then

                    oportunidad_reprobado_ord_semana = 1

                ElseIf oportunidad_reprobado = 2 AndAlso tipo_examen_kp = tipo_examen_buscar OrElse oportunidad_reprobado = 2 AndAlso tipo_examen_kp = TIPOEXAMEN.ORDINARIO AndAlso clalificacion_texto = "SD" OrElse _
                        oportunidad_reprobado = 2 AndAlso tipo_examen_kp = TIPOEXAMEN.ORDINARIO AndAlso clalificacion_texto = "NA" Then
                    oportunidad_reprobado_ord_semana = 2
                ElseIf oportunidad_reprobado = 1 AndAlso tipo_examen_kp = TIPOEXAMEN.REGU Then
                    oportunidad_reprobado_regu_semana = 1
                ElseIf oportunidad_reprobado = 2 AndAlso tipo_examen_kp = TIPOEXAMEN.REGU Then
                    oportunidad_reprobado_regu_semana = 2
                ElseIf oportunidad_reprobado = 3 AndAlso tipo_examen_kp = TIPOEXAMEN.REGU Then
                    oportunidad_reprobado_regu_semana = 3
                End If
            End If
            int_i += 1
        End While

        'VERIFICAR SI EN EL CICLO Y PERIODO YA REPROBO
        If oportunidad_reprobado_ord_semana = 1 Then
            If oportunidad_reprobado_regu_semana = 0 OrElse oportunidad_reprobado_regu_semana = 1 Then
                Return EDOMATERIA.REP
            ElseIf oportunidad_reprobado_regu_semana = 2 Then
                Return EDOMATERIA.REP
            ElseIf oportunidad_reprobado_regu_semana = 3 Then
                Return EDOMATERIA.REP
            End If
        ElseIf oportunidad_reprobado_ord_semana = 2 Then
            If oportunidad_reprobado_regu_semana = 0 OrElse oportunidad_reprobado_regu_semana = 1 Then
                Return EDOMATERIA.SDE
            ElseIf oportunidad_reprobado_regu_semana = 2 Then
                Return EDOMATERIA.SDE
            ElseIf oportunidad_reprobado_regu_semana = 3 Then
                Return EDOMATERIA.SDE
            End If
        End If

        Return EDOMATERIA.NOC
    End Function

    ''' <summary>
    ''' Scans forward from int_i over the adjacent rows of the same subject and notes the last
    ''' failed ORDINARIO chance (1 or 2) and the last failed REGU chance (1 to 3). The result
    ''' depends only on the ordinary chance: 1 gives REP, 2 gives SDE, and no ordinary failure gives
    ''' NOC even when REGU failures exist. ciclo and periodo come from the last row that matched any
    ''' of the five patterns, which can be a REGU row.
    ''' </summary>
    Private Function Esta_materia_Reprobada(ByVal int_i As Int16, ByVal DT_kardex As DataTable, ByVal str_clave As String, ByRef ciclo As String, ByRef periodo As String) As EDOMATERIA
        Dim oportunidad_reprobado As Int16 = 0
        Dim tipo_examen_kp = TIPOEXAMEN.ORDINARIO

        Dim oportunidad_reprobado_ord_inicio_semana As Int16 = 0
        Dim oportunidad_reprobado_regu_semana As Int16 = 0
        Dim int_reprobado As Int16 = 0
        While int_i < DT_kardex.Rows.Count AndAlso str_clave = DT_kardex.Rows(int_i)("clave_materia")
            If CChar(DT_kardex.Rows(int_i)("estado_materia")) = "R" Then
                oportunidad_reprobado = CShort(DT_kardex.Rows(int_i)("numero_oportunidad"))
                tipo_examen_kp = CShort(DT_kardex.Rows(int_i)("clave_tipo_examen"))
                If oportunidad_reprobado = 1 AndAlso tipo_examen_kp = TIPOEXAMEN.ORDINARIO Then
                    int_reprobado = int_i
                    oportunidad_reprobado_ord_inicio_semana = 1

                ElseIf oportunidad_reprobado = 2 AndAlso tipo_examen_kp = TIPOEXAMEN.ORDINARIO Then
                    int_reprobado = int_i
                    oportunidad_reprobado_ord_inicio_semana = 2
                ElseIf oportunidad_reprobado = 1 AndAlso tipo_examen_kp = TIPOEXAMEN.REGU Then
                    int_reprobado = int_i
                    oportunidad_reprobado_regu_semana = 1
                ElseIf oportunidad_reprobado = 2 AndAlso tipo_examen_kp = TIPOEXAMEN.REGU Then
                    int_reprobado = int_i
                    oportunidad_reprobado_regu_semana = 2
                ElseIf oportunidad_reprobado = 3 AndAlso tipo_examen_kp = TIPOEXAMEN.REGU Then
                    int_reprobado = int_i
                    oportunidad_reprobado_regu_semana = 3
                End If
            End If
            int_i += 1
        End While

        'VERIFICAR SI REPROBO 
        If oportunidad_reprobado_ord_inicio_semana = 1 Then
            If oportunidad_reprobado_regu_semana = 0 OrElse oportunidad_reprobado_regu_semana = 1 Then
                ciclo = CStr(DT_kardex.Rows(int_reprobado)("clave_ciclo_escolar"))
                periodo = CStr(DT_kardex.Rows(int_reprobado)("periodo"))

                Return EDOMATERIA.REP
            ElseIf oportunidad_reprobado_regu_semana = 2 Then
                ciclo = CStr(DT_kardex.Rows(int_reprobado)("clave_ciclo_escolar"))
                periodo = CStr(DT_kardex.Rows(int_reprobado)("periodo"))

                Return EDOMATERIA.REP
            ElseIf oportunidad_reprobado_regu_semana = 3 Then
                ciclo = CStr(DT_kardex.Rows(int_reprobado)("clave_ciclo_escolar"))
                periodo = CStr(DT_kardex.Rows(int_reprobado)("periodo"))

                Return EDOMATERIA.REP
            End If
        ElseIf oportunidad_reprobado_ord_inicio_semana = 2 Then
            If oportunidad_reprobado_regu_semana = 0 OrElse oportunidad_reprobado_regu_semana = 1 Then
                ciclo = CStr(DT_kardex.Rows(int_reprobado)("clave_ciclo_escolar"))
                periodo = CStr(DT_kardex.Rows(int_reprobado)("periodo"))
                Return EDOMATERIA.SDE
            ElseIf oportunidad_reprobado_regu_semana = 2 Then

                ciclo = CStr(DT_kardex.Rows(int_reprobado)("clave_ciclo_escolar"))
                periodo = CStr(DT_kardex.Rows(int_reprobado)("periodo"))

                Return EDOMATERIA.SDE
            ElseIf oportunidad_reprobado_regu_semana = 3 Then
                ciclo = CStr(DT_kardex.Rows(int_reprobado)("clave_ciclo_escolar"))
                periodo = CStr(DT_kardex.Rows(int_reprobado)("periodo"))

                Return EDOMATERIA.SDE
            End If
        End If
        Return EDOMATERIA.NOC
    End Function

    Private Sub Inicia_Cargador()

    End Sub


    ''' <summary>
    ''' Checks the subject's level against the level the student may reach in the enrollment term,
    ''' with special paths by area. The allowed level is twice the years since generacion, minus one
    ''' for S2. With a cycle whose first year is generacion+3, S1 allows 6, and S2, reading the
    ''' second year generacion+4, allows 7. Any other period leaves it at 0. DUI always passes, SS
    ''' goes to Valida_Servicio_Social, a level within range defers to the last-level component, and
    ''' a level above range needs an authorization.
    ''' </summary>
    Private Function Valida_Nivel_PreInscripcion(ByVal ciclo As String, ByVal periodo As String, ByVal generacion As Int32, ByVal nivel_materia As Int32, ByVal materia As String, ByRef mostrar As Boolean, ByVal area As AREAS, ByRef valida_taller_viii As Boolean, _
                                                ByVal fue_revalidada As Boolean, ByRef cadena_autorizada As String, ByVal clave_materia_revalidada As String, ByVal tlp As TableLayoutPanel) As Boolean

        Dim nivel_corresponde As Integer = 0
        If periodo = "S1" Then
            nivel_corresponde = (CInt(ciclo.Substring(0, 4)) - generacion) * 2
        ElseIf periodo = "S2" Then
            nivel_corresponde = (CInt(ciclo.Substring(5, 4)) - generacion) * 2 - 1
        End If


        If area = AREAS.DUI Then
            Return True
        ElseIf area = AREAS.SS Then
            ' Passing here turns off the prerequisite check for this subject by clearing
            ' valida_taller_viii.
            If Valida_Servicio_Social(CShort(nivel_corresponde)) Then
                valida_taller_viii = False
                Return True
            Else
                Return False
            End If
        ElseIf nivel_materia <= nivel_corresponde Then
            'Nueva validación llamada a otro componente
            'Checar si es el ultimo nivel con materia disponible en la carrera
            Dim es_ultimo_nivel As Boolean = False
            Dim clave_materia_validar As String = ""
            If Not fue_revalidada Then
                clave_materia_validar = clave_materia
            Else
                clave_materia_validar = clave_materia_revalidada
            End If

            Dim ERROR_INSCRIBIR As String = ""
            ' Only the Boolean result of Es_Ultimo_Nivel decides. The component receives the
            ' enrollment cycle and period, and the revalidated key when there is one.
            If ULTIMO_NIVEL.Es_Ultimo_Nivel(CShort(nivel_materia), carrera_alumno, clave_materia_validar, clave_unica, CShort(plan_alumno), str_ciclo_inscripcion, str_periodo_inscripcion, Valida_Ultimo_Nivel.UltimoNivel.PROCESO_FINAL_REALIZAR.INSCRIPCION, es_ultimo_nivel, "015", My.Settings.conexion, False, ERROR_INSCRIBIR, CShort(generacion)) = False Then
                Return False
            Else
                Return True
            End If

        Else
            Dim esta_autorizada As Boolean = False
            If fue_revalidada Then
                esta_autorizada = Esta_Materia_Autorizada(clave_materia_revalidada, cadena_autorizada)
            Else
                esta_autorizada = Esta_Materia_Autorizada(clave_materia, cadena_autorizada)
            End If

            ' For a subject in the plan, an authorization lets a level above range pass. Without
            ' one, the message states the allowed level and mostrar is cleared, so the caller adds
            ' no message of its own.
            If Not fue_revalidada Then
                If Not esta_autorizada Then
                    MessageBox.Show("NO es posible inscribir la Materia: " & Busca_Nombre_Materia(materia) & vbNewLine & vbNewLine & "porque solamente puede llevar materias hasta el NIVEL: " & nivel_corresponde.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    mostrar = False
                Else
                    Return True
                End If
            Else
                MessageBox.Show("Tiene una autorización  " & vbNewLine & vbNewLine & cadena_autorizada, "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            tlp.Update()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rules for the SS area, using the plan keys at levels X and IX. At allowed level IX, complete
    ''' credits pass at once; otherwise CORRECTO from the pre-enrollment check passes, MUESTRO_ERROR
    ''' fails, and INCORRECTO falls through to the general rule below. At any allowed level above
    ''' VII, an average above 8 tries the check with 3 and then with 5 before reporting pending
    ''' credits, while a lower average goes straight to 5. Levels VII and below fail.
    ''' </summary>
    Private Function Valida_Servicio_Social(ByVal nivel_corresponde As Int16) As Boolean
        Dim clave_s_social As String
        Dim clave_tallerx As String
        Dim lista_de_errores As New List(Of String)
        clave_tallerx = Busca_Clave_MateriaxNivel(NIVELES.X)
        clave_s_social = Busca_Clave_MateriaxNivel(NIVELES.IX)

        ' Counts of table 4 rows and of obligatory plan rows, both excluding the two keys; they
        ' appear only in message text.
        Dim num_materias_obligatorias_aprobadas_antes_ss As String = Regresa_Numero_Materias_ObligatoriasxAprobadas_Antes_SScocial(clave_tallerx, clave_s_social)
        Dim num_materias_obligatorias_plan_antes_ss As String = Regresa_Numero_Materias_ObligatoriasxPlanEstudio_Antes_SScocial(clave_tallerx, clave_s_social)
        If nivel_corresponde = NIVELES.IX Then
            If Verifica_Creditos_Completos(lista_de_errores, clave_tallerx, clave_s_social) Then
                Return True
            Else
                Select Case Verifica_Materias_Num_Pre_Inscritas(3, clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas_antes_ss, num_materias_obligatorias_plan_antes_ss)
                    Case EDO_MSG_ERROR.CORRECTO
                        'Inscripciones como proceso
                        Return True
                    Case EDO_MSG_ERROR.MUESTRO_ERROR
                        Return False
                    Case EDO_MSG_ERROR.INCORRECTO
                        'Valida si no es mayor el numero de materias pre_inscritas que el numero de materias pendientes
                End Select
            End If
        End If

        If nivel_corresponde > NIVELES.VII Then
            ' The average must be strictly above 8: 8.0 fails and 8.1 passes.
            If Verifica_Promedio(8) Then
                Select Case Verifica_Materias_Num_Pre_Inscritas(3, clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas_antes_ss, num_materias_obligatorias_plan_antes_ss)
                    Case EDO_MSG_ERROR.CORRECTO
                        'Inscripciones como proceso
                        Return True
                    Case EDO_MSG_ERROR.MUESTRO_ERROR
                        Return False
                    Case EDO_MSG_ERROR.INCORRECTO
                        'Verificar que las creditos necesarios
                        Select Case Verifica_Materias_Num_Pre_Inscritas(5, clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas_antes_ss, num_materias_obligatorias_plan_antes_ss)
                            Case EDO_MSG_ERROR.CORRECTO
                                'Inscripciones como proceso
                                Return True
                            Case EDO_MSG_ERROR.MUESTRO_ERROR
                                Return False
                            Case EDO_MSG_ERROR.INCORRECTO
                                Return Muestra_Mensaje_Creditos_Pendientes(clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas_antes_ss, num_materias_obligatorias_plan_antes_ss)
                            Case Else
                                Return False
                        End Select
                End Select
            Else
                Select Case Verifica_Materias_Num_Pre_Inscritas(5, clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas_antes_ss, num_materias_obligatorias_plan_antes_ss)
                    Case EDO_MSG_ERROR.CORRECTO
                        'Inscripciones como proceso
                        Return True
                    Case EDO_MSG_ERROR.MUESTRO_ERROR
                        Return False
                    Case EDO_MSG_ERROR.INCORRECTO
                        Return Muestra_Mensaje_Creditos_Pendientes(clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas_antes_ss, num_materias_obligatorias_plan_antes_ss)
                    Case Else
                        Return False
                End Select
            End If
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Key of the first plan row at the given level. When no row matches, the Integer -1 is
    ''' converted to the String "-1".
    ''' </summary>
    Private Function Busca_Clave_MateriaxNivel(ByVal nivel As Int16) As String
        If DS_datosAlumno.Tables(1) IsNot Nothing AndAlso DS_datosAlumno.Tables(1).Rows.Count > 0 Then
            For indice As Int32 = 0 To DS_datosAlumno.Tables(1).Rows.Count - 1
                If CInt(DS_datosAlumno.Tables(1).Rows(indice)("nivel")) = nivel Then
                    Return CStr(DS_datosAlumno.Tables(1).Rows(indice)("clave_materia"))
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Requires Taller VIII, the level-8 plan subject whose name contains VIII, to be approved in
    ''' the kardex or pre-enrolled. Without it a message is shown and MUESTRO_ERROR is returned;
    ''' with it, the credit comparison decides.
    ''' </summary>
    Private Function Verifica_Materias_Num_Pre_Inscritas(ByVal num_materias_verificar As Int16, ByVal clave_tallerx As String, ByVal clave_s_social As String, ByVal num_materias_obligatorias_aprobadas As String, ByVal num_materias_obligatorias_necesarias As String) As EDO_MSG_ERROR
        'Busca si la materia Taller VIII la esta inscribiendo o la tiene aprobada
        Dim clave_materia_taller As String = Busca_Clave_Materia_Taller_PlanEstudios("8", "VIII")

        Dim tiene_inscrita_taller_viii As Boolean = False
        Dim tiene_aprobada_taller_viii As Boolean = False

        ' Both flags start False, and Verifica_Estado_Materia can only set them to True, so these
        ' initial values matter.
        Verifica_Estado_Materia(clave_materia_taller, "kp", tiene_inscrita_taller_viii, tiene_aprobada_taller_viii)

        If Not tiene_inscrita_taller_viii AndAlso Not tiene_aprobada_taller_viii Then
            MessageBox.Show("Debe tener INSCRITA o APROBADA la Materia: Taller VIII", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return EDO_MSG_ERROR.MUESTRO_ERROR
        ElseIf tiene_inscrita_taller_viii OrElse tiene_aprobada_taller_viii Then
            'Verificar cual materia hay que verificar para su inscripcion 
            Return Verifica_Creditos_Pendientes_con_Pre_Inscritas(CShort(num_materias_verificar - 1), clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas, num_materias_obligatorias_necesarias)
        Else
            Return Verifica_Creditos_Pendientes_con_Pre_Inscritas(num_materias_verificar, clave_tallerx, clave_s_social, num_materias_obligatorias_aprobadas, num_materias_obligatorias_necesarias)
        End If
    End Function

    ''' <summary>
    ''' checar_caso "k" checks only approval in the kardex, and "kp" also checks pre-enrollment; any
    ''' other value checks nothing. The flags are only ever set to True, so the caller must start
    ''' them at False.
    ''' </summary>
    Private Sub Verifica_Estado_Materia(ByVal clave_materia As String, ByVal checar_caso As String, ByRef pre_inscrita As Boolean, ByRef pasada As Boolean)
        If checar_caso = "kp" OrElse checar_caso = "k" Then
            If Not DT_kardex Is Nothing Then
                For indice As Int16 = 0 To DT_kardex.Rows.Count - 1
                    ' Compares with the Char literal A and visits every row, with no early exit.
                    If DT_kardex.Rows(indice)("clave_materia") = clave_materia AndAlso DT_kardex.Rows(indice)("estado_materia") = "A"c Then
                        pasada = True
                    End If
                Next
            End If
        End If
        If checar_caso = "kp" Then
            If Not list_mat_preinscritas Is Nothing Then
                For Each mat_pre_inscrita As MAT_PRE_INSCRITAS In list_mat_preinscritas
                    If mat_pre_inscrita.Regresa_clave_materia = clave_materia Then
                        pre_inscrita = True
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Compares credits with what remains required once the credits of the level-X and level-IX
    ''' subjects are taken off. Approved credits come from tables 4 and 5, required totals from row
    ''' 0 of table 3, and pre-enrolled credits from list_mat_preinscritas by type. Example: a total
    ''' need of 300 and an obligatory need of 240, with 10 and 12 credits for those two subjects,
    ''' become needs of 278 and 218.
    ''' </summary>
    Private Function Verifica_Creditos_Pendientes_con_Pre_Inscritas(ByVal num_materias_verificar As Int16, ByVal clave_tallerx As String, ByVal clave_s_social As String, ByVal num_materia_obligatorias_aprobadas As String, ByVal num_materias_obligatorias_necesarias As String) As EDO_MSG_ERROR
        'Necesito quitarle los creditos del S Social y Taller VIII
        Dim creditos_obligatorios_aprobados As Short = 0
        Dim creditos_optativos_aprobados As Short = 0
        Dim creditos_normales_alumno As Short = 0
        Dim creditos_obligatorios_alumno As Short = 0
        Dim creditos_optativos_alumnos As Short = 0

        Dim creditos_obligatorios_pre_inscritos As Int16 = 0
        Dim creditos_pre_inscritos_optativos As Int16 = 0


        ' Approved credits are read only when table 2 has rows; otherwise both stay 0.
        If DS_datosAlumno.Tables(2) IsNot Nothing AndAlso DS_datosAlumno.Tables(2).Rows.Count > 0 Then
            creditos_optativos_aprobados = Regresa_Creditos_OptativosCursados()
            creditos_obligatorios_aprobados = Regresa_Creditos_ObligatoriosCursados(clave_tallerx, clave_s_social)
        End If

        If DS_datosAlumno.Tables(3) IsNot Nothing AndAlso DS_datosAlumno.Tables(3).Rows.Count > 0 Then
            creditos_normales_alumno = DS_datosAlumno.Tables(3).Rows(0)("TotalCreditos")
            creditos_obligatorios_alumno = DS_datosAlumno.Tables(3).Rows(0)("CreditosObligatorios")
            creditos_optativos_alumnos = DS_datosAlumno.Tables(3).Rows(0)("CreditosOptativosCursar")
        End If

        creditos_normales_alumno = creditos_normales_alumno - Busca_Creditos_Materia(clave_tallerx) - Busca_Creditos_Materia(clave_s_social)
        creditos_obligatorios_alumno = creditos_obligatorios_alumno - Busca_Creditos_Materia(clave_tallerx) - Busca_Creditos_Materia(clave_s_social)

        creditos_obligatorios_pre_inscritos = Busca_Regresa_Creditos_Pre_Inscritos(TIPOMATERIA.OBLIGATORIA)
        creditos_pre_inscritos_optativos = Busca_Regresa_Creditos_Pre_Inscritos(TIPOMATERIA.OPTATIVA)

        Dim num_materias_preinscritas As Int16 = 0
        If Not list_mat_preinscritas Is Nothing Then
            num_materias_preinscritas = list_mat_preinscritas.Count
        End If
        ' More than four pre-enrolled subjects are refused here with MUESTRO_ERROR, before the
        ' credit test runs.
        If num_materias_preinscritas > 4 Then
            MessageBox.Show("NO es permitido Inscribir mas de 5 Materias incluido SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return EDO_MSG_ERROR.MUESTRO_ERROR
        End If

        ' Example with needs of 278 and 218: 200 obligatory credits approved plus 20 pre-enrolled
        ' gives 220, which reaches 218; adding 50 optional approved and 10 optional pre-enrolled
        ' gives 280, which reaches 278, so the result is CORRECTO. Otherwise no pre-enrolled
        ' subjects means a detailed message and MUESTRO_ERROR, while some pre-enrolled subjects
        ' give INCORRECTO so the caller tries its next rule.
        If creditos_obligatorios_aprobados + creditos_obligatorios_pre_inscritos >= creditos_obligatorios_alumno AndAlso creditos_obligatorios_aprobados + creditos_optativos_aprobados + creditos_obligatorios_pre_inscritos + creditos_pre_inscritos_optativos >= creditos_normales_alumno Then
            Return EDO_MSG_ERROR.CORRECTO
        ElseIf num_materias_preinscritas = 0 Then
            MessageBox.Show("Cuando NO se tienen completos los créditos para necesarios para Inscribir SERVICIO SOCIAL," & vbNewLine & vbNewLine & "es necesario Inscribir Materias para alcanzar los créditos necesarios." & vbNewLine & vbNewLine & vbNewLine & "Tiene : " & creditos_obligatorios_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios_alumno.ToString & " que son necesarios" & vbNewLine & vbNewLine & "Tiene : " & creditos_optativos_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_optativos_alumnos.ToString & " que son necesarios." & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materia_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias.", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return EDO_MSG_ERROR.MUESTRO_ERROR
        Else
            'Verificar que son las materias pendientes que debe llevar
            Return EDO_MSG_ERROR.INCORRECTO
        End If
    End Function

    ''' <summary>
    ''' Credits of the first list_materias entry with the key, or 0 when absent. list_materias must
    ''' not be Nothing, because the For Each reads it directly.
    ''' </summary>
    Private Function Busca_Creditos_Materia(ByVal clave_materia As String) As Int16
        For Each materia_ As MATERIAS In list_materias
            If materia_.clave_materia = clave_materia Then
                Return materia_.creditos
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Sums the credits of pre-enrolled subjects whose type code equals tipo_materia. creditos is
    ''' reset on every pass because Regresa_Tipo_Materia leaves it untouched for an unknown key,
    ''' which would otherwise carry the previous subject's credits forward.
    ''' </summary>
    Private Function Busca_Regresa_Creditos_Pre_Inscritos(ByVal tipo_materia As Int16) As Int16
        Dim mat_pre_ins As MAT_PRE_INSCRITAS
        Dim creditos As Int16 = 0
        Dim tipo_mat As Int16 = 0
        Dim total_creditos As Int16 = 0
        If Not list_mat_preinscritas Is Nothing Then
            For Each mat_pre_ins In list_mat_preinscritas
                tipo_mat = Regresa_Tipo_Materia(mat_pre_ins.Regresa_clave_materia, creditos)
                If tipo_mat = tipo_materia Then
                    total_creditos += creditos
                End If
                creditos = 0
            Next
        End If
        Return total_creditos
    End Function

    ''' <summary>
    ''' Type of the first list_materias entry with the key, with its credits returned through
    ''' creditos. An unknown key returns 0 converted to String and leaves creditos unchanged.
    ''' </summary>
    Private Function Regresa_Tipo_Materia(ByVal clave_materia As String, ByRef creditos As Int16) As String
        For Each materia_ As MATERIAS In list_materias
            If materia_.clave_materia = clave_materia Then
                creditos = materia_.creditos
                Return materia_.tipo_materia
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Sums the creditos column over every row of table 5; a missing or empty table gives 0.
    ''' </summary>
    Private Function Regresa_Creditos_OptativosCursados() As Int16
        Dim creditos As Int16 = 0
        If DS_datosAlumno.Tables(5) IsNot Nothing AndAlso DS_datosAlumno.Tables(5).Rows.Count > 0 Then
            For indice As Int16 = 0 To DS_datosAlumno.Tables(5).Rows.Count - 1
                creditos += CInt(DS_datosAlumno.Tables(5).Rows(indice)("creditos"))
            Next
        End If
        Return creditos
    End Function

    ''' <summary>
    ''' Key of the first plan row at level nivel_taller whose nombre contains the materia text, such
    ''' as level 8 and VIII; the String "-1" when no row matches.
    ''' </summary>
    Private Function Busca_Clave_Materia_Taller_PlanEstudios(ByVal nivel_taller As String, ByVal materia As String) As String
        If DS_datosAlumno.Tables(1) IsNot Nothing AndAlso DS_datosAlumno.Tables(1).Rows.Count > 0 Then
            For indice As Int32 = 0 To DS_datosAlumno.Tables(1).Rows.Count - 1
                If DS_datosAlumno.Tables(1).Rows(indice)("nivel") = CInt(nivel_taller) AndAlso CStr(DS_datosAlumno.Tables(1).Rows(indice)("nombre")).Contains(materia) Then
                    Return CStr(DS_datosAlumno.Tables(1).Rows(indice)("clave_materia"))
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Sums creditos from table 4, leaving out rows whose key is either of the two given keys.
    ''' </summary>
    Private Function Regresa_Creditos_ObligatoriosCursados(ByVal clave_tallerx As String, ByVal clave_s_social As String) As Int16
        Dim creditos As Int16 = 0
        If DS_datosAlumno.Tables(4) IsNot Nothing AndAlso DS_datosAlumno.Tables(4).Rows.Count > 0 Then
            For indice As Int16 = 0 To DS_datosAlumno.Tables(4).Rows.Count - 1
                If DS_datosAlumno.Tables(4).Rows(indice)("clave_materia") <> clave_tallerx AndAlso DS_datosAlumno.Tables(4).Rows(indice)("clave_materia") <> clave_s_social Then
                    creditos += CInt(DS_datosAlumno.Tables(4).Rows(indice)("creditos"))
                End If
            Next
        End If
        Return creditos
    End Function

    ''' <summary>
    ''' Recomputes the credit figures of Verifica_Creditos_Pendientes_con_Pre_Inscritas and returns
    ''' True when both needs are met. Otherwise it reports what is missing and returns False. With
    ''' pre-enrolled subjects, Muestra_Mensaje_Creditos shows approved plus pre-enrolled sums;
    ''' without them, a message lists approved against needed credits. Here the refusal for too many
    ''' subjects starts at six pre-enrolled subjects.
    ''' </summary>
    Private Function Muestra_Mensaje_Creditos_Pendientes(ByVal clave_tallerx As String, ByVal clave_s_social As String, ByVal num_materias_obligatorias_aprobadas As String, ByVal num_materias_obligatorias_necesarias As String) As Boolean
        Dim creditos_obligatorios_aprobados As Short = 0
        Dim creditos_optativos_aprobados As Short = 0
        Dim creditos_normales_alumno As Short = 0
        Dim creditos_obligatorios_alumno As Short = 0
        Dim creditos_optativos_alumnos As Short = 0

        Dim creditos_obligatorios_pre_inscritos As Int16 = 0
        Dim creditos_pre_inscritos_optativos As Int16 = 0


        If DS_datosAlumno.Tables(2) IsNot Nothing AndAlso DS_datosAlumno.Tables(2).Rows.Count > 0 Then
            creditos_optativos_aprobados = Regresa_Creditos_OptativosCursados()
            creditos_obligatorios_aprobados = Regresa_Creditos_ObligatoriosCursados(clave_tallerx, clave_s_social)
        End If

        If DS_datosAlumno.Tables(3) IsNot Nothing AndAlso DS_datosAlumno.Tables(3).Rows.Count > 0 Then
            creditos_normales_alumno = DS_datosAlumno.Tables(3).Rows(0)("TotalCreditos")
            creditos_obligatorios_alumno = DS_datosAlumno.Tables(3).Rows(0)("CreditosObligatorios")
            creditos_optativos_alumnos = DS_datosAlumno.Tables(3).Rows(0)("CreditosOptativosCursar")
        End If

        creditos_normales_alumno = creditos_normales_alumno - Busca_Creditos_Materia(clave_tallerx) - Busca_Creditos_Materia(clave_s_social)
        creditos_obligatorios_alumno = creditos_obligatorios_alumno - Busca_Creditos_Materia(clave_tallerx) - Busca_Creditos_Materia(clave_s_social)

        creditos_obligatorios_pre_inscritos = Busca_Regresa_Creditos_Pre_Inscritos(TIPOMATERIA.OBLIGATORIA)
        creditos_pre_inscritos_optativos = Busca_Regresa_Creditos_Pre_Inscritos(TIPOMATERIA.OPTATIVA)

        Dim num_materias_preinscritas As Int16 = 0
        If Not list_mat_preinscritas Is Nothing Then
            num_materias_preinscritas = list_mat_preinscritas.Count
        End If
        If num_materias_preinscritas > 5 Then
            MessageBox.Show("NO es permitido Inscribir mas de 5 Materias al llevar SERVICIO SOCIAL")
            Return False
        End If

        If creditos_obligatorios_aprobados + creditos_obligatorios_pre_inscritos >= creditos_obligatorios_alumno AndAlso creditos_obligatorios_aprobados + creditos_optativos_aprobados + creditos_obligatorios_pre_inscritos + creditos_pre_inscritos_optativos >= creditos_normales_alumno Then
            Return True
        Else
            Dim pendientes_obligatorios As Boolean = False
            Dim pendientes_optativos As Boolean = False
            ' The pending flags compare approved credits only, without the pre-enrolled ones.
            If creditos_optativos_aprobados < creditos_optativos_alumnos Then
                pendientes_optativos = True
            End If
            If creditos_obligatorios_aprobados < creditos_obligatorios_alumno Then
                pendientes_obligatorios = True
            End If
            If pendientes_optativos OrElse pendientes_obligatorios Then
                If pendientes_optativos AndAlso pendientes_obligatorios Then
                    If num_materias_preinscritas > 0 Then
                        Muestra_Mensaje_Creditos(creditos_obligatorios_pre_inscritos, creditos_pre_inscritos_optativos, creditos_obligatorios_aprobados, creditos_obligatorios_alumno, creditos_optativos_aprobados, creditos_optativos_alumnos, num_materias_obligatorias_aprobadas, num_materias_obligatorias_necesarias)

                    Else
                        MessageBox.Show("Tiene : " & creditos_optativos_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_optativos_alumnos.ToString & " que son necesarios" & vbNewLine & vbNewLine & "Tiene : " & creditos_obligatorios_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios_alumno.ToString & " que son necesarios" & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materias_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias." & vbNewLine & vbNewLine & vbNewLine & "NOTA: Puede Inscribir hasta 5 materias incluyendo Taller VIII y volver a intentar Inscribir SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                ElseIf pendientes_obligatorios Then
                    If num_materias_preinscritas > 0 Then
                        Muestra_Mensaje_Creditos(creditos_obligatorios_pre_inscritos, creditos_pre_inscritos_optativos, creditos_obligatorios_aprobados, creditos_obligatorios_alumno, creditos_optativos_aprobados, creditos_optativos_alumnos, num_materias_obligatorias_aprobadas, num_materias_obligatorias_necesarias)

                    Else
                        MessageBox.Show("Tiene : " & creditos_obligatorios_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios_alumno.ToString & " que son necesarios" & vbNewLine & vbNewLine & "Tiene : " & creditos_optativos_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_optativos_alumnos.ToString & " que son necesarios" & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materias_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias." & vbNewLine & vbNewLine & vbNewLine & "NOTA: Puede Inscribir hasta 5 materias incluyendo Taller VIII y volver a intentar Inscribir SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                ElseIf pendientes_optativos Then
                    If num_materias_preinscritas > 0 Then
                        Muestra_Mensaje_Creditos(creditos_obligatorios_pre_inscritos, creditos_pre_inscritos_optativos, creditos_obligatorios_aprobados, creditos_obligatorios_alumno, creditos_optativos_aprobados, creditos_optativos_alumnos, num_materias_obligatorias_aprobadas, num_materias_obligatorias_necesarias)
                    Else
                        MessageBox.Show("Tiene : " & creditos_obligatorios_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios_alumno.ToString & " que son necesarios" & vbNewLine & vbNewLine & "Tiene : " & creditos_optativos_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_optativos_alumnos.ToString & " que son necesarios" & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materias_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias." & vbNewLine & vbNewLine & vbNewLine & "NOTA: Puede Inscribir hasta 5 materias incluyendo Taller VIII y volver a intentar Inscribir SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' When any pre-enrolled credits exist, shows approved plus pre-enrolled sums for both credit
    ''' kinds; otherwise shows approved credits against needed ones. The three first branches show
    ''' the same figures.
    ''' </summary>
    Private Sub Muestra_Mensaje_Creditos(ByVal creditos_obligatorios_pre As Int16, ByVal creditos_optativos_pre As Int16, ByVal creditos_aprobados As Int16, ByVal creditos_obligatorios As Int16, ByVal creditos_op_aprobados As Int16, ByVal creditos_op_obligatorios As Int16, ByVal num_materias_obligatorias_aprobadas As String, ByVal num_materias_obligatorias_necesarias As String)
        If creditos_obligatorios_pre > 0 OrElse creditos_optativos_pre > 0 Then
            If creditos_obligatorios_pre > 0 AndAlso creditos_optativos_pre > 0 Then
                MessageBox.Show("Créditos Obligatorios.-" & vbNewLine & "                        Aprobados: " & creditos_aprobados.ToString & "  y   Inscritos: " & creditos_obligatorios_pre.ToString & "  =  " & CShort(creditos_aprobados + creditos_obligatorios_pre).ToString & vbNewLine & "                        Necesarios: " & creditos_obligatorios.ToString & vbNewLine & vbNewLine & "Créditos Optativos.-" & vbNewLine & "                        Aprobados: " & creditos_op_aprobados.ToString & "  y  Inscritos: " & creditos_optativos_pre.ToString & "   =  " & CShort(creditos_op_aprobados + creditos_optativos_pre).ToString & vbNewLine & "                        Necesarios: " & creditos_op_obligatorios.ToString & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materias_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias." & vbNewLine & vbNewLine & vbNewLine & "NOTA: Puede Inscribir hasta 5 materias incluyendo Taller VIII y volver a intentar Inscribir SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf creditos_obligatorios_pre > 0 Then
                MessageBox.Show("Créditos Obligatorios.-" & vbNewLine & "                        Aprobados: " & creditos_aprobados.ToString & "  y  Inscritos: " & creditos_obligatorios_pre.ToString & "   =  " & CShort(creditos_aprobados + creditos_obligatorios_pre).ToString & vbNewLine & "                        Necesarios: " & creditos_obligatorios.ToString & vbNewLine & vbNewLine & "Créditos Optativos.-" & vbNewLine & "                        Aprobados: " & creditos_op_aprobados.ToString & "  y  Inscritos: " & creditos_optativos_pre.ToString & "   =  " & CShort(creditos_op_aprobados + creditos_optativos_pre).ToString & vbNewLine & "                        Necesarios: " & creditos_op_obligatorios.ToString & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materias_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias." & vbNewLine & vbNewLine & vbNewLine & "NOTA: Puede Inscribir hasta 5 materias incluyendo Taller VIII y volver a intentar Inscribir SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf creditos_optativos_pre > 0 Then
                MessageBox.Show("Créditos Obligatorios.-" & vbNewLine & "                        Aprobados: " & creditos_aprobados.ToString & "  y  Inscritos: " & creditos_obligatorios_pre.ToString & "   =  " & CShort(creditos_aprobados + creditos_obligatorios_pre).ToString & vbNewLine & "                        Necesarios: " & creditos_obligatorios.ToString & vbNewLine & vbNewLine & "Créditos Optativos.-" & vbNewLine & "                      Aprobados: " & creditos_op_aprobados.ToString & "  y  Inscritos: " & creditos_optativos_pre.ToString & "   =  " & CShort(creditos_op_aprobados + creditos_optativos_pre).ToString & vbNewLine & "                      Necesarios: " & creditos_op_obligatorios.ToString & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materias_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias." & vbNewLine & vbNewLine & vbNewLine & "NOTA: Puede Inscribir hasta 5 materias incluyendo Taller VIII y volver a intentar Inscribir SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            MessageBox.Show("Tiene : " & creditos_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios.ToString & " que son necesarios" & vbNewLine & vbNewLine & "Tiene : " & creditos_op_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_op_obligatorios.ToString & " que son necesarios" & vbNewLine & vbNewLine & vbNewLine & "Por lo tanto tiene: " & num_materias_obligatorias_aprobadas & " Materias Obligatorias Aprobadas de: " & num_materias_obligatorias_necesarias & " que son necesarias." & vbNewLine & vbNewLine & vbNewLine & "NOTA: Puede Inscribir hasta 5 materias incluyendo Taller VIII y volver a intentar Inscribir SERVICIO SOCIAL", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub
    ''' <summary>
    ''' Reads promedio from row 0 of table 2; a missing or empty table gives False.
    ''' </summary>
    Private Function Verifica_Promedio(ByVal calif_comparar As Double) As Boolean
        If DS_datosAlumno.Tables(2) IsNot Nothing AndAlso DS_datosAlumno.Tables(2).Rows.Count > 0 Then
            If DS_datosAlumno.Tables(2).Rows(0)("promedio") > calif_comparar Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Counts the rows of table 4 other than the two excluded keys; the count is used only in
    ''' message text.
    ''' </summary>
    Private Function Regresa_Numero_Materias_ObligatoriasxAprobadas_Antes_SScocial(ByVal clave_tallerx As String, ByVal clave_s_social As String) As Int16
        Dim num_materias As Int16 = 0
        If DS_datosAlumno.Tables(4) IsNot Nothing AndAlso DS_datosAlumno.Tables(4).Rows.Count > 0 Then
            For indice As Int16 = 0 To DS_datosAlumno.Tables(4).Rows.Count - 1
                If DS_datosAlumno.Tables(4).Rows(indice)("clave_materia") <> clave_tallerx AndAlso DS_datosAlumno.Tables(4).Rows(indice)("clave_materia") <> clave_s_social Then
                    num_materias += 1
                End If
            Next
        End If
        Return num_materias
    End Function
    ''' <summary>
    ''' Counts the plan rows whose clave_tipo is OBLIGATORIA, excluding the two keys.
    ''' </summary>
    Private Function Regresa_Numero_Materias_ObligatoriasxPlanEstudio_Antes_SScocial(ByVal clave_tallerx As String, ByVal clave_s_social As String) As Int16
        Dim num_materias As Int16 = 0
        If DS_datosAlumno.Tables(1) IsNot Nothing AndAlso DS_datosAlumno.Tables(1).Rows.Count > 0 Then
            For indice As Int16 = 0 To DS_datosAlumno.Tables(1).Rows.Count - 1
                If DS_datosAlumno.Tables(1).Rows(indice)("clave_materia") <> clave_tallerx AndAlso DS_datosAlumno.Tables(1).Rows(indice)("clave_materia") <> clave_s_social AndAlso DS_datosAlumno.Tables(1).Rows(indice)("clave_tipo") = TIPOMATERIA.OBLIGATORIA Then
                    num_materias += 1
                End If
            Next
        End If
        Return num_materias
    End Function

    ''' <summary>
    ''' Checks approved credits alone, without pre-enrolled ones, against the total need reduced by
    ''' the two subjects' credits, and returns True when approved obligatory plus optional credits
    ''' reach it. On failure it adds one text to lista_errores describing which kind falls short.
    ''' Unlike the other credit functions, it reads tables 4 and 5 whatever table 2 holds.
    ''' </summary>
    Private Function Verifica_Creditos_Completos(ByRef lista_errores As List(Of String), ByVal clave_tallerx As String, ByVal clave_s_social As String) As Boolean
        'Necesito quitarle los creditos del S Social y Taller VIII
        Dim creditos_obligatorios_aprobados As Short = 0
        Dim creditos_optativos_aprobados As Short = 0
        Dim creditos_normales_alumno As Short = 0
        Dim creditos_obligatorios_alumno As Short = 0
        Dim creditos_optativos_alumnos As Short = 0


        creditos_optativos_aprobados = Regresa_Creditos_OptativosCursados()
        creditos_obligatorios_aprobados = Regresa_Creditos_ObligatoriosCursados(clave_tallerx, clave_s_social)

        If DS_datosAlumno.Tables(3) IsNot Nothing AndAlso DS_datosAlumno.Tables(3).Rows.Count > 0 Then
            creditos_normales_alumno = DS_datosAlumno.Tables(3).Rows(0)("TotalCreditos")
            creditos_obligatorios_alumno = DS_datosAlumno.Tables(3).Rows(0)("CreditosObligatorios")
            creditos_optativos_alumnos = DS_datosAlumno.Tables(3).Rows(0)("CreditosOptativosCursar")
        End If

        creditos_normales_alumno = creditos_normales_alumno - Busca_Creditos_Materia(clave_tallerx) - Busca_Creditos_Materia(clave_s_social)
        creditos_obligatorios_alumno = creditos_obligatorios_alumno - Busca_Creditos_Materia(clave_tallerx) - Busca_Creditos_Materia(clave_s_social)

        If creditos_obligatorios_aprobados + creditos_optativos_aprobados >= creditos_normales_alumno Then
            Return True
        Else
            Dim pendientes_obligatorios As Boolean = False
            Dim pendientes_optativos As Boolean = False
            If creditos_optativos_aprobados < creditos_optativos_alumnos Then
                pendientes_optativos = True
            End If
            If creditos_obligatorios_aprobados < creditos_obligatorios_alumno Then
                pendientes_obligatorios = True
            End If
            If pendientes_optativos OrElse pendientes_obligatorios Then
                If pendientes_optativos AndAlso pendientes_obligatorios Then
                    lista_errores.Add("Tiene : " & creditos_obligatorios_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios_alumno.ToString & " que son necesarios" & vbNewLine & vbNewLine & "Tiene : " & creditos_optativos_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_optativos_alumnos.ToString & " que son necesarios")
                ElseIf pendientes_optativos Then
                    lista_errores.Add("Tiene : " & creditos_obligatorios_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios_alumno.ToString & ". " & vbNewLine & vbNewLine & "Tiene : " & creditos_optativos_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_optativos_alumnos.ToString & " que son necesarios")
                ElseIf pendientes_obligatorios Then
                    lista_errores.Add("Tiene : " & creditos_obligatorios_aprobados.ToString & " créditos OBLIGATORIOS aprobados, de: " & creditos_obligatorios_alumno.ToString & " que son necesarios" & vbNewLine & vbNewLine & "Tiene : " & creditos_optativos_aprobados.ToString & " créditos OPTATIVOS aprobados, de: " & creditos_optativos_alumnos.ToString & ". ")
                End If
            End If

            Return False
        End If


    End Function

    ''' <summary>
    ''' Runs the cut check first with the instance's subject key; a failure returns False and leaves
    ''' list_matrequisito_faltantes untouched. When valida_taller_viii is False, that check is the
    ''' whole test. Otherwise each prerequisite entry whose mAcursar is clave_materia and whose
    ''' mrequisito has no approved kardex row becomes a missing entry. Its text is the NOC reason,
    ''' "porque FALTA la materia requisito:", followed by the name, and any missing entry gives
    ''' False.
    ''' </summary>
    Private Function Valida_Requistos_Materia(ByVal list_matrequisito As ArrayList, ByVal clave_materia As String, ByRef list_matrequisito_faltantes As ArrayList, ByVal valida_taller_viii As Boolean) As Boolean

        Dim materia_requisitos As MAT_REQUISITO
        Dim mat_requisito_2 As MAT_REQUISITO
        Dim error_corte As String = ""
        Dim valor_corte As Int16 = 0

        If Not VERIFICAR_CORTE.Verifica_Corte(modalidad_inscripcion, CShort(plan_alumno), carrera_alumno, CShort(nivel), clave_unica, Me.clave_materia, False, False, error_corte, valor_corte) Then
            Return False
        End If
        'Servicio social 
        If valida_taller_viii Then
            ' The field is tested but the parameter is iterated; the caller passes the field
            ' itself, so both are the same list.
            If Not Me.list_matrequisito Is Nothing Then
                list_matrequisito_faltantes = New ArrayList
                For Each materia_requisitos In list_matrequisito
                    If CStr(materia_requisitos.mAcursar) = clave_materia Then
                        ' Only an approved kardex row for the prerequisite counts here; the states
                        ' written by Muestra_Boton_Pantalla are not consulted.
                        If Not Esta_Pasada_Materia_Kardex(CStr(materia_requisitos.mrequisito), DT_kardex) Then
                            mat_requisito_2 = New MAT_REQUISITO(materia_requisitos.mrequisito, clave_materia, materia_requisitos.nivel_requisito, EDOMATERIA.NOC, Regresa_Mensaje_Estado_Materia(EDOMATERIA.NOC) & Busca_Nombre_Materia(materia_requisitos.mrequisito))

                            list_matrequisito_faltantes.Add(mat_requisito_2)
                        End If
                    End If
                Next
                If Not list_matrequisito_faltantes Is Nothing Then
                    If list_matrequisito_faltantes.Count > 0 Then
                        'MUESTRA LISTA DE MATERIAS PENDIENTES
                        Return False
                    End If
                End If
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Maps a state to the reason text placed before a prerequisite's name. PRE, NOB, NOP and PCU
    ''' share the not-taken text, and NOC or any other unlisted state falls to the missing text.
    ''' </summary>
    Private Function Regresa_Mensaje_Estado_Materia(ByVal edo_requisito As EDOMATERIA) As String
        Select Case edo_requisito
            Case EDOMATERIA.SDE
                Return "porque esta CURSANDO la materia requisito:    "
            Case EDOMATERIA.CUR
                Return "porque esta INSCRITA la materia requisito:    "
            Case EDOMATERIA.RC1
                Return "porque esta CURSANDO la materia requisito:    "
            Case EDOMATERIA.RC2
                Return "porque esta tiene REPROBADA 2 VECES la materia requisito:    "
            Case EDOMATERIA.REP
                Return "porque esta tiene REPROBADA la materia requisito:    "
            Case EDOMATERIA.PRE, EDOMATERIA.NOB, EDOMATERIA.NOP, EDOMATERIA.PCU
                Return "porque NO HA CURSADO la materia requisito:    "
            Case Else
                Return "porque FALTA la materia requisito:    "
        End Select
    End Function

    ''' <summary>
    ''' Name of the first list_materias entry with the key; an empty string when the key is absent
    ''' or the list is Nothing.
    ''' </summary>
    Private Function Busca_Nombre_Materia(ByVal clave_materia As String) As String
        If Not list_materias Is Nothing Then
            For Each materia_ As MATERIAS In Me.list_materias
                If materia_.clave_materia = clave_materia Then
                    Return materia_.nombre
                End If
            Next
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Decides whether the subject is in the student's plan. A non-empty DT_MateriaenPlan gives
    ''' SI_ESTA. Otherwise SE_REVALIDA needs either a MATREVAL revalidation accepted by
    ''' Consulta_MateriasxPlanEstudio_TE, or a matching authorization from
    ''' Valida_Materias_Autorizacion, which may also set clave_materia_revalidada. If both fail it
    ''' shows that the key is not in the plan and returns NO_ESTA. The lookups use the field
    ''' Me.clave_materia.
    ''' </summary>
    Private Function Esta_Materia_PlanEstudios(ByVal DT_MateriaenPlan As DataTable, ByVal clave_materia As String, ByRef clave_materia_revalidada As String, ByVal carrera_alumno As String, ByVal plan_alumno As String, ByRef clave_tipo As Int16, _
                                               ByRef mostrar_mensaje As Boolean, ByVal tlp As TableLayoutPanel, ByVal generacion As Int16) As MATERIA_PLAN
        If Not DT_MateriaenPlan Is Nothing AndAlso DT_MateriaenPlan.Rows.Count > 0 Then
            clave_tipo = CShort(DT_MateriaenPlan.Rows(0)("clave_tipo"))
            Return MATERIA_PLAN.SI_ESTA
        Else
            If Busca_Materia_Revalidada(Me.clave_materia, clave_materia_revalidada) Then
                If C_SQL.Consulta_MateriasxPlanEstudio_TE(clave_materia_revalidada, plan_alumno, carrera_alumno, clave_tipo, SqlConnection) Then
                    Return MATERIA_PLAN.SE_REVALIDA
                Else
                    If Valida_Materias_Autorizacion(clave_unica, str_ciclo_inscripcion, str_periodo_inscripcion, Me.clave_materia, clave_materia_revalidada, CShort(plan_alumno), carrera_alumno, generacion) Then
                        Return MATERIA_PLAN.SE_REVALIDA

                    Else
                        MessageBox.Show("NO es posible Inscribirla, la clave de la Materia no EXISTE en tu Plan de Estudios", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        mostrar_mensaje = False
                        tlp.Update()
                        Return MATERIA_PLAN.NO_ESTA
                    End If
                End If
            Else
                If Valida_Materias_Autorizacion(clave_unica, str_ciclo_inscripcion, str_periodo_inscripcion, Me.clave_materia, clave_materia_revalidada, CShort(plan_alumno), carrera_alumno, generacion) Then
                    Return MATERIA_PLAN.SE_REVALIDA

                Else
                    MessageBox.Show("NO es posible Inscribirla, la clave de la Materia no EXISTE en tu Plan de Estudios", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    mostrar_mensaje = False
                    tlp.Update()
                    Return MATERIA_PLAN.NO_ESTA
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' A two-step lookup in DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL). It finds the row
    ''' for clave_materia, then requires that row's clave_materia_revalidada to appear as a
    ''' clave_materia in the same table. That second key is the one returned.
    ''' </summary>
    Private Function Busca_Materia_Revalidada(ByVal clave_materia As String, ByRef clave_materia_revalidada As String) As Boolean
        ' When no second row matches, the outer loop goes on to later rows with the same
        ' clave_materia.
        If Not DS_DatosInscripcion Is Nothing AndAlso Not DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL) Is Nothing Then
            For indice As Int16 = 0 To DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL).Rows.Count - 1
                If DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL).Rows(indice)("clave_materia") = clave_materia Then
                    'busca si tiene su clave_materia_revalidada lo revalida
                    For indice_2 As Int16 = 0 To DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL).Rows.Count - 1
                        If DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL).Rows(indice_2)("clave_materia") = DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL).Rows(indice)("clave_materia_revalidada") Then
                            clave_materia_revalidada = CStr(DS_DatosInscripcion.Tables(TABLAS_INSCRIP.MATREVAL).Rows(indice_2)("clave_materia"))
                            Return True
                        End If
                    Next

                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when any kardex row for the key has estado_materia A; a Nothing table gives False.
    ''' </summary>
    Private Function Esta_Pasada_Materia_Kardex(ByVal clave_materia As String, ByVal DT_Kardex As DataTable) As Boolean
        If Not DT_Kardex Is Nothing Then
            For indice As Int16 = 0 To DT_Kardex.Rows.Count - 1
                If DT_Kardex.Rows(indice)("clave_materia") = clave_materia AndAlso CStr(DT_Kardex.Rows(indice)("estado_materia")) = "A" Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when the subject is in the plan or revalidated, is not already approved,
    ''' and has no current enrollment row. An existing enrollment always gives False after asking
    ''' the user; the answer goes back in eliminar_inscripcion, actualizar_inscripcion or
    ''' presiono_no_eliminar.
    ''' </summary>
    Private Function Valida_Materia_PlanEstudios(ByVal DT_MateriaenPlan As DataTable, ByVal clave_materia As String, ByVal carrera_alumno As String, ByVal plan_alumno As Int16, ByRef clave_tipo As Int16, ByVal DT_DatosMatInscrita As DataTable, ByVal DT_kardex As DataTable, ByRef clave_materia_revalidada As String, _
                                                 ByRef fue_revalidada As Boolean, ByRef mostrar_mensaje As Boolean, ByRef actualizar_inscripcion As Boolean, ByRef gpo_ins As String, ByVal gpo_new As String, ByRef eliminar_inscripcion As Boolean, ByVal tlp As TableLayoutPanel, ByRef presiono_no_eliminar As Boolean, ByVal generacion As Int16) As Boolean
        Dim clave_materia_nueva As String
        presiono_no_eliminar = False
        clave_materia_nueva = Me.clave_materia
        Dim esta_materia_plan As MATERIA_PLAN = Esta_Materia_PlanEstudios(DT_MateriaenPlan, clave_materia, clave_materia_revalidada, carrera_alumno, plan_alumno, clave_tipo, mostrar_mensaje, tlp, generacion)
        If esta_materia_plan = MATERIA_PLAN.NO_ESTA Then
            Return False
        ElseIf esta_materia_plan = MATERIA_PLAN.SE_REVALIDA Then
            clave_materia_nueva = clave_materia_revalidada
            fue_revalidada = True
        Else
            ' For a plan subject, the revalidated key is set to the subject itself, so later code
            ' can use either variable.
            clave_materia_revalidada = Me.clave_materia
        End If

        ' Approval is checked on the key that will actually count: the revalidated one for
        ' SE_REVALIDA.
        If Not Esta_Pasada_Materia_Kardex(clave_materia_nueva, DT_kardex) Then
            'Revisar si la materia ya esta inscrita
            Dim int_i As Int16
            If Not DT_DatosMatInscrita Is Nothing AndAlso DT_DatosMatInscrita.Rows.Count > 0 Then
                For int_i = 0 To DT_DatosMatInscrita.Rows.Count - 1
                    If int_i = 0 Then
                        ' Only row 0 forms the held group key, joining clave_materia, clave_grupo,
                        ' rpe_profesor and nivel_materia with underscores; gpo_new must use the
                        ' same format.
                        gpo_ins = DT_DatosMatInscrita.Rows(int_i)("clave_materia") & "_" & DT_DatosMatInscrita.Rows(int_i)("clave_grupo") & "_" & DT_DatosMatInscrita.Rows(int_i)("rpe_profesor") & "_" & DT_DatosMatInscrita.Rows(int_i)("nivel_materia")
                    End If
                Next
                ' The same group means the user picked the group already held, so deletion is
                ' offered; a different group offers a move.
                If gpo_new = gpo_ins Then
                    If MessageBox.Show("Tiene la Materia inscrita en este grupo " & vbNewLine & vbNewLine & "PROFESOR: " & DT_DatosMatInscrita.Rows(0)("profesor") & vbNewLine & vbNewLine & vbNewLine & "¿ Desea Eliminarla ?", "AVISO", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        eliminar_inscripcion = True
                    Else
                        presiono_no_eliminar = True
                    End If
                Else
                    ' The professor key is cut from gpo_new starting four characters after the
                    ' first underscore and ending at the last one, so the second field must be
                    ' exactly three characters. Example: in "1234_G01_P77_5" the first underscore
                    ' is at 4, so the key starts at 9 and runs to the last underscore at 12, which
                    ' gives "P77".
                    If MessageBox.Show("Ya Tiene Inscrita la Materia en el grupo " & vbNewLine & vbNewLine & "PROFESOR: " & DT_DatosMatInscrita.Rows(0)("profesor") & vbNewLine & vbNewLine & vbNewLine & "¿ Desea Inscribirla en este nuevo Grupo ?" & vbNewLine & vbNewLine & "PROFESOR : " & Regresa_Nombre_Profesor(gpo_new.Substring(gpo_new.IndexOf("_"c, 0) + 1 + 3 + 1, gpo_new.LastIndexOf("_") - (gpo_new.IndexOf("_"c, 0) + 1 + 3 + 1)), DS_DatosInscripcion.Tables(TABLAS_INSCRIP.PROFES)), "AVISO", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        actualizar_inscripcion = True
                    Else
                        presiono_no_eliminar = True
                    End If
                End If
                tlp.Update()
                mostrar_mensaje = False
            Else
                ' Tells the user that the plan subject will be covered by the subject being
                ' enrolled.
                If esta_materia_plan = MATERIA_PLAN.SE_REVALIDA Then   'SE REVALIDA 
                    MessageBox.Show("La Materia " & Busca_Nombre_Materia(clave_materia_nueva) & ", correspondiente a su Plan de Estudios, ya no se ofrece, pero será revalidada por: " & vbNewLine & vbNewLine & Busca_Nombre_Materia(clave_materia), "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return True
            End If
        Else
            MessageBox.Show("Ya tiene Aprobada la Materia", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            mostrar_mensaje = False
            tlp.Update()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds list_materias from the catalog. Each row must have non-null clave_materia, nombre,
    ''' clave_habitat, numero_examenes, creditos, clave_tipo and clave_area, because each one is
    ''' converted directly.
    ''' </summary>
    Private Function Genera_lista_materias(ByVal DT_Materias As DataTable) As ArrayList
        Dim materia As MATERIAS
        Dim indice As Short


        If list_materias IsNot Nothing Then
            For indice = 0 To list_materias.Count - 1
                list_materias.Item(indice) = Nothing
            Next
            list_materias = Nothing
        End If

        list_materias = New ArrayList
        For indice = 0 To DT_Materias.Rows.Count - 1
            materia = New MATERIAS(CInt(DT_Materias.Rows(indice)("clave_materia")), CStr(DT_Materias.Rows(indice)("nombre")), CStr(DT_Materias.Rows(indice)("clave_habitat")), CShort(DT_Materias.Rows(indice)("numero_examenes")), CShort(DT_Materias.Rows(indice)("creditos")), _
                                   CShort(DT_Materias.Rows(indice)("clave_tipo")), CType(CInt(DT_Materias.Rows(indice)("clave_area")), AREAS))

            list_materias.Add(materia)
        Next
        Return list_materias
    End Function

    ''' <summary>
    ''' The first pre-enrollment row with the key decides: id_edo_preinscripcion 0 gives NO_AUT, and
    ''' any other value gives SI_AUT with tipo_modalidad taken from id_tipo_modalidad. No row gives
    ''' NO_PRE and leaves tipo_modalidad unchanged.
    ''' </summary>
    Private Function Esta_Materia_PreInscrita(ByVal clave_materia As String, ByRef tipo_modalidad As Int16) As EDO_PREINSCRITA
        If Not DT_Materias_Pre_Inscritas Is Nothing AndAlso DT_Materias_Pre_Inscritas.Rows.Count > 0 Then
            For indice As Int16 = 0 To DT_Materias_Pre_Inscritas.Rows.Count - 1
                If CStr(DT_Materias_Pre_Inscritas.Rows(indice)("clave_materia")) = clave_materia Then
                    If DT_Materias_Pre_Inscritas.Rows(indice)("id_edo_preinscripcion") = 0 Then
                        Return EDO_PREINSCRITA.NO_AUT
                    Else
                        tipo_modalidad = DT_Materias_Pre_Inscritas.Rows(indice)("id_tipo_modalidad")
                        Return EDO_PREINSCRITA.SI_AUT
                    End If
                End If
            Next
        End If
        Return EDO_PREINSCRITA.NO_PRE
    End Function

    ''' <summary>
    ''' Looks for an authorization, first in the revalidated table by clave_materia_inscribir and
    ''' then in the plain table by clave_materia. The first hit fills cadena_autorizada with who
    ''' authorized which subject, in which cycle and period and on what date, and returns True. A
    ''' miss leaves cadena_autorizada as it was.
    ''' </summary>
    Private Function Esta_Materia_Autorizada(ByVal clave_materia As String, ByRef cadena_autorizada As String) As Boolean
        If Not DT_Materias_Autorizadas_Revalidadas Is Nothing AndAlso DT_Materias_Autorizadas_Revalidadas.Rows.Count > 0 Then
            For indice As Int16 = 0 To DT_Materias_Autorizadas_Revalidadas.Rows.Count - 1
                If CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("clave_materia_inscribir")) = clave_materia Then
                    cadena_autorizada = CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("profesor")) & " autorizó inscribir la  Materia" & CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("materia")) & " de clave " & CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("clave_materia_inscribir")) & " " & CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("nombre")).ToUpper & " en el ciclo escolar " & CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("clave_ciclo_escolar")) & " y periodo " & CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("periodo")) & " con fecha " & CStr(DT_Materias_Autorizadas_Revalidadas.Rows(indice)("fecha_autorizacion"))
                    Return True
                End If
            Next
        End If

        If Not DT_Materias_Autorizadas Is Nothing AndAlso DT_Materias_Autorizadas.Rows.Count > 0 Then
            For indice As Int16 = 0 To DT_Materias_Autorizadas.Rows.Count - 1
                If CStr(DT_Materias_Autorizadas.Rows(indice)("clave_materia")) = clave_materia Then
                    cadena_autorizada = CStr(DT_Materias_Autorizadas.Rows(indice)("profesor")) & " autorizó inscribir la Materia " & CStr(DT_Materias_Autorizadas.Rows(indice)("materia")) & " de clave " & CStr(DT_Materias_Autorizadas.Rows(indice)("clave_materia")) & "  " & CStr(DT_Materias_Autorizadas.Rows(indice)("nombre")).ToUpper & " en el ciclo escolar " & CStr(DT_Materias_Autorizadas.Rows(indice)("clave_ciclo_escolar")) & " y periodo " & CStr(DT_Materias_Autorizadas.Rows(indice)("periodo")) & " con fecha " & CStr(DT_Materias_Autorizadas.Rows(indice)("fecha_autorizacion"))
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Professor name for an rpe; an empty string when it is not found.
    ''' </summary>
    Private Function Regresa_Nombre_Profesor(ByVal rpe As String, ByVal DT_Prof As DataTable) As String
        If Not DT_Prof Is Nothing Then
            For indice As Int16 = 0 To DT_Prof.Rows.Count - 1
                If DT_Prof.Rows(indice)("rpe_profesor") = rpe Then
                    Return CStr(DT_Prof.Rows(indice)("profesor"))
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Searches this term's authorizations for the subject. Each of the two tables is used only
    ''' when the first column of its first row is nonzero. In table 0, a row whose
    ''' clave_materia_revalidada equals the subject returns True and hands back its
    ''' clave_materia_inscribir as the key to enroll. In table 1, a row with the subject's own key
    ''' returns True without changing that key.
    ''' </summary>
    Private Function Valida_Materias_Autorizacion(ByVal clave_unica As String, ByVal ciclo As String, ByVal periodo As String, ByVal clave_materia As String, ByRef clave_materia_revalidada As String, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16) As Boolean
        Dim DS_Autortizaciones As DataSet = C_SQL.Consulta_AutorizacionMaterias_BD(clave_unica, ciclo, periodo, SqlConnection, plan, carrera, generacion)
        If Not DS_Autortizaciones Is Nothing Then
            If Not DS_Autortizaciones.Tables(0) Is Nothing AndAlso DS_Autortizaciones.Tables(0).Rows.Count > 0 AndAlso DS_Autortizaciones.Tables(0).Rows(0)(0) <> 0 Then
                For indice As Int16 = 0 To DS_Autortizaciones.Tables(0).Rows.Count - 1
                    If DS_Autortizaciones.Tables(0).Rows(indice)("clave_materia_revalidada") = clave_materia Then
                        clave_materia_revalidada = CStr(DS_Autortizaciones.Tables(0).Rows(indice)("clave_materia_inscribir"))
                        Return True
                    End If
                Next
            End If
            If Not DS_Autortizaciones.Tables(1) Is Nothing AndAlso DS_Autortizaciones.Tables(1).Rows.Count > 0 AndAlso DS_Autortizaciones.Tables(1).Rows(0)(0) <> 0 Then
                For indice As Int16 = 0 To DS_Autortizaciones.Tables(1).Rows.Count - 1
                    If DS_Autortizaciones.Tables(1).Rows(indice)("clave_materia") = clave_materia Then
                        Return True
                    End If
                Next
            End If

        End If

    End Function

    ''' <summary>
    ''' True when any row's clave_materia equals the key; a Nothing table gives False.
    ''' </summary>
    Private Function Esta_en_excepciones(ByVal DT As DataTable, ByVal clave_materia As String) As Boolean
        If Not DT Is Nothing Then
            For indice As Int16 = 0 To DT.Rows.Count - 1
                If DT.Rows(indice)("clave_materia") = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' A subject still to be done, with its level and state, recorded by Muestra_Boton_Pantalla.
    ''' </summary>
    Public Structure MAT_FALTANTES
        'Clave de la materia faltante
        Friend mfaltante As Integer
        Friend nivel As NIVELES
        Friend edo_materia As EDOMATERIA

        Friend Sub New(ByVal materia_falt As Integer, ByVal nivel1 As NIVELES, ByVal edo As EDOMATERIA)
            mfaltante = materia_falt
            nivel = nivel1
            edo_materia = edo
        End Sub
    End Structure

    ''' <summary>
    ''' Prerequisite mrequisito of the subject mAcursar. As a structure it is copied on every read
    ''' from an ArrayList, which is why Muestra_Boton_Pantalla stores changed entries back.
    ''' cadena_estado holds the reason text shown to the user.
    ''' </summary>
    Public Structure MAT_REQUISITO
        Friend mrequisito As Integer
        Friend mAcursar As Integer
        Friend nivel_requisito As NIVELES
        Friend edo_requisito As EDOMATERIA
        Friend cadena_estado As String


        Friend Sub New(ByVal materia_req As Integer, ByVal materia As Integer, ByVal nivel As NIVELES, ByVal edo As EDOMATERIA, ByVal cadena As String)
            mrequisito = materia_req
            mAcursar = materia
            nivel_requisito = nivel
            edo_requisito = edo
            cadena_estado = cadena
        End Sub
        Public Function Regresa_Cadena_Edo() As String
            Return cadena_estado
        End Function
    End Structure

    ''' <summary>
    ''' An enrolled subject. Esta_materia_Inscrita sets usada when it matches the subject, and
    ''' MarcaUsada changes only the copy it is called on, so the copy must be stored back.
    ''' </summary>
    Public Structure MAT_INSCRITA
        Friend minscrita As Integer
        Friend oportunidad As Int16
        Friend usada As Boolean
        Friend Sub New(ByVal materia_inscrita As Integer, ByVal oportun As Int16)
            minscrita = materia_inscrita
            oportunidad = oportun
            usada = False
        End Sub

        Public Sub MarcaUsada()
            usada = True
        End Sub
    End Structure

    ''' <summary>
    ''' Pairs a taken subject, mllevada, with its following subject, msiguiente. mtipo_base is the
    ''' type from the pairs table, mtipo_siguiente is the following subject's own type, and pasada
    ''' marks an entry already consumed.
    ''' </summary>
    Public Structure MAT_SIGUIENTE
        Friend mllevada As Integer
        Friend msiguiente As Integer
        Friend nivel_siguiente As NIVELES
        Friend nivel_llevada As NIVELES

        Friend mtipo_base As String
        Friend mtipo_siguiente As String
        Friend mcomun As Boolean
        Friend pasada As Boolean

        Friend edo_mllevada As EDOMATERIA

        Friend Sub New(ByVal materia_llev As Integer, ByVal materia_sig As Integer, ByVal nivel_sig As NIVELES, ByVal matcomun As Int16, ByVal tipo_base As String, ByVal tipo_sig As String, ByVal nivel_llev As NIVELES, ByVal edo As EDOMATERIA)
            mllevada = materia_llev
            msiguiente = materia_sig
            nivel_siguiente = nivel_sig
            nivel_llevada = nivel_llev
            ' The Int16 becomes a Boolean, so any nonzero matcomun gives True.
            mcomun = matcomun
            mtipo_base = tipo_base
            mtipo_siguiente = tipo_sig
            pasada = False
            edo_mllevada = edo
        End Sub

        Public Sub MarcaUsada()
            pasada = True
        End Sub
    End Structure

    ''' <summary>
    ''' Three-way result of the credit checks: MUESTRO_ERROR means a message was already shown and
    ''' the answer is no, CORRECTO means yes, and INCORRECTO lets the caller try its next rule.
    ''' </summary>
    Public Enum EDO_MSG_ERROR
        MUESTRO_ERROR = -1
        INCORRECTO = 0
        CORRECTO = 1
    End Enum

    ''' <summary>
    ''' Result of Esta_Materia_PreInscrita; only SI_AUT lets enrollment finish.
    ''' </summary>
    Public Enum EDO_PREINSCRITA
        NO_PRE = 0
        NO_AUT = 1
        SI_AUT = 2
    End Enum

    ''' <summary>
    ''' Selects the list that Regresa_lMaterias builds; REQ_TALLER and PRE_INSCRITASxSESION build
    ''' nothing and give Nothing.
    ''' </summary>
    Public Enum LMATERIAS
        INSCRITAS = 0
        REQUISITO = 1
        REQ_TALLER = 2
        REVALIDADAS = 3
        SIGUIENTES = 4
        TODAS = 5
        PRE_INSCRITAS = 6
        PRE_INSCRITASxSESION = 7
    End Enum

    ''' <summary>
    ''' Outcome of Esta_Materia_PlanEstudios; SE_REVALIDA makes the revalidated key the one that
    ''' later checks use.
    ''' </summary>
    Public Enum MATERIA_PLAN
        NO_ESTA = 0
        SI_ESTA = 1
        SE_REVALIDA = 2
    End Enum

    ''' <summary>
    ''' The Int16 from Valida_Materia_Inscribirla is cast to this enum. The values are not in
    ''' declaration order: NIVELES is 1 and LINEA_CORTE is 2, and this member is distinct from the
    ''' class's NIVELES enum.
    ''' </summary>
    Private Enum MODALIDAD
        NO_HAY = 0
        LINEA_CORTE = 2
        NIVELES = 1
    End Enum

    ''' <summary>
    ''' Table indexes into DS_DatosInscripcion; MATERIAS, MATREVAL and PROFES are the ones read in
    ''' this class.
    ''' </summary>
    Public Enum TABLAS_INSCRIP
        MATERIAS = 0
        MATREVAL = 1
        CICLOS_ESC = 2
        PROFES = 3
        GPOS_TALLER = 4
    End Enum

    ''' <summary>
    ''' INTERCAMBIO and MOVILIDAD_JALVIVIO skip both the level check and the prerequisite check.
    ''' </summary>
    Public Enum TINGRESO
        EXAMEN_ADM = 1
        CAMBIO_CARRERA_I = 2
        CAMBIO_CARRERA_U = 3
        CAMBIO_UNIV = 4
        INTERCAMBIO = 5
        MOVILIDAD_JALVIVIO = 6
    End Enum

End Class
