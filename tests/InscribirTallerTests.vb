''' <summary>
''' Valida_Materia_Inscribirla as the enrolment program calls it. The student is of generation 2022,
''' so in 2025-2026 S2 she may take subjects up to level 7.
''' </summary>
Public Class InscribirTallerTests
    ''' <summary>
    ''' The double line break the program puts between parts of its messages. Expected texts built
    ''' with it must match character for character.
    ''' </summary>
    Private Shared ReadOnly SALTO As String = vbNewLine & vbNewLine

    <Fact>
    Public Sub Materia_permitida_se_inscribe_con_su_modalidad()
        Dim escenario As New Escenario
        ' The default case: 1103 pre-registered with state 1 and modality 2 passes, copies
        ' modality 2 out, leaves no revalidated key and shows no box.
        Assert.True(escenario.Validar())
        Assert.Equal(2, escenario.tipo_modalidad)
        Assert.Equal("", escenario.clave_materia_new)
        Assert.Empty(escenario.cajas)
    End Sub

    <Fact>
    Public Sub Consulta_fallida_termina_en_False_sin_mensaje()
        Dim escenario As New Escenario
        ' Dropping requisitos makes one of the library's queries fail. The expected outcome is
        ' False with no box at all.
        escenario.Ejecutar("DROP TABLE requisitos")
        Assert.False(escenario.Validar())
        Assert.Empty(escenario.cajas)
    End Sub

#Region "Plan de estudios"
    <Fact>
    Public Sub Materia_fuera_del_plan_se_rechaza()
        Dim escenario As New Escenario
        ' 1301 has no plan_materias row and an empty DT_MateriaenPlan.
        escenario.Materia(1301)
        Assert.False(escenario.Validar())
        Assert.Equal({"ERROR: NO es posible Inscribirla, la clave de la Materia no EXISTE en tu Plan de Estudios"}, escenario.cajas)
    End Sub

    <Fact>
    Public Sub Materia_revalidada_se_inscribe_con_la_clave_revalidada()
        Dim escenario As New Escenario
        escenario.Materia(1301)
        escenario.PreInscribir(1301, 1, 1)
        ' Revalidation pairs are added in both directions. The expected key is 1103, and the
        ' notice names the plan subject first and the replacing one after the break.
        escenario.DS_DatosInscripcion.Tables(1).Rows.Add(1301, 1103)
        escenario.DS_DatosInscripcion.Tables(1).Rows.Add(1103, 1301)
        Assert.True(escenario.Validar())
        Assert.Equal("1103", escenario.clave_materia_new)
        Assert.Equal({"AVISO: La Materia TALLER DE SINTESIS VII, correspondiente a su Plan de Estudios, ya no se ofrece, pero será revalidada por: " & SALTO & "TALLER HISTORICO"}, escenario.cajas)
    End Sub

    <Fact>
    Public Sub Autorizacion_de_revalidacion_da_la_clave_a_inscribir()
        Dim escenario As New Escenario
        escenario.Materia(1301)
        escenario.PreInscribir(1301, 1, 1)
        ' A database authorisation maps 1301 to 1103 for professor 777, and no DataSet
        ' revalidation rows are added. The same key 1103 is expected.
        escenario.Insertar("autorizaciones_revalidadas", 1, Escenario.ALUMNO, Escenario.CICLO, Escenario.PERIODO, 1301, 1103, 777, "2026-01-10")
        Assert.True(escenario.Validar())
        Assert.Equal("1103", escenario.clave_materia_new)
    End Sub

    <Fact>
    Public Sub Materia_aprobada_se_rechaza()
        Dim escenario As New Escenario
        ' An approved attempt of 1103 gives a notice. The program is also expected to set
        ' mostrar_mensaje to False.
        escenario.Kardex(1103, "A", 1, TIPOEXAMEN.ORDINARIO, Escenario.CICLO, "S1", "8")
        Assert.False(escenario.Validar())
        Assert.Equal({"AVISO: Ya tiene Aprobada la Materia"}, escenario.cajas)
        Assert.False(escenario.mostrar_mensaje)
    End Sub
#End Region

