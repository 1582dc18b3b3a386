''' <summary>
''' Procesar on lotes whose DATE rows carry a claim (authorisation type "01" and its number): the
''' claim lookup in Informix (stro), the fallback to VTIME, and the per-row choices of
''' frmDecidirPorLote that Inserta reads back. data/lote_siniestros holds invoice 001-0000123
''' with claim 04000001 (Informix, ramo 61), 001-0000124 with 04000002 (Informix, ramo 66,
''' sección 14) and 001-0000125 with 05000002 (VTIME only, ramo 66).
''' </summary>
Public Class PruebasSiniestros

    ''' <summary>
    ''' Elegir builds the handler that the Guion runs when frmDecidirPorLote opens. It writes the
    ''' i-th action into Column1 of grid row i, then clicks Aceptar so processing goes on with those
    ''' choices. The actions must be given in the grid's row order, and there must be no more
    ''' actions than rows.
    ''' </summary>
    Private Shared Function Elegir(ByVal ParamArray acciones() As String) As Action(Of Form)
        Return Sub(f)
                   Dim grilla As DataGridView = DirectCast(f, Validador_TEDEF.frmDecidirPorLote).DataGridView1
                   For i As Integer = 0 To acciones.Length - 1
                       grilla("Column1", i).Value = acciones(i)
                   Next
                   DirectCast(f, Validador_TEDEF.frmDecidirPorLote).btnAceptar.PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Detalle takes the first detalle_factura row for a payment document and correlative, and
    ''' joins seccion, poliza and certificado with "|". An empty poliza and certificado give "10||".
    ''' With no matching row, Rows(0) throws and the test fails.
    ''' </summary>
    Private Shared Function Detalle(ByVal factura As String, ByVal correla As Integer) As String
        Dim fila As DataRow = Filas("Oracle", "select seccion, nro_poliza, nro_certificado from detalle_factura where c_nro_doc_pago = :p0 and i_nro_correla_presta = :p1", factura, correla).Rows(0)
        Return String.Join("|", fila.ItemArray.Select(Function(v) v.ToString))
    End Function

    <Fact>
    Public Sub Cada_fila_con_siniestro_de_otro_ramo_se_carga_segun_su_accion()
        Limpiar()
        Dim zip As String = Crear("0000201", FACTURA_DE_DATOS, datos:="lote_siniestros")
        Dim g As New Guion
        Dim pendientes As New List(Of String)
        ' Before choosing, the handler records every row the form offers as
        ' NRO_DOC|RAMO_LP|SECCION_LP|POLIZA_LP|CERTIF_LP|RAMO_USUARIO, so the test can check what
        ' was asked.
        g.Cuando("frmDecidirPorLote", Sub(f)
                                          Dim grilla As DataGridView = DirectCast(f, Validador_TEDEF.frmDecidirPorLote).DataGridView1
                                          For i As Integer = 0 To grilla.Rows.Count - 1
                                              pendientes.Add(String.Join("|", {"NRO_DOC", "RAMO_LP", "SECCION_LP", "POLIZA_LP", "CERTIF_LP", "RAMO_USUARIO"}.Select(Function(c) grilla(c, i).Value.ToString)))
                                          Next
                                          ' Row 0 keeps the user's ramo and rows 1 to 3 take the
                                          ' ramo of the claim.
                                          Elegir("2-Usar RAMO indicado por Usuario", "1-Usar RAMO a partir de SINIESTRO", "1-Usar RAMO a partir de SINIESTRO", "1-Usar RAMO a partir de SINIESTRO")(f)
                                      End Sub)
        g.Procesar("61")

        ' Only invoices 124 and 125 reach the form, each with two rows, because their claims are
        ' ramo 66 while processing runs under 61. For example, row 0 reads document 1-124, claim
        ' ramo 66, sección 14, póliza 1004567, certificado 4 and user ramo 61.
        Assert.Equal({"1-124|66|14|1004567|4|61", "1-124|66|14|1004567|4|61", "1-125|66|14|3004567|2|61", "1-125|66|14|3004567|2|61"}, pendientes)
        Assert.Equal("1", PruebasProcesar.Estado(zip))
        Assert.Equal("10|1001234|3", Detalle("1-123", 1))
        ' Correlative 1 of 124 chose the user's ramo: it gets sección 10 and no póliza or
        ' certificado.
        Assert.Equal("10||", Detalle("1-124", 1))
        ' Correlative 2 of 124 took the claim's sección, póliza and certificado.
        Assert.Equal("14|1004567|4", Detalle("1-124", 2))
        Assert.Equal(14, CInt(Filas("Oracle_2", "select seccion from intrfaz_coa where nmro_dcmnto = :p0", "124").Rows(0)(0)))
        ' The claim of 125 exists only in VTIME, and its data still reaches detalle_factura.
        Assert.Equal("14|3004567|2", Detalle("1-125", 1))
    End Sub

    <Fact>
    Public Sub Un_siniestro_que_solo_tiene_VTIME_toma_su_ramo()
        Limpiar()
        Crear("0000202", "001-0000202", Sub(t, l)
                                            For i As Integer = 0 To l.Count - 1
                                                ' Every DATE line gets authorisation type 01 and
                                                ' claim 05000001 at column 69.
                                                If t = "date" Then l(i) = Poner(l(i), 69, "0105000001")
                                            Next
                                        End Sub)
        Dim g As New Guion
        g.Procesar("61")

        ' Claim 05000001 appears only in VTIME, yet the row is loaded with sección 10, póliza
        ' 2001234 and certificado 1.
        Assert.Equal("10|2001234|1", Detalle("1-202", 1))
    End Sub

    <Fact>
    Public Sub Rechazar_una_fila_rechaza_el_lote_en_TEDEF_y_en_INSUNIX()
        Limpiar()
        ' Invoice 203 (authorisation 99) is loaded before the claim row of invoice 204 rejects.
        Dim zip As String = Crear("0000203", "001-0000203", Sub(t, l)
                                                                ' Each line is copied as invoice 204, and only the
                                                                ' DATE copies get claim 04000002. Invoice 203 keeps
                                                                ' its own authorisation, so only 204's rows go to
                                                                ' the form.
                                                                Dim otra = l.Select(Function(x) x.Replace("001-0000203", "001-0000204")).ToList()
                                                                If t = "date" Then otra = otra.Select(Function(x) Poner(x, 69, "0104000002")).ToList()
                                                                l.AddRange(otra)
                                                            End Sub)
        Dim g As New Guion
        ' Choosing Rechazar on the last row rejects the whole lote.
        g.Cuando("frmDecidirPorLote", Elegir("2-Usar RAMO indicado por Usuario", "2-Usar RAMO indicado por Usuario", "2-Usar RAMO indicado por Usuario", "3-Devolver/Rechazar Lote"))
        g.Procesar("61")

        ' The rejection is not reported as a load failure. Invoice 203 is undone in both
        ' databases, the state becomes "2" and the zip is back in Por_Procesar.
        Assert.DoesNotContain(g.Mensajes, Function(m) m.StartsWith("Problemas al cargar el lote"))
        Assert.Equal(0, PruebasProcesar.Cuenta("Oracle", "factura", "1-203"))
        Assert.Equal(0, PruebasProcesar.Cuenta("Oracle_2", "intrfaz_coa", "203"))
        Assert.Equal("2", PruebasProcesar.Estado(zip))
        Assert.True(File.Exists(Path.Combine(Ruta(), "Por_Procesar", zip)))
    End Sub

End Class
