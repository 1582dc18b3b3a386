''' <summary>
''' The rules of the DATE trama validator, as ValidaInserta and Inserta call it.
''' </summary>
Public Class PruebasDetalleFactura

    <Fact>
    Public Sub La_trama_9_corre_un_caracter_los_campos_desde_la_autorizacion()
        ' Authorisation type 01 with a 9-digit number: every later field moves one column right.
        Dim linea9 As String = Poner(Linea("date"), 69, "01").Substring(0, 70) & "123456789" & Linea("date").Substring(78)
        ' linea9 keeps positions 1 to 70, with 01 written at 69 and 70. Nine digits then fill 71
        ' to 79, and the original text follows from position 79 on. The eight characters that were
        ' at 71 to 78 become nine, so every later field sits one column to the right.
        Dim conNueve As New Validador_TEDEF.ValidarDetalleFactura
        ' With True, the shifted line passes (1). All nine digits land in C_NRO_DOC_AUTORI_PRESTA,
        ' and C_FEC_INI_PRESTA still gets the data's start date, which shows that the later fields
        ' were read one column on.
        Dim filas As DataTable = conNueve.ListaDetalleFactura(Archivo(linea9), True)
        Assert.Equal(1, conNueve.PValidaDetalleFactura)
        Assert.Equal("123456789", filas.Rows(0)("C_NRO_DOC_AUTORI_PRESTA"))
        Assert.Equal("20261201", filas.Rows(0)("C_FEC_INI_PRESTA"))

        Dim conOcho As New Validador_TEDEF.ValidarDetalleFactura
        ' The same nine-digit line read with False must fail validation (0).
        conOcho.ListaDetalleFactura(Archivo(linea9), False)
        Assert.Equal(0, conOcho.PValidaDetalleFactura)
    End Sub

    <Fact>
    Public Sub Una_fecha_errada_se_corrige_por_su_campo_y_su_trama()
        ' A day that does not exist in its month is written at position 116. The validator is
        ' expected to report it as row 1, field 20, with that text as sDato and an observation
        ' that starts with the trama name.
        Dim ruta As String = Archivo(Poner(Linea("date"), 116, "20240230"))
        Dim v As New Validador_TEDEF.ValidarDetalleFactura
        v.ListaDetalleFactura(ruta, False)
        Dim errores As DataTable = v.ListaErrores()
        Assert.Equal(0, v.PValidaDetalleFactura)
        Assert.Equal(1, errores.Rows.Count)
        Assert.Equal(1, errores.Rows(0)("iFila"))
        Assert.Equal(20, errores.Rows(0)("iCampo"))
        Assert.Equal("20240230", errores.Rows(0)("sDato"))
        Assert.StartsWith("DATE ", CStr(errores.Rows(0)("OBSERVACIONES")))

        ' The rows of another trama do not correct this one.
        Dim corregidos As DataTable = errores.Copy()
        ' This copy carries a valid date, but its observation is relabelled DDIA, keeping
        ' everything after the five-character prefix. The validator must not apply it to DATE, so
        ' validation still gives 0.
        corregidos.Rows(0)("sDato") = "20240229"
        corregidos.Rows(0)("OBSERVACIONES") = "DDIA " & CStr(corregidos.Rows(0)("OBSERVACIONES")).Substring(5)
        Dim otraTrama As New Validador_TEDEF.ValidarDetalleFactura
        otraTrama.ListaDetalleFactura(ruta, False, corregidos)
        Assert.Equal(0, otraTrama.PValidaDetalleFactura)

        ' Here only sDato changes and the observation keeps DATE. The correction matches by trama
        ' and field, validation passes, and the corrected value replaces the bad one in
        ' C_FEC_INI_PRESTA.
        corregidos = errores.Copy()
        corregidos.Rows(0)("sDato") = "20240229"
        Dim corregido As New Validador_TEDEF.ValidarDetalleFactura
        Dim filas As DataTable = corregido.ListaDetalleFactura(ruta, False, corregidos)
        Assert.Equal(1, corregido.PValidaDetalleFactura)
        Assert.Equal("20240229", filas.Rows(0)("C_FEC_INI_PRESTA"))
    End Sub

    <Fact>
    Public Sub Una_clinica_desconocida_es_un_error_en_cada_trama()
        Dim detalle As New Validador_TEDEF.ValidarDetalleFactura
        ' Position 12 of DATE and DSER, and 37 of DFAC, get a code that the test treats as an
        ' unknown clinic. For DATE the error is expected at field 1, with the RUC as its datum
        ' rather than the code.
        detalle.ListaDetalleFactura(Archivo(Poner(Linea("date"), 12, "00009")), False)
        Assert.Equal(1, detalle.ListaErrores().Rows(0)("iCampo"))
        Assert.Equal(RUC, detalle.ListaErrores().Rows(0)("sDato"))

        Dim factura As New Validador_TEDEF.ValidarFactura
        factura.ListaFactura(Archivo(Poner(Linea("dfac"), 37, "00009")))
        ' For DFAC and DSER, the test only requires the unregistered-clinic text to appear
        ' somewhere in their errors.
        Assert.Contains(factura.ListaErrores().Rows.Cast(Of DataRow), Function(r) CStr(r("OBSERVACIONES")).Contains("La Clínica no esta registrada"))

        Dim servicios As New Validador_TEDEF.ProcedimientosServicios
        servicios.ListaProcedimientos(Archivo(Poner(Linea("dser"), 12, "00009")), False)
        Assert.Contains(servicios.ListaErrores().Rows.Cast(Of DataRow), Function(r) CStr(r("OBSERVACIONES")).Contains("La Clínica no esta registrada"))
    End Sub

End Class