#Region "Materia ya inscrita"
    <Theory>
    <InlineData("Yes", True, False)>
    <InlineData("No", False, True)>
    Public Sub Inscrita_en_el_mismo_grupo_pregunta_si_se_elimina(ByVal respuesta As String, ByVal eliminar As Boolean, ByVal presiono_no As Boolean)
        Dim escenario As New Escenario
        ' The inscribed row matches the default gpo_new, so the program asks whether to delete.
        ' "Yes" sets eliminar_inscripcion and "No" sets presiono_no_eliminar. Both return False.
        escenario.DT_DatosMatInscrita.Rows.Add(1103, "001", 777, 7, "Arq. Maria Gomez")
        escenario.respuestas.Enqueue(respuesta)
        Assert.False(escenario.Validar())
        Assert.Equal("1103_001_777_7", escenario.gpo_ins)
        Assert.Equal({"AVISO: Tiene la Materia inscrita en este grupo " & SALTO & "PROFESOR: Arq. Maria Gomez" & SALTO & vbNewLine & "¿ Desea Eliminarla ?"}, escenario.cajas)
        Assert.Equal(eliminar, escenario.eliminar_inscripcion)
        Assert.Equal(presiono_no, escenario.presiono_no_eliminar)
        Assert.False(escenario.actualizar_inscripcion)
    End Sub

    <Fact>
    Public Sub Inscrita_en_otro_grupo_pregunta_si_se_cambia_al_del_nuevo_profesor()
        Dim escenario As New Escenario
        escenario.DT_DatosMatInscrita.Rows.Add(1103, "001", 777, 7, "Arq. Maria Gomez")
        ' A group of professor 778 differs from the inscribed one, so the question becomes a
        ' change of group. "Yes" sets actualizar_inscripcion.
        escenario.gpo_new = "1103_002_778_7"
        escenario.respuestas.Enqueue("Yes")
        Assert.False(escenario.Validar())
        Assert.Single(escenario.cajas)
        Assert.EndsWith("PROFESOR: Arq. Maria Gomez" & SALTO & vbNewLine & "¿ Desea Inscribirla en este nuevo Grupo ?" & SALTO & "PROFESOR : Arq. Pedro Ruiz", escenario.cajas(0))
        Assert.True(escenario.actualizar_inscripcion)
        Assert.False(escenario.eliminar_inscripcion)
    End Sub
#End Region

#Region "Nivel"
    <Fact>
    Public Sub Materia_de_nivel_mayor_se_rechaza_sin_autorizacion()
        Dim escenario As New Escenario
        ' 1104 is level 8, above the level 7 allowed to generation 2022.
        escenario.Materia(1104)
        Assert.False(escenario.Validar())
        Assert.Equal({"ERROR: NO es posible inscribir la Materia: TALLER DE SINTESIS VIII" & SALTO & "porque solamente puede llevar materias hasta el NIVEL: 7"}, escenario.cajas)
    End Sub

    <Fact>
    Public Sub Materia_de_nivel_mayor_pasa_con_autorizacion()
        Dim escenario As New Escenario
        escenario.Materia(1104)
        ' Approving 1103, pre-registering 1104 and authorising it together let level 8 pass with
        ' no box. The authorisation text starts with the professor, the materia column and the
        ' key.
        escenario.Kardex(1103, "A", 1, TIPOEXAMEN.ORDINARIO, Escenario.CICLO, "S1", "9")
        escenario.PreInscribir(1104, 1, 1)
        escenario.Autorizar(1104)
        Assert.True(escenario.Validar())
        Assert.Empty(escenario.cajas)
        Assert.StartsWith("Arq. Maria Gomez autorizó inscribir la Materia TALLER de clave 1104", escenario.cadena_autorizada)
    End Sub

    <Fact>
    Public Sub Materia_DUI_de_nivel_mayor_pasa()
        Dim escenario As New Escenario
        ' 1201 is also level 8 but of type 2 in area DUI. The test expects it to pass with no
        ' level box.
        escenario.Materia(1201)
        escenario.PreInscribir(1201, 1, 1)
        Assert.True(escenario.Validar())
        Assert.Empty(escenario.cajas)
    End Sub

    <Fact>
    Public Sub Alumno_de_intercambio_no_pasa_por_nivel_ni_requisitos()
        Dim escenario As New Escenario
        escenario.Materia(1104)
        escenario.PreInscribir(1104, 1, 1)
        ' With INTERCAMBIO, 1104 passes even though 1103 is not approved.
        escenario.tipo_ingreso = CdllInscribirTaller.TINGRESO.INTERCAMBIO
        Assert.True(escenario.Validar())
        Assert.Empty(escenario.cajas)
    End Sub
#End Region

#Region "Requisitos y oportunidades"
    <Fact>
    Public Sub Requisito_no_aprobado_se_lista_en_el_rechazo()
        Dim escenario As New Escenario
        ' Generation 2021 raises the allowed level, so 1104 gets past the level check and fails on
        ' its requisite 1103.
        escenario.generacion = 2021
        escenario.Materia(1104)
        escenario.PreInscribir(1104, 1, 1)
        Assert.False(escenario.Validar())
        Assert.Equal({"ERROR: NO se puede inscribir la Materia   " & SALTO & "porque FALTA la materia requisito:    TALLER DE SINTESIS VII" & SALTO}, escenario.cajas)
    End Sub

    <Fact>
    Public Sub Requisito_no_aprobado_pasa_con_autorizacion()
        Dim escenario As New Escenario
        escenario.generacion = 2021
        escenario.Materia(1104)
        ' 1104 is not pre-registered here, yet the authorisation is expected to let it pass, with
        ' a notice quoting cadena_autorizada.
        escenario.Autorizar(1104)
        Assert.True(escenario.Validar())
        Assert.Equal({"AVISO: Tiene una autorización  " & SALTO & escenario.cadena_autorizada}, escenario.cajas)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Sin_oportunidades_solo_pasa_con_autorizacion(ByVal autorizada As Boolean)
        Dim escenario As New Escenario
        ' Removing the database pre-registration leaves 1103 with two failed attempts, numbered 1
        ' and 2. Only an authorisation turns the result into True.
        escenario.Ejecutar("DELETE FROM preinscripciones")
        escenario.Kardex(1103, "R", 1, TIPOEXAMEN.ORDINARIO, "2024-2025", "S2", "5")
        escenario.Kardex(1103, "R", 2, TIPOEXAMEN.ORDINARIO, Escenario.CICLO, "S1", "5")
        If autorizada Then escenario.Autorizar(1103)
        Assert.Equal(autorizada, escenario.Validar())
        If autorizada Then
            Assert.Equal({"AVISO: TIENE UNA AUTORIZACION.-" & SALTO & escenario.cadena_autorizada}, escenario.cajas)
        Else
            Assert.Equal({"AVISO: Ya NO puedes inscribir la Materia, se agotaron las oportunidades de CURSARLA" & SALTO & "Hace falta tener la autorización para inscribirla"}, escenario.cajas)
        End If
    End Sub
