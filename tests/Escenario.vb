<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One student's enrolment check as the enrolment program makes it: the SQL Server stand-in on a
''' fresh database with the rows that CSQL reads, the tables the program hands in, and a timer that
''' answers each message box and records its caption and text.
''' </summary>
Public Class Escenario
    ''' <summary>
    ''' ALUMNO keys every alumnos, kardex and preinscripciones row and goes to the constructor.
    ''' CICLO and PERIODO serve as both the current and the inscription period in Validar.
    ''' </summary>
    Public Const ALUMNO As String = "91899"
    Public Const CICLO As String = "2025-2026"
    Public Const PERIODO As String = "S2"

    ' clave_materia, nombre, clave_habitat, numero_examenes, creditos, clave_tipo, clave_area, nivel in plan 2006 (0: not in it)
    Private Shared ReadOnly MATERIAS_PLAN As Object()() = {
        New Object() {1101, "TALLER DE SINTESIS V", "TS5", 1, 12, 1, AREAS.ART, 5},
        New Object() {1102, "TALLER DE SINTESIS VI", "TS6", 1, 12, 1, AREAS.ART, 6},
        New Object() {1103, "TALLER DE SINTESIS VII", "TS7", 1, 12, 1, AREAS.ART, 7},
        New Object() {1104, "TALLER DE SINTESIS VIII", "TS8", 1, 12, 1, AREAS.ART, 8},
        New Object() {1105, "SERVICIO SOCIAL", "SS", 1, 20, 1, AREAS.SS, 9},
        New Object() {1106, "TALLER DE SINTESIS X", "TS10", 1, 10, 1, AREAS.ART, 10},
        New Object() {1201, "DIBUJO DIGITAL", "DD", 1, 6, 2, AREAS.DUI, 8},
        New Object() {1301, "TALLER HISTORICO", "TH", 1, 12, 1, AREAS.ART, 0}}

    ''' <summary>
    ''' Built once in New from the port that Iniciar returns. Every Ejecutar opens its own
    ''' connection with it, and Validar hands the same string to the library, so both see one
    ''' database.
    ''' </summary>
    Private ReadOnly cadena As String

    Public clave_materia As String
    Public nivel As CdllInscribirTaller.NIVELES
    Public area As Int16
    Public gpo_new As String
    ''' <summary>
    ''' Read again in each Validar call. The alumnos row, however, is inserted in New with the value
    ''' held at that moment, so a later change reaches only the constructor.
    ''' </summary>
    Public generacion As Int16 = 2022
    Public tipo_ingreso As CdllInscribirTaller.TINGRESO = CdllInscribirTaller.TINGRESO.EXAMEN_ADM

    ''' <summary>
    ''' Rows are added by position in Kardex, PreInscribir, Autorizar and the tests, so the column
    ''' order here must match those Rows.Add calls.
    ''' </summary>
    Public DT_kardex As DataTable = Tabla("clave_materia,estado_materia,numero_oportunidad,clave_tipo_examen,clave_ciclo_escolar,periodo,calificacion")
    Public DT_DatosMatInscrita As DataTable = Tabla("clave_materia,clave_grupo,rpe_profesor,nivel_materia,profesor")
    ''' <summary>
    ''' Tables are addressed by index: 0 subjects, 1 revalidations, 2 cycles, 3 professors and 4
    ''' groups. Tests write to Tables(1) directly, so the Add order in New must stay as it is.
    ''' </summary>
    Public DS_DatosInscripcion As New DataSet
    Public DT_MateriaenPlan As DataTable
    Public DT_Materias_Pre_Inscritas As DataTable = Tabla("clave_materia,id_edo_preinscripcion,id_tipo_modalidad")
    Public DT_Materias_Autorizadas_Revalidadas As DataTable = Tabla("clave_materia_inscribir,profesor,materia,nombre,clave_ciclo_escolar,periodo,fecha_autorizacion")
    Public DT_Materias_Autorizadas As DataTable = Tabla("clave_materia,profesor,materia,nombre,clave_ciclo_escolar,periodo,fecha_autorizacion")

    ' What the check answered, and each box shown as "caption: text".
    Public inscribir As CdllInscribirTaller
    Public resultado As Boolean
    ''' <summary>
    ''' These receive the ByRef outputs of Valida_Materia_Inscribirla. Validar resets only the first
    ''' four and mostrar_mensaje before each run.
    ''' </summary>
    Public clave_materia_new As String, gpo_ins As String, cadena_autorizada As String
    Public mostrar_mensaje As Boolean, actualizar_inscripcion As Boolean, eliminar_inscripcion As Boolean, presiono_no_eliminar As Boolean
    Public tipo_modalidad As Int16
    ''' <summary>
    ''' Each box handled by the timer is appended in the order shown. Tests compare the whole list,
    ''' so one extra box fails them.
    ''' </summary>
    Public ReadOnly cajas As New List(Of String)
    ''' <summary>
    ''' Answers are consumed first in, first out, one per box, as button texts such as "Yes" or
    ''' "No".
    ''' </summary>
    Public ReadOnly respuestas As New Queue(Of String)

    ''' <summary>
    ''' Plan 2006 of career 002 with the workshops of levels 5 to 10; Taller V and VI approved and
    ''' Taller VII pre-registered and authorised, which is the subject checked.
    ''' </summary>
    Public Sub New()
        ' The database is built in memory from schema.sql found in the test output folder. The
        ' value Iniciar returns is used as the port in the Data Source.
        Dim servidor As New SqlServer.Servidor(":memory:", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        cadena = "Data Source=127.0.0.1," & servidor.Iniciar(0) & ";Initial Catalog=inscripciones;User ID=sa;Password=sa"

        Insertar("alumnos", ALUMNO, "Ana Torres Medina", "002", 2006, generacion, 1, 8.7)
        Insertar("planes_estudio", "002", 2006, 400, 350, 50)
        ' The subject table gets clave_area through CInt, so the program sees a number rather than
        ' the AREAS enum stored in MATERIAS_PLAN.
        DS_DatosInscripcion.Tables.Add(Tabla("clave_materia,nombre,clave_habitat,numero_examenes,creditos,clave_tipo,clave_area"))
        For Each materia As Object() In MATERIAS_PLAN
            Insertar("materias", materia(0), materia(1), materia(2), materia(3), materia(4), materia(5), materia(6))
            ' A level of 0, as for 1301, still gives a materias row but no plan_materias row. That
            ' is what leaves the subject outside plan 2006.
            If CInt(materia(7)) > 0 Then Insertar("plan_materias", "002", 2006, materia(0), materia(7))
            DS_DatosInscripcion.Tables(0).Rows.Add(materia(0), materia(1), materia(2), materia(3), materia(4), materia(5), CInt(materia(6)))
        Next
        ' Builds the workshop chain. For 1101 to 1103, requisitos records that clave+1 needs
        ' clave, and materias_siguientes links clave to clave+1. For example, 1104 requires 1103,
        ' which requires 1102.
        For clave As Integer = 1101 To 1103
            Insertar("requisitos", "002", 2006, clave + 1, clave)
            Insertar("materias_siguientes", "002", 2006, clave, clave + 1, 0)
        Next
        Insertar("profesores", 777, "Arq. Maria Gomez")
        Insertar("profesores", 778, "Arq. Pedro Ruiz")
        ' The same four cycle rows go to the database and to the DataSet table, so the library
        ' finds the same periods whichever source it reads.
        Dim ciclos As DataTable = Tabla("clave_ciclo_escolar,periodo,ciclo_meses")
        For Each fila As String() In {New String() {"2024-2025", "S1", "AGOSTO-DICIEMBRE 2024"}, New String() {"2024-2025", "S2", "ENERO-JULIO 2025"},
                                      New String() {CICLO, "S1", "AGOSTO-DICIEMBRE 2025"}, New String() {CICLO, PERIODO, "ENERO-JULIO 2026"}}
            Insertar("ciclos_escolares", fila(0), fila(1), fila(2))
            ciclos.Rows.Add(fila(0), fila(1), fila(2))
        Next
        DS_DatosInscripcion.Tables.Add(Tabla("clave_materia,clave_materia_revalidada"))
        DS_DatosInscripcion.Tables.Add(ciclos)
        DS_DatosInscripcion.Tables.Add(Tabla("rpe_profesor,profesor", New Object() {777, "Arq. Maria Gomez"}, New Object() {778, "Arq. Pedro Ruiz"}))
        ' Two groups of 1103, one for professor 777 and one for 778. The group-change test relies
        ' on the second.
        DS_DatosInscripcion.Tables.Add(Tabla("clave_materia,clave_grupo,rpe_profesor", New Object() {1103, "001", 777}, New Object() {1103, "002", 778}))

        ' Taller V and VI are approved in two earlier periods, so 1103 is next in the chain. The
        ' literal 1 is passed as the TIPOEXAMEN argument.
        Kardex(1101, "A", 1, 1, "2024-2025", "S2", "9")
        Kardex(1102, "A", 1, 1, CICLO, "S1", "8")
        Materia(1103)
        ' The default subject 1103 is pre-registered with state 1 and modality 2. The passing test
        ' expects that modality to come back in tipo_modalidad.
        PreInscribir(1103, 1, 2)
    End Sub

    ''' <summary>
    ''' The subject to check: its level and area as the program finds them, DT_MateriaenPlan with
    ''' a row when it is in the plan, and a group of professor 777.
    ''' </summary>
    Public Sub Materia(ByVal clave As Integer)
        ' A key not in MATERIAS_PLAN leaves every field as it was. A later call replaces all of
        ' them, so a test must call Materia before PreInscribir or Autorizar only for its own
        ' setup, not for these fields.
        For Each materia As Object() In MATERIAS_PLAN
            If CInt(materia(0)) = clave Then
                clave_materia = CStr(clave)
                nivel = CType(materia(7), CdllInscribirTaller.NIVELES)
                area = CShort(materia(6))
                ' Group key in the form clave_grupo_rpe_nivel. For example, 1103 gives
                ' "1103_001_777_7", which matches the group already inscribed in the same-group
                ' tests.
                gpo_new = clave & "_001_777_" & CInt(materia(7))
                DT_MateriaenPlan = Tabla("clave_tipo")
                ' The table gets one clave_tipo row only when the subject has a level. For 1301 it
                ' stays empty, so the program sees it as absent from the plan.
                If nivel > 0 Then DT_MateriaenPlan.Rows.Add(materia(5))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A kardex row, both in the database (for the approved credits) and in the program's table.
    ''' </summary>
    Public Sub Kardex(ByVal clave As Integer, ByVal estado As String, ByVal oportunidad As Integer, ByVal tipo_examen As TIPOEXAMEN, ByVal ciclo_kardex As String, ByVal periodo_kardex As String, ByVal calificacion As String)
        ' The database row feeds the approved-credit totals, and the DataTable row is what the
        ' program checks for approvals and attempts. The grade is kept as text in both.
        Insertar("kardex", ALUMNO, clave, estado, oportunidad, tipo_examen, ciclo_kardex, periodo_kardex, calificacion)
        DT_kardex.Rows.Add(clave, estado, oportunidad, CInt(tipo_examen), ciclo_kardex, periodo_kardex, calificacion)
    End Sub

    ''' <summary>
    ''' A pre-registration in the inscription period, in the database and in the program's table.
    ''' </summary>
    Public Sub PreInscribir(ByVal clave As Integer, ByVal edo_preinscripcion As Integer, ByVal modalidad As Integer)
        ' The row is dated in CICLO/PERIODO. Tests that clear only the DataTable or only the
        ' database table reach different checks.
        Insertar("preinscripciones", ALUMNO, clave, CICLO, PERIODO, "2026-01-12", "Arq. Maria Gomez", edo_preinscripcion, modalidad)
        DT_Materias_Pre_Inscritas.Rows.Add(clave, edo_preinscripcion, modalidad)
    End Sub

    ''' <summary>
    ''' A general authorisation as the program hands it in.
    ''' </summary>
    Public Sub Autorizar(ByVal clave As Integer)
        ' Adds a row only to the program's table and writes nothing to the database. Revalidation
        ' authorisations are instead inserted into the database by the test itself.
        DT_Materias_Autorizadas.Rows.Add(clave, "Arq. Maria Gomez", "TALLER", "Ana Torres Medina", CICLO, PERIODO, "2026-01-10")
    End Sub

    Public Sub Insertar(ByVal tabla_bd As String, ByVal ParamArray valores() As Object)
        Dim nombres As New List(Of String)
        For indice As Integer = 0 To valores.Length - 1
            nombres.Add("@p" & indice)
        Next
        Ejecutar("INSERT INTO " & tabla_bd & " VALUES (" & String.Join(", ", nombres) & ")", valores)
    End Sub

    Public Sub Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object)
        Using conexion As New SqlConnection(cadena)
            Dim comando As New SqlCommand(sql, conexion)
            For indice As Integer = 0 To valores.Length - 1
                comando.Parameters.AddWithValue("@p" & indice, valores(indice))
            Next
            conexion.Open()
            comando.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Creates CdllInscribirTaller with the full constructor and runs Valida_Materia_Inscribirla
    ''' in inscription period 2025-2026 S2 with modality 1, answering the boxes from respuestas
    ''' ("OK" when it is empty).
    ''' </summary>
    Public Function Validar() As Boolean
        ' A new instance on every call, so nothing from an earlier run carries over. The argument
        ' order must follow the constructor, which takes CICLO/PERIODO several times and the
        ' career and plan both as values and as text.
        inscribir = New CdllInscribirTaller(ALUMNO, clave_materia, "002", 2006, generacion, nivel, cadena, DT_kardex, area, CICLO, PERIODO, CICLO, PERIODO,
                                            DT_DatosMatInscrita, DS_DatosInscripcion, "002", "2006", DT_MateriaenPlan, CICLO, PERIODO, DT_Materias_Pre_Inscritas,
                                            DT_Materias_Autorizadas_Revalidadas, DT_Materias_Autorizadas, tipo_ingreso, "015")
        ' Resets the ByRef inputs and sets mostrar_mensaje to True so the program shows its boxes
        ' and the timer can record them.
        clave_materia_new = "" : gpo_ins = "" : cadena_autorizada = "" : mostrar_mensaje = True
        ' A WinForms timer ticks on the UI thread while the modal box runs its message loop. The
        ' handler can therefore find and answer a box while Valida_Materia_Inscribirla is still
        ' blocked inside it.
        Dim reloj As New Timer With {.Interval = 50}
        ' Remembers the last box handled, so a box still open at the next tick is neither recorded
        ' nor answered twice.
        Dim atendida As Form = Nothing
        AddHandler reloj.Tick, Sub()
                                   For Each caja As Form In Application.OpenForms
                                       ' Boxes are found by their type name, and their text is
                                       ' read from the private msgbox_text field by reflection.
                                       ' This step depends on that field existing in the box's
                                       ' form type.
                                       If caja IsNot atendida AndAlso caja.GetType.Name.Contains("MessageBox") Then
                                           atendida = caja
                                           cajas.Add(caja.Text & ": " & CStr(caja.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(caja)))
                                           ' An empty queue answers "OK". The answer must equal a
                                           ' button's Text exactly for a click to happen.
                                           Dim respuesta As String = If(respuestas.Count > 0, respuestas.Dequeue(), "OK")
                                           For Each boton As Control In caja.Controls
                                               If TypeOf boton Is Button AndAlso boton.Text = respuesta Then CType(boton, Button).PerformClick()
                                           Next
                                           ' Only one box is handled per tick; a following box is
                                           ' picked up on a later tick.
                                           Exit For
                                       End If
                                   Next
                               End Sub
        reloj.Start()
        Try
            resultado = inscribir.Valida_Materia_Inscribirla(clave_materia_new, mostrar_mensaje, actualizar_inscripcion, gpo_ins, gpo_new, eliminar_inscripcion, cadena_autorizada,
                                                             New TableLayoutPanel, tipo_modalidad, presiono_no_eliminar, 1, generacion)
        Finally
            ' The timer is disposed even when validation throws, so no handler stays live into the
            ' next test.
            reloj.Dispose()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Every column is typed Object, so rows accept integers, strings and enum values without
    ''' conversion. Any filas passed in become the first rows.
    ''' </summary>
    Private Shared Function Tabla(ByVal columnas As String, ByVal ParamArray filas()() As Object) As DataTable
        Dim DT As New DataTable
        For Each columna As String In columnas.Split(","c)
            DT.Columns.Add(columna, GetType(Object))
        Next
        For Each fila As Object() In filas
            DT.Rows.Add(fila)
        Next
        Return DT
    End Function
End Class
