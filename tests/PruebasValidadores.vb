''' <summary>
''' The field rules the trama validators share (RUC, sede, payment document number,
''' correlatives, the clinic lookup after corrections) and the DFAC rules of dates, times and
''' amounts, as ValidaInserta and Inserta call them.
''' </summary>
Public Class PruebasValidadores

    ''' <summary>
    ''' Corrections of line 1 as frmListaErrores hands them on: field number and new value, in
    ''' pairs, under the trama's prefix.
    ''' </summary>
    Private Shared Function Correcciones(ByVal trama As String, ByVal ParamArray campoDato() As Object) As DataTable
        ' These columns mirror the error table, so the validators read corrections the same way
        ' they read errors.
        Dim dt As New DataTable
        dt.Columns.Add("iFila", GetType(Integer))
        dt.Columns.Add("iCampo", GetType(Integer))
        dt.Columns.Add("sDato", GetType(String))
        dt.Columns.Add("OBSERVACIONES", GetType(String))
        ' The values are taken in pairs, field then new value, so an odd count would index past
        ' the end. For example, Correcciones("DDIA", 1, RUC) gives the single row 1, 1, RUC, "DDIA
        ' corregido".
        For i As Integer = 0 To campoDato.Length - 1 Step 2
            dt.Rows.Add(1, campoDato(i), campoDato(i + 1), trama & "  corregido")
        Next
        Return dt
    End Function

    <Fact>
    Public Sub Un_RUC_o_una_sede_de_otra_longitud_no_es_valido_en_ninguna_trama()
        Dim diag As New Validador_TEDEF.Diagnosticos
        Dim farm As New Validador_TEDEF.ProductosFarmacia
        Dim odon As New Validador_TEDEF.ServicioOdontologico
        Dim fac As New Validador_TEDEF.ValidarFactura
        ' The RUCs tested are empty, ten characters and twelve characters. The second argument is
        ' the field number: 1 in the detail tramas and 6 in DFAC.
        For Each ruc As String In {"", "2010000000", "201000000011"}
            Assert.False(diag.RucEntidadFactura(ruc, 1), "DDIA " & ruc)
            Assert.False(farm.RucEntidadFactura(ruc, 1), "DFAR " & ruc)
            Assert.False(odon.RucEntidadFactura(ruc, 1), "DDEN " & ruc)
            Assert.False(fac.ValRucFacturador(ruc, 6), "DFAC " & ruc)
        Next
        ' The sedes tested are empty, four characters and six characters. The five-character
        ' "00001" passes below.
        For Each sede As String In {"", "0001", "000011"}
            Assert.False(diag.SedeFActura(sede, 2), "DDIA " & sede)
            Assert.False(farm.SedeFActura(sede, 2), "DFAR " & sede)
            Assert.False(odon.SedeFActura(sede, 2), "DDEN " & sede)
        Next
        ' VB's And does not short-circuit, so every validator still runs when an earlier one
        ' returns False.
        Assert.True(diag.RucEntidadFactura(RUC, 1) And farm.RucEntidadFactura(RUC, 1) And odon.RucEntidadFactura(RUC, 1) And fac.ValRucFacturador(RUC, 6))
        Assert.True(diag.SedeFActura("00001", 2) And farm.SedeFActura("00001", 2) And odon.SedeFActura("00001", 2))
    End Sub

    <Fact>
    Public Sub Un_numero_de_documento_de_pago_que_no_se_separa_en_serie_y_numero_es_un_error()
        Dim diag As New Validador_TEDEF.Diagnosticos
        Dim farm As New Validador_TEDEF.ProductosFarmacia
        Dim serv As New Validador_TEDEF.ProcedimientosServicios
        Dim odon As New Validador_TEDEF.ServicioOdontologico
        Dim fac As New Validador_TEDEF.ValidarFactura
        ' No hyphen, a leading one, a second one and a serie over 32767: each was parsed and threw.
        For Each numero As String In {"00100000123", "-0010000123", "001-000-123", "40000-12345", ""}
            Assert.False(diag.ValNumeroDocPago(numero, 4), "DDIA " & numero)
            Assert.False(farm.NumeroDocPago(numero, 4), "DFAR " & numero)
            Assert.False(serv.NumeroDocPago(numero, 4), "DSER " & numero)
            Assert.False(odon.NumeroDocPago(numero, 4), "DDEN " & numero)
            Assert.False(fac.ValNumeroDocPago(numero, 9), "DFAC " & numero)
        Next
        Assert.True(diag.ValNumeroDocPago(FACTURA_DE_DATOS, 4) And farm.NumeroDocPago(FACTURA_DE_DATOS, 4) And serv.NumeroDocPago(FACTURA_DE_DATOS, 4) And odon.NumeroDocPago(FACTURA_DE_DATOS, 4) And fac.ValNumeroDocPago(FACTURA_DE_DATOS, 9))
        ' After a valid number, Pc_nro_doc_pago holds serie and number without leading zeros:
        ' 001-0000123 becomes "1-123".
        Assert.Equal("1-123", fac.Pc_nro_doc_pago)
    End Sub

    <Fact>
    Public Sub Un_correlativo_con_letras_no_es_valido_y_uno_en_blanco_deja_sus_filas_de_error()
        ' A letter inside the five-character correlative fails the check.
        Assert.False(New Validador_TEDEF.Diagnosticos().CorrelativoAtencion("0001A", 5))

        ' The error rows of a line whose correlative is blank carry 0 for it.
        Dim farm As New Validador_TEDEF.ProductosFarmacia
        ' Blanking the five characters at column 30 fails the DFAR validation (flag 0). The error
        ' row for field 5 stores 0 as the correlative instead of throwing on the blank.
        farm.ListaProductos(Archivo(Poner(Linea("dfar"), 30, "     ")))
        Assert.Equal(0, farm.PValidaProductos)
        Assert.Contains(farm.ListaErrores().Rows.Cast(Of DataRow), Function(r) CInt(r("iCampo")) = 5 And CInt(r("C_NRO_CORRE_PRESTA")) = 0)
        Dim serv As New Validador_TEDEF.ProcedimientosServicios
        ' The DSER line also gets "XX" at column 17. The check looks for its field-3 error row,
        ' which again carries correlative 0.
        serv.ListaProcedimientos(Archivo(Poner(Poner(Linea("dser"), 30, "     "), 17, "XX")), False)
        Assert.Equal(0, serv.PValidaProcedimientos)
        Assert.Contains(serv.ListaErrores().Rows.Cast(Of DataRow), Function(r) CInt(r("iCampo")) = 3 And CInt(r("C_NRO_CORRE_PRESTA")) = 0)
    End Sub

    <Fact>
    Public Sub La_clinica_se_busca_con_el_RUC_corregido_y_una_sede_no_numerica_es_un_error()
        Const OTRO As String = "20100000009"
        Dim diag As New Validador_TEDEF.Diagnosticos
        ' The line carries OTRO, and the correction swaps field 1 for RUC. A flag of 1 shows the
        ' clinic was found with the corrected RUC, not the raw one.
        diag.ListaDiagnostico(Archivo(Poner(Linea("ddia"), 1, OTRO)), Correcciones("DDIA", 1, RUC))
        Assert.Equal(1, diag.pValidaDiagnostico)
        Dim farm As New Validador_TEDEF.ProductosFarmacia
        farm.ListaProductos(Archivo(Poner(Linea("dfar"), 1, OTRO)), Correcciones("DFAR", 1, RUC))
        Assert.Equal(1, farm.PValidaProductos)
        Dim serv As New Validador_TEDEF.ProcedimientosServicios
        serv.ListaProcedimientos(Archivo(Poner(Linea("dser"), 1, OTRO)), False, Correcciones("DSER", 1, RUC))
        Assert.Equal(1, serv.PValidaProcedimientos)
        Dim odon As New Validador_TEDEF.ServicioOdontologico
        odon.ListaServicosOdontologicos(Archivo(Poner(Linea("dden"), 1, OTRO)), Correcciones("DDEN", 1, RUC))
        Assert.Equal(1, odon.PValidaOdontologia)
        Dim fac As New Validador_TEDEF.ValidarFactura
        ' In DFAC the RUC sits at column 26 and is field 6.
        fac.ListaFactura(Archivo(Poner(Linea("dfac"), 26, OTRO)), Correcciones("DFAC", 6, RUC))
        Assert.Equal(1, fac.PValidaFactura)

        ' A sede with a letter matches no clinic; the lookup threw on it.
        Dim conLetra As New Validador_TEDEF.Diagnosticos
        ' The sede is at column 12, and "0000A" must become an error row, not an exception.
        conLetra.ListaDiagnostico(Archivo(Poner(Linea("ddia"), 12, "0000A")))
        Assert.Contains(conLetra.ListaErrores().Rows.Cast(Of DataRow), Function(r) CStr(r("OBSERVACIONES")).Contains("La Clínica no esta registrada"))
    End Sub

    <Fact>
    Public Sub Una_fecha_o_una_hora_imposible_deja_su_fila_de_error()
        Dim fac As New Validador_TEDEF.ValidarFactura
        ' Three lines are checked: hour 25 at column 9, and letters in the dates at columns 1 and
        ' 56. The iFila column numbers the lines from 1.
        fac.ListaFactura(Archivo(Poner(Linea("dfac"), 9, "250000"), Poner(Linea("dfac"), 1, "2026AB01"), Poner(Linea("dfac"), 56, "2026AB01")))
        Dim errores As DataRow() = fac.ListaErrores().Rows.Cast(Of DataRow).ToArray()
        Assert.Contains(errores, Function(r) CInt(r("iFila")) = 1 And CInt(r("iCampo")) = 2 And CStr(r("sDato")) = "250000")
        Assert.Contains(errores, Function(r) CInt(r("iFila")) = 2 And CInt(r("iCampo")) = 1 And CStr(r("sDato")) = "2026AB01")
        Assert.Contains(errores, Function(r) CInt(r("iFila")) = 3 And CStr(r("sDato")) = "2026AB01")

        Dim serv As New Validador_TEDEF.ProcedimientosServicios
        ' The DSER date at column 58 is field 11.
        serv.ListaProcedimientos(Archivo(Poner(Linea("dser"), 58, "2026AB01")), False)
        Assert.Contains(serv.ListaErrores().Rows.Cast(Of DataRow), Function(r) CInt(r("iCampo")) = 11 And CStr(r("sDato")) = "2026AB01")
    End Sub

    <Fact>
    Public Sub Los_montos_de_la_factura_se_comparan_redondeados_y_el_periodo_no_cambia_la_fecha_de_envio()
        ' Mechanism 02: the total is prepactado plus IGV, and the period start date is checked.
        Dim mecanismo02 As String = Poner(Poner(Poner(Linea("dfac"), 64, "02"), 71, "20261115"), 79, "00000000100.00")
        ' 18% of 100.10 is 18.018, which rounds to 18.02, and 100.10 + 18.02 = 118.12. The line
        ' passes only because the amounts are compared after rounding.
        Dim redondeo As String = Poner(Poner(Poner(mecanismo02, 79, "00000000100.10"), 109, "00000000018.02"), 123, "00000000118.12")
        ' Reference type E leaves the IGV blank; the total is the neto alone.
        Dim tipoE As String = Poner(Poner(Poner(Poner(Linea("dfac"), 137, "E"), 138, "001-0000001"), 109, Space(14)), 123, "00000000100.00")
        Dim fac As New Validador_TEDEF.ValidarFactura
        Dim filas As DataTable = fac.ListaFactura(Archivo(mecanismo02, redondeo, tipoE))
        Assert.Equal(0, fac.ListaErrores().Rows.Count)
        Assert.Equal(1, fac.PValidaFactura)
        ' The period start 20261115 is kept in C_FEC_INI_PERI_PACTA, while every row keeps
        ' D_FEC_ENVIO 20261201.
        Assert.Equal({"20261201", "20261201", "20261201"}, filas.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("D_FEC_ENVIO"))).ToArray())
        Assert.Equal("20261115", filas.Rows(0)("C_FEC_INI_PERI_PACTA"))
    End Sub

End Class
