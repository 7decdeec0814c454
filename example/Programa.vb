''' <summary>
''' Does the enrolment program's part: loads what that program hands in, creates
''' CdllInscribirTaller, checks one subject from a form with a TableLayoutPanel and prints the answer.
''' </summary>
Public Module Programa
    ''' <summary>
    ''' Shared by Datos and so by every query in Main; it is set once before the first query and
    ''' never opened here, because SqlDataAdapter.Fill opens a closed connection for the fill and
    ''' closes it again.
    ''' </summary>
    Private conexion As SqlConnection

    Public Sub Main(ByVal args() As String)
        ' Eight arguments are required and a ninth, the connection string, is optional; with fewer
        ' than eight the usage line is printed and the process ends with exit code 2 before any
        ' database work.
        If args.Length < 8 Then
            Console.WriteLine("Uso: Ejemplo.exe clave_unica clave_materia gpo_new ciclo_actual periodo_actual ciclo_inscripcion periodo_inscripcion modalidad [conexion]")
            Environment.ExitCode = 2
            Return
        End If
        Dim clave_unica As String = args(0), clave_materia As String = args(1), gpo_new As String = args(2)
        Dim ciclo_actual As String = args(3), periodo_actual As String = args(4)
        Dim ciclo_inscripcion As String = args(5), periodo_inscripcion As String = args(6)
        ' A ninth argument replaces the connection string from the settings; the chosen string
        ' builds conexion here and is also passed to CdllInscribirTaller below.
        Dim cadena As String = If(args.Length > 8, args(8), dll_para_Inscribir_taller.My.MySettings.Default.conexion)
        conexion = New SqlConnection(cadena)

        ' Rows(0) assumes the student exists; an unknown clave_unica gives an empty table, and
        ' Rows(0) then throws, ending the run before the form is built.
        Dim alumno As DataRow = Tabla("SELECT clave_carrera, plan_estudios, generacion, tipo_ingreso FROM alumnos WHERE clave_unica = @clave_unica", _
                                      "@clave_unica", clave_unica).Rows(0)
        Dim carrera_alumno As String = CStr(alumno("clave_carrera")), plan_alumno As String = CStr(alumno("plan_estudios"))
        ' Name and value pairs in one flat array, with names at even positions; every query below
        ' gets all six pairs whether or not its SQL uses them, and @ciclo and @periodo carry the
        ' enrolment cycle, not the current one.
        Dim comun As Object() = {"@clave_unica", clave_unica, "@clave_materia", clave_materia, "@carrera", carrera_alumno, "@plan", plan_alumno, _
                                 "@ciclo", ciclo_inscripcion, "@periodo", periodo_inscripcion}
        ' The subject's plan is the student's when it is there, else the first that holds it.
        Dim materia As DataRow = Tabla("SELECT COALESCE(pm.clave_carrera, @carrera) AS clave_carrera, COALESCE(pm.plan_estudios, @plan) AS plan_estudios, " & _
                                       "COALESCE(pm.nivel, 0) AS nivel, m.clave_area FROM materias m LEFT JOIN plan_materias pm ON pm.clave_materia = m.clave_materia " & _
                                       "WHERE m.clave_materia = @clave_materia ORDER BY CASE WHEN pm.clave_carrera = @carrera AND pm.plan_estudios = @plan THEN 0 ELSE 1 END", comun).Rows(0)

        ' Ordered by subject and then attempt, so all attempts at one subject sit together with
        ' the earliest first; there is no cycle filter, so this is the student's whole record.
        Dim DT_kardex As DataTable = Tabla("SELECT clave_materia, estado_materia, numero_oportunidad, clave_tipo_examen, clave_ciclo_escolar, periodo, calificacion " & _
                                           "FROM kardex WHERE clave_unica = @clave_unica ORDER BY clave_materia, numero_oportunidad", comun)
        ' The inner joins keep a row only when the student is already enrolled in this subject in
        ' the enrolment cycle and the subject belongs to the student's own plan; otherwise the
        ' table is empty.
        Dim DT_DatosMatInscrita As DataTable = Tabla("SELECT i.clave_materia, i.clave_grupo, i.rpe_profesor, pm.nivel AS nivel_materia, p.profesor FROM inscripciones i " & _
                                                     "INNER JOIN profesores p ON p.rpe_profesor = i.rpe_profesor INNER JOIN plan_materias pm ON pm.clave_materia = i.clave_materia " & _
                                                     "AND pm.clave_carrera = @carrera AND pm.plan_estudios = @plan WHERE i.clave_unica = @clave_unica " & _
                                                     "AND i.clave_materia = @clave_materia AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo", comun)
        ' The five SELECTs fill Tables(0) to Tables(4) in this order: subjects, revalidations of
        ' the student's plan, cycles, professors, and groups of the enrolment cycle.
        Dim DS_DatosInscripcion As DataSet = Datos("SELECT clave_materia, nombre, clave_habitat, numero_examenes, creditos, clave_tipo, clave_area FROM materias; " & _
                                                   "SELECT clave_materia, clave_materia_revalidada FROM revalidaciones WHERE clave_carrera = @carrera AND plan_estudios = @plan; " & _
                                                   "SELECT clave_ciclo_escolar, periodo, ciclo_meses FROM ciclos_escolares; " & _
                                                   "SELECT rpe_profesor, profesor FROM profesores; " & _
                                                   "SELECT clave_materia, clave_grupo, rpe_profesor FROM grupos WHERE clave_ciclo_escolar = @ciclo AND periodo = @periodo", comun)
        ' Gives one row with the subject's type when the subject is in the student's own plan, and
        ' none otherwise; this is the same test that CSQL.Consulta_MateriasxPlanEstudio_TE makes.
        Dim DT_MateriaenPlan As DataTable = Tabla("SELECT m.clave_tipo FROM plan_materias pm INNER JOIN materias m ON m.clave_materia = pm.clave_materia " & _
                                                  "WHERE pm.clave_materia = @clave_materia AND pm.clave_carrera = @carrera AND pm.plan_estudios = @plan", comun)
        Dim DT_Materias_Pre_Inscritas As DataTable = Tabla("SELECT clave_materia, id_edo_preinscripcion, id_tipo_modalidad FROM preinscripciones " & _
                                                           "WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo", comun)
        ' Shared tail of the two authorisation queries below; it expects the alias a on the
        ' authorisation table and limits both queries to this student and the enrolment cycle.
        Dim autorizacion As String = " INNER JOIN profesores p ON p.rpe_profesor = a.rpe_profesor INNER JOIN alumnos al ON al.clave_unica = a.clave_unica " & _
                                     "WHERE a.clave_unica = @clave_unica AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo"
        Dim DT_Materias_Autorizadas_Revalidadas As DataTable = Tabla("SELECT a.clave_materia_inscribir, p.profesor, m.nombre AS materia, al.nombre, a.clave_ciclo_escolar, a.periodo, " & _
                                                                     "a.fecha_autorizacion FROM autorizaciones_revalidadas a INNER JOIN materias m ON m.clave_materia = a.clave_materia_inscribir" & autorizacion, comun)
        Dim DT_Materias_Autorizadas As DataTable = Tabla("SELECT a.clave_materia, p.profesor, m.nombre AS materia, al.nombre, a.clave_ciclo_escolar, a.periodo, " & _
                                                         "a.fecha_autorizacion FROM autorizaciones a INNER JOIN materias m ON m.clave_materia = a.clave_materia" & autorizacion, comun)

        ' The first carrera and plan come from materia and can differ from the student's, which
        ' are passed again later as carrera_alumno and plan_alumno. For a subject in no plan, the
        ' COALESCE gives the student's carrera and plan and level 0, which is cast to NIVELES.
        Dim inscribir As New CdllInscribirTaller(clave_unica, clave_materia, CStr(materia("clave_carrera")), CShort(materia("plan_estudios")), CShort(alumno("generacion")), _
                                                 CType(CInt(materia("nivel")), CdllInscribirTaller.NIVELES), cadena, DT_kardex, CShort(materia("clave_area")), ciclo_actual, periodo_actual, _
                                                 ciclo_inscripcion, periodo_inscripcion, DT_DatosMatInscrita, DS_DatosInscripcion, carrera_alumno, plan_alumno, DT_MateriaenPlan, _
                                                 ciclo_actual, periodo_actual, DT_Materias_Pre_Inscritas, DT_Materias_Autorizadas_Revalidadas, DT_Materias_Autorizadas, _
                                                 CType(CInt(alumno("tipo_ingreso")), CdllInscribirTaller.TINGRESO), "015")

        Dim forma As New Form With {.Text = "Inscripción a Talleres"}
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill}
        forma.Controls.Add(tlp)
        ' The check runs in Shown, inside the message loop that Application.Run starts, so the
        ' form and tlp are already on screen when Valida_Materia_Inscribirla receives tlp.
        AddHandler forma.Shown, Sub()
                                    ' These locals start empty, False or zero and are printed
                                    ' after the call, so the output shows whatever the call leaves
                                    ' in them.
                                    Dim clave_materia_new As String = "", gpo_ins As String = "", cadena_autorizada As String = ""
                                    Dim mostrar_mensaje As Boolean = True, actualizar_inscripcion As Boolean = False, eliminar_inscripcion As Boolean = False
                                    Dim presiono_no_eliminar As Boolean = False, tipo_modalidad As Int16 = 0
                                    ' args(7), the modalidad, must be numeric, because CShort
                                    ' throws on any other text, here inside the Shown handler.
                                    Dim puede As Boolean = inscribir.Valida_Materia_Inscribirla(clave_materia_new, mostrar_mensaje, actualizar_inscripcion, gpo_ins, gpo_new, eliminar_inscripcion, _
                                                                                                cadena_autorizada, tlp, tipo_modalidad, presiono_no_eliminar, CShort(args(7)), CShort(alumno("generacion")))
                                    Console.WriteLine("Valida_Materia_Inscribirla: " & puede)
                                    Console.WriteLine("clave_materia_new: " & clave_materia_new)
                                    Console.WriteLine("mostrar_mensaje: " & mostrar_mensaje)
                                    Console.WriteLine("actualizar_inscripcion: " & actualizar_inscripcion)
                                    Console.WriteLine("gpo_ins: " & gpo_ins)
                                    Console.WriteLine("eliminar_inscripcion: " & eliminar_inscripcion)
                                    Console.WriteLine("cadena_autorizada: " & cadena_autorizada)
                                    Console.WriteLine("tipo_modalidad: " & tipo_modalidad)
                                    Console.WriteLine("presiono_no_eliminar: " & presiono_no_eliminar)
                                    ' Closing the form ends Application.Run, after which Main
                                    ' returns.
                                    forma.Close()
                                End Sub
        Application.Run(forma)
    End Sub

    ''' <summary>
    ''' Runs sql on conexion with the name and value pairs from parametros and returns one table per
    ''' result set, in order. An array of odd length fails on parametros(indice + 1), and SQL errors
    ''' are not caught here, unlike in CSQL.Consulta.
    ''' </summary>
    Private Function Datos(ByVal sql As String, ByVal parametros As Object()) As DataSet
        Dim comando As New SqlCommand(sql, conexion)
        For indice As Integer = 0 To parametros.Length - 1 Step 2
            comando.Parameters.AddWithValue(CStr(parametros(indice)), parametros(indice + 1))
        Next
        Dim DS_Resultado As New DataSet
        Call New SqlDataAdapter(comando).Fill(DS_Resultado)
        Return DS_Resultado
    End Function

    ''' <summary>
    ''' ParamArray lets a caller write the pairs inline or pass a ready Object() such as comun; only
    ''' the first result set is kept.
    ''' </summary>
    Private Function Tabla(ByVal sql As String, ByVal ParamArray parametros() As Object) As DataTable
        Return Datos(sql, parametros).Tables(0)
    End Function
End Module
