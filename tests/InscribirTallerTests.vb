Public Class InscribirTallerTests

    <Fact>
    Public Sub Materia_permitida_se_inscribe_con_su_modalidad()
        Dim escenario As New Escenario
        Assert.True(escenario.Validar())
        Assert.Equal(2, escenario.tipo_modalidad)
        Assert.Equal("", escenario.clave_materia_new)
        Assert.Empty(escenario.cajas)
    End Sub

    <Fact>
    Public Sub Materia_aprobada_se_rechaza()
        Dim escenario As New Escenario
        escenario.Kardex(1103, "A", 1, TIPOEXAMEN.ORDINARIO, Escenario.CICLO, "S1", "8")
        Assert.False(escenario.Validar())
        Assert.Equal({"AVISO: Ya tiene Aprobada la Materia"}, escenario.cajas)
        Assert.False(escenario.mostrar_mensaje)
    End Sub
End Class