#End Region

#Region "Pre-inscripcion"
    <Fact>
    Public Sub Materia_sin_preinscripcion_se_rechaza()
        Dim escenario As New Escenario
        ' Only the program's table is cleared; the database row stays.
        escenario.DT_Materias_Pre_Inscritas.Clear()
        Assert.False(escenario.Validar())
        Assert.Equal({"ERROR: No puede inscribir la Materia   " & SALTO & "Debería haberla Pre-Inscrito   "}, escenario.cajas)
    End Sub

    <Fact>
    Public Sub Preinscripcion_no_autorizada_se_rechaza()
        Dim escenario As New Escenario
        ' A pre-registration in state 0 rather than 1 is expected to be refused.
        escenario.DT_Materias_Pre_Inscritas.Rows(0)("id_edo_preinscripcion") = 0
        Assert.False(escenario.Validar())
        Assert.Equal({"ERROR: No puede inscribir la Materia   " & SALTO & "Es necesario que sea Autorizada su PREINSCRIPCION  "}, escenario.cajas)
    End Sub
#End Region

#Region "Servicio social"
    ''' <summary>
    ''' Generation 2021 is expected at level 9 in 2025-2026 S2.
    ''' </summary>
    Private Shared Function Servicio_Social() As Escenario
        Dim escenario As New Escenario
        ' Generation 2021 puts level 9, the level of social service, within reach.
        escenario.generacion = 2021
        escenario.Materia(1105)
        escenario.PreInscribir(1105, 1, 1)
        Return escenario
    End Function

    <Fact>
    Public Sub Servicio_social_sin_Taller_VIII_se_rechaza()
        Dim escenario As Escenario = Servicio_Social()
        Assert.False(escenario.Validar())
        ' Two boxes are expected in order: the missing Taller VIII warning, then a general error.
        Assert.Equal({"AVISO: Debe tener INSCRITA o APROBADA la Materia: Taller VIII", "ERROR: FALTAN DATOS PARA LOGRAR LA INSCRIPCION DEL ALUMNO"}, escenario.cajas)
    End Sub

    <Fact>
    Public Sub Servicio_social_en_nivel_9_con_creditos_completos_pasa()
        Dim escenario As Escenario = Servicio_Social()
        ' 60 less Taller X (10) and social service (20) leaves 30; Taller V to VII give 36.
        escenario.Ejecutar("UPDATE planes_estudio SET total_creditos = @p0", 60)
        ' Approving 1103 raises the approved workshop credits to 36.
        escenario.Kardex(1103, "A", 1, TIPOEXAMEN.ORDINARIO, Escenario.CICLO, "S1", "9")
        Assert.True(escenario.Validar())
        Assert.Empty(escenario.cajas)
    End Sub

    <Fact>
    Public Sub Servicio_social_cuenta_los_creditos_preinscritos()
        Dim escenario As Escenario = Servicio_Social()
        ' Approved 24 of 30; Taller VII and VIII and social service pre-registered add 44.
        escenario.Ejecutar("UPDATE planes_estudio SET total_creditos = @p0, creditos_obligatorios = @p1", 60, 50)
        ' Pre-registering 1104 adds its 12 credits to those counted.
        escenario.PreInscribir(1104, 1, 1)
        Assert.True(escenario.Validar())
        Assert.Empty(escenario.cajas)
    End Sub

    <Fact>
    Public Sub Servicio_social_con_mas_de_cuatro_preinscritas_se_rechaza()
        Dim escenario As Escenario = Servicio_Social()
        ' With 1103 from New and 1105 from Servicio_Social, these three make five
        ' pre-registrations. Only the first box is checked.
        For Each clave As Integer In {1104, 1106, 1201}
            escenario.PreInscribir(clave, 1, 1)
        Next
        Assert.False(escenario.Validar())
        Assert.Equal("AVISO: NO es permitido Inscribir mas de 5 Materias incluido SERVICIO SOCIAL", escenario.cajas(0))
    End Sub
#End Region
End Class
