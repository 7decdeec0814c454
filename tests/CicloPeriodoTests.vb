''' <summary>
''' Checks that Busca_Ciclo_Periodo_Actual_DT maps a date onto the cycle and period rows that
''' Escenario seeds. It reads the resulting private fields by reflection after each call.
''' </summary>
Public Class CicloPeriodoTests

    ''' <summary>
    ''' Reads a private instance field by name through reflection. If the name is misspelt, GetField
    ''' returns Nothing and the GetValue call throws instead of failing an assertion.
    ''' </summary>
    Private Shared Function Campo(ByVal inscribir As CdllInscribirTaller, ByVal nombre As String) As String
        Return CStr(GetType(CdllInscribirTaller).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(inscribir))
    End Function

    <Fact>
    Public Sub Busca_el_ciclo_y_periodo_de_una_fecha()
        Dim escenario As New Escenario
        ' Validar runs first because the CdllInscribirTaller instance is only created inside it.
        escenario.Validar()
        Dim inscribir As CdllInscribirTaller = escenario.inscribir

        ' The seeded ciclo_meses texts put this date in the S1 row of CICLO and the next date in
        ' the S2 row.
        Assert.True(inscribir.Busca_Ciclo_Periodo_Actual_DT(New Date(2025, 9, 15)))
        Assert.Equal("2025-2026", Campo(inscribir, "str_ciclo_actual"))
        Assert.Equal("S1", Campo(inscribir, "str_periodo_actual"))

        Assert.True(inscribir.Busca_Ciclo_Periodo_Actual_DT(New Date(2026, 3, 2)))
        Assert.Equal("2025-2026", Campo(inscribir, "str_ciclo_actual"))
        Assert.Equal("S2", Campo(inscribir, "str_periodo_actual"))

        ' A date matching no seeded row returns False and clears both fields, so values from the
        ' previous call do not survive.
        Assert.False(inscribir.Busca_Ciclo_Periodo_Actual_DT(New Date(2030, 3, 2)))
        Assert.Equal("", Campo(inscribir, "str_ciclo_actual"))
        Assert.Equal("", Campo(inscribir, "str_periodo_actual"))
    End Sub
End Class
