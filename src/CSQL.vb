''' <summary>
''' The data class. Each query runs on the SqlConnection it is handed, with every value as a
''' parameter, and gives Nothing when it fails. The tables are those of db/schema.sql.
''' </summary>
Public Class CSQL

    ''' <summary>
    ''' Six tables: 0 the student, 1 the plan's subjects by level, 2 the student's average, 3 the
    ''' plan's credit targets, 4 approved obligatory subjects and 5 approved optional ones.
    ''' </summary>
    Public Function Consulta_PlanEstudiosxCarreraxPlanxClaveAlumno_BD(ByVal clave_unica As String, ByVal conexion As SqlConnection, ByVal carrera As String, ByVal plan As String, ByVal generacion As Int16) As DataSet
        ' Shared start of tables 4 and 5; it ends in "m.clave_tipo = ", so each copy is completed
        ' with @obligatoria or @optativa. It keeps the student's kardex rows in state 'A' for
        ' subjects of the given plan, and DISTINCT lists a subject approved in several rows only
        ' once.
        Dim aprobadas As String = "SELECT DISTINCT k.clave_materia, m.creditos FROM kardex k INNER JOIN materias m ON m.clave_materia = k.clave_materia " & _
                                  "INNER JOIN plan_materias pm ON pm.clave_materia = k.clave_materia AND pm.clave_carrera = @carrera AND pm.plan_estudios = @plan " & _
                                  "WHERE k.clave_unica = @clave_unica AND k.estado_materia = 'A' AND m.clave_tipo = "
        ' The six SELECTs fill Tables(0) to Tables(5) in this order, and the whole DataSet is
        ' Nothing when any of them fails; the enum members are sent as their values 1 and 2.
        Return Consulta("SELECT clave_unica, nombre, clave_carrera, plan_estudios, generacion, tipo_ingreso FROM alumnos WHERE clave_unica = @clave_unica; " & _
                        "SELECT pm.clave_materia, m.nombre, pm.nivel, m.clave_tipo FROM plan_materias pm INNER JOIN materias m ON m.clave_materia = pm.clave_materia " & _
                        "WHERE pm.clave_carrera = @carrera AND pm.plan_estudios = @plan ORDER BY pm.nivel, pm.clave_materia; " & _
                        "SELECT promedio FROM alumnos WHERE clave_unica = @clave_unica; " & _
                        "SELECT total_creditos AS TotalCreditos, creditos_obligatorios AS CreditosObligatorios, creditos_optativos AS CreditosOptativosCursar " & _
                        "FROM planes_estudio WHERE clave_carrera = @carrera AND plan_estudios = @plan; " & _
                        aprobadas & "@obligatoria; " & aprobadas & "@optativa", _
                        conexion, "@clave_unica", clave_unica, "@carrera", carrera, "@plan", plan, "@obligatoria", TIPOMATERIA.OBLIGATORIA, "@optativa", TIPOMATERIA.OPTATIVA)
    End Function

    ''' <summary>
    ''' The plan's prerequisite pairs: clave_materia_r must be approved before clave_materia.
    ''' </summary>
    Public Function Consulta_Materias_Requisito_Taller_BD(ByVal clave_unica As String, ByVal conexion As SqlConnection, ByVal carrera As String, ByVal plan As String) As DataTable
        ' Gives Nothing when the query fails, through Primera_Tabla, and an empty table when the
        ' plan has no prerequisites.
        Return Primera_Tabla(Consulta("SELECT clave_materia, clave_materia_r FROM requisitos WHERE clave_carrera = @carrera AND plan_estudios = @plan", _
                                      conexion, "@carrera", carrera, "@plan", plan))
    End Function

    Public Function Regresa_CiclosEscolares_TE(ByVal conexion As SqlConnection) As DataTable
        ' Returns every cycle, with no filter; gives Nothing when the query fails.
        Return Primera_Tabla(Consulta("SELECT clave_ciclo_escolar, periodo, ciclo_meses FROM ciclos_escolares", conexion))
    End Function

    Public Function Consulta_MateriasxInscritasxCicloxPeriodo_BD(ByVal clave_alumno As String, ByVal ciclo As String, ByVal periodo As String, ByVal conexion As SqlConnection, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16) As DataTable
        ' Gives one row per enrolment of the student in that cycle and period, with its attempt
        ' number.
        Return Primera_Tabla(Consulta("SELECT clave_materia, num_oportunidad FROM inscripciones WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo", _
                                      conexion, "@clave_unica", clave_alumno, "@ciclo", ciclo, "@periodo", periodo))
    End Function

    ''' <summary>
    ''' Each subject of the student's plan with its prerequisite clave_materia_r.
    ''' </summary>
    Public Function Consulta_Materias_Requisito_BD(ByVal clave_alumno As String, ByVal conexion As SqlConnection, ByVal plan As Int16, ByVal carrera As String) As DataTable
        ' The argument order differs from the method it calls: here plan comes before carrera and
        ' is an Int16, so it is converted with CStr and passed after carrera.
        Return Consulta_Materias_Requisito_Taller_BD(clave_alumno, conexion, carrera, CStr(plan))
    End Function

    Public Function Consulta_Materias_Revalidadas_BD(ByVal plan As String, ByVal carrera As String, ByVal conexion As SqlConnection) As DataTable
        ' Gives pairs of a subject and the key that revalidates it, for one carrera and plan; in
        ' this argument list plan comes before carrera.
        Return Primera_Tabla(Consulta("SELECT clave_materia, clave_materia_revalidada FROM revalidaciones WHERE clave_carrera = @carrera AND plan_estudios = @plan", _
                                      conexion, "@carrera", carrera, "@plan", plan))
    End Function

    ''' <summary>
    ''' Table 0: each subject with the one that follows it, the following one's level and the taken
    ''' one's type. Table 1: the type of each following subject. "OPTA" marks an optional subject.
    ''' </summary>
    Public Function Consulta_Materias_Siguientes_BD(ByVal plan As String, ByVal carrera As String, ByVal conexion As SqlConnection) As DataSet
        ' One CASE text serves both SELECTs and always reads alias m: in the first SELECT m is the
        ' taken subject, in the second it is the following one. A clave_tipo of 2 gives 'OPTA',
        ' and 1 or any other value gives 'OBLI'.
        Dim tipo As String = "CASE m.clave_tipo WHEN @optativa THEN 'OPTA' ELSE 'OBLI' END AS tipo_materia "
        ' Table 0 joins plan_materias on the following subject, so a pair whose following subject
        ' is not in the plan drops out of table 0. Table 1 has no such join and still lists it.
        Return Consulta("SELECT s.clave_materia, s.clave_materia_siguiente, pm.nivel, s.materia_comun, " & tipo & _
                        "FROM materias_siguientes s INNER JOIN materias m ON m.clave_materia = s.clave_materia " & _
                        "INNER JOIN plan_materias pm ON pm.clave_materia = s.clave_materia_siguiente AND pm.clave_carrera = s.clave_carrera AND pm.plan_estudios = s.plan_estudios " & _
                        "WHERE s.clave_carrera = @carrera AND s.plan_estudios = @plan; " & _
                        "SELECT DISTINCT s.clave_materia_siguiente, " & tipo & _
                        "FROM materias_siguientes s INNER JOIN materias m ON m.clave_materia = s.clave_materia_siguiente " & _
                        "WHERE s.clave_carrera = @carrera AND s.plan_estudios = @plan", _
                        conexion, "@carrera", carrera, "@plan", plan, "@optativa", TIPOMATERIA.OPTATIVA)
    End Function

    Public Function Consulta_Materias_Pre_Inscritas_BD(ByVal clave_alumno As String, ByVal ciclo As String, ByVal periodo As String, ByVal conexion As SqlConnection, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16) As DataTable
        ' The columns fecha and autorizo match the fields of MAT_PRE_INSCRITAS.
        Return Primera_Tabla(Consulta("SELECT clave_materia, fecha, autorizo FROM preinscripciones WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo", _
                                      conexion, "@clave_unica", clave_alumno, "@ciclo", ciclo, "@periodo", periodo))
    End Function

    ''' <summary>
    ''' Table 0: the revalidation authorisations, table 1 the general ones, each led by its id.
    ''' </summary>
    Public Function Consulta_AutorizacionMaterias_BD(ByVal clave_unica As String, ByVal ciclo As String, ByVal periodo As String, ByVal conexion As SqlConnection, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16) As DataSet
        ' Both SELECTs use the same three parameters; a failure in either one makes the whole
        ' result Nothing.
        Return Consulta("SELECT id_autorizacion, clave_materia_revalidada, clave_materia_inscribir FROM autorizaciones_revalidadas " & _
                        "WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo; " & _
                        "SELECT id_autorizacion, clave_materia FROM autorizaciones WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo", _
                        conexion, "@clave_unica", clave_unica, "@ciclo", ciclo, "@periodo", periodo)
    End Function

    ''' <summary>
    ''' True, with clave_tipo set, when the subject is in that plan.
    ''' </summary>
    Public Function Consulta_MateriasxPlanEstudio_TE(ByVal clave_materia As String, ByVal plan As String, ByVal carrera As String, ByRef clave_tipo As Int16, ByVal conexion As SqlConnection) As Boolean
        ' Primera_Tabla passes on Nothing from a failed query, and the check below treats that as
        ' "not in the plan".
        Dim DT_Materia As DataTable = Primera_Tabla(Consulta("SELECT m.clave_tipo FROM plan_materias pm INNER JOIN materias m ON m.clave_materia = pm.clave_materia " & _
                                                             "WHERE pm.clave_materia = @clave_materia AND pm.clave_carrera = @carrera AND pm.plan_estudios = @plan", _
                                                             conexion, "@clave_materia", clave_materia, "@carrera", carrera, "@plan", plan))
        ' On False, clave_tipo is left as the caller had it.
        If DT_Materia Is Nothing OrElse DT_Materia.Rows.Count = 0 Then
            Return False
        End If
        ' If several rows match, the first one sets clave_tipo; a NULL clave_tipo would throw
        ' here, outside any Try.
        clave_tipo = CShort(DT_Materia.Rows(0)("clave_tipo"))
        Return True
    End Function

    ''' <summary>
    ''' Runs the SQL with the given pairs of parameter name and value, one table per SELECT.
    ''' </summary>
    Private Function Consulta(ByVal sql As String, ByVal conexion As SqlConnection, ByVal ParamArray parametros() As Object) As DataSet
        ' Any exception, such as an unreachable server, bad SQL or a parameter array of odd
        ' length, is swallowed and turned into Nothing, so callers can't tell one cause of failure
        ' from another.
        Try
            Dim comando As New SqlCommand(sql, conexion)
            ' Names sit at even positions, each followed by its value, as the callers above pass
            ' them.
            For indice As Integer = 0 To parametros.Length - 1 Step 2
                comando.Parameters.AddWithValue(CStr(parametros(indice)), parametros(indice + 1))
            Next
            Dim DS_Resultado As New DataSet
            ' Fill opens the connection if it is closed and closes it again afterwards; it puts
            ' each result set in its own table, named Table, Table1 and so on.
            Call New SqlDataAdapter(comando).Fill(DS_Resultado)
            Return DS_Resultado
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function Primera_Tabla(ByVal DS_Resultado As DataSet) As DataTable
        ' Nothing passes through, so a failed query reaches callers as Nothing rather than as an
        ' empty table.
        If DS_Resultado Is Nothing Then
            Return Nothing
        End If
        Return DS_Resultado.Tables(0)
    End Function
End Class
