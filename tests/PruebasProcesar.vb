''' <summary>
''' Procesar in the main window, end to end: ValidaInserta.Insert, frmListaErrores,
''' frmDecidirPorLote and Inserta.Insert as frmLotesPendientes joins them.
''' </summary>
Public Class PruebasProcesar

    ''' <summary>
    ''' Decidir builds the action Guion queues for frmDecidirPorLote: check chkAccion, select opt1,
    ''' opt2 or opt3 by number, and accept. Any other number leaves the options as the dialog had
    ''' them.
    ''' </summary>
    Private Shared Function Decidir(ByVal opcion As Integer) As Action(Of Form)
        Return Sub(f)
                   Dim dlg = DirectCast(f, Validador_TEDEF.frmDecidirPorLote)
                   dlg.chkAccion.Checked = True
                   Select Case opcion
                       Case 1 : dlg.opt1.Checked = True
                       Case 2 : dlg.opt2.Checked = True
                       Case 3 : dlg.opt3.Checked = True
                   End Select
                   dlg.btnAceptar.PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Estado returns the zip's vc_estado, or an empty string when the zip was never registered.
    ''' These tests expect 0 after structure errors, 1 once loaded and 2 when rejected or left
    ''' unloaded.
    ''' </summary>
    Friend Shared Function Estado(ByVal zip As String) As String
        Dim dt As DataTable = Filas("Oracle", "select vc_estado from archivosprocesados where nombrefile = :p0", zip)
        Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0).ToString)
    End Function

    ''' <summary>
    ''' Cuenta looks up tables in Oracle_2 by nmro_dcmnto and the others by c_nro_doc_pago. The
    ''' table name is joined into the SQL text, while the document number goes in as :p0.
    ''' </summary>
    Friend Shared Function Cuenta(ByVal base As String, ByVal tabla As String, ByVal factura As String) As Integer
        Return CInt(Filas(base, "select count(*) from " & tabla & " where " & If(base = "Oracle_2", "nmro_dcmnto = :p0", "c_nro_doc_pago = :p0"), factura).Rows(0)(0))
    End Function

    <Fact>
    Public Sub Un_lote_valido_se_valida_y_se_carga()
        Limpiar()
        ' Invoice 001-0000101 is expected to be stored as 1-101 in the invoice tables and as 101
        ' in the intrfaz tables, which is how the counts below look it up.
        Dim zip As String = Crear("0000101", "001-0000101")
        Dim g As New Guion
        ' items starts at -1, so a despues that never ran cannot pass as an emptied list.
        Dim pendientes As Integer = 0, items As Integer = -1
        g.Cuando("frmDecidirPorLote", Sub(f)
                                          pendientes = DirectCast(f, Validador_TEDEF.frmDecidirPorLote).DataGridView1.Rows.Count
                                          Decidir(2)(f)
                                      End Sub)
        ' despues reads the list after processing. A loaded lote must be gone from it, so 0 items
        ' are expected.
        g.Procesar("61", despues:=Sub(v) items = v.ListView1.Items.Count)

        Assert.Equal(2, pendientes)
        Assert.Equal("1", Estado(zip))
        Assert.Equal(1, Cuenta("Oracle", "factura", "1-101"))
        Assert.Equal("837", Filas("Oracle", "select c_nro_recep_eps from factura where c_nro_doc_pago = :p0", "1-101").Rows(0)(0))
        Assert.Equal(2, CInt(Filas("Oracle", "select count(*) from detalle_factura where c_nro_doc_pago = :p0 and seccion = '10'", "1-101").Rows(0)(0)))
        Assert.Equal(1, Cuenta("Oracle", "productos", "1-101"))
        Assert.Equal(1, Cuenta("Oracle", "detalle_diagnostico", "1-101"))
        Assert.Equal(1, Cuenta("Oracle", "servicios_procedimientos", "1-101"))
        ' The interface row is expected with flag_crga 0, and a matching row in Oracle_2's
        ' intrfaz_coa.
        Assert.Equal(1, CInt(Filas("Oracle", "select count(*) from intrfaz_coa_tedef where nmro_dcmnto = '101' and flag_crga = 0").Rows(0)(0)))
        Assert.Equal(1, Cuenta("Oracle_2", "intrfaz_coa", "101"))
        ' A loaded zip is expected to end up in Comprimidos.
        Assert.True(File.Exists(Path.Combine(Ruta(), "Comprimidos", zip)))
        Assert.Equal(0, items)
        Assert.Contains("Proceso terminado.", g.Mensajes)
    End Sub

    <Fact>
    Public Sub Aceptar_sin_accion_se_rechaza_y_Cancelar_no_carga_el_lote()
        Limpiar()
        Dim zip As String = Crear("0000102", "001-0000102")
        Dim g As New Guion
        ' Two actions queued under one name run in order. The first accepts with no action chosen,
        ' which the program must refuse with the message asserted below while keeping the dialog
        ' open. The second cancels, so the lote is not loaded.
        g.Cuando("frmDecidirPorLote", Sub(f) DirectCast(f, Validador_TEDEF.frmDecidirPorLote).btnAceptar.PerformClick())
        g.Cuando("frmDecidirPorLote", Sub(f) DirectCast(f, Validador_TEDEF.frmDecidirPorLote).btnCancelar.PerformClick())
        Dim color As Color
        ' The only item's ForeColor is read after processing. A lote that was not loaded is
        ' expected in red, with estado 2, and still in Por_Procesar.
        g.Procesar("61", despues:=Sub(v) color = v.ListView1.Items(0).ForeColor)

        Assert.Contains("Debe indicar una acción a tomar en la file 1", g.Mensajes)
        Assert.Equal(0, Cuenta("Oracle", "factura", "1-102"))
        Assert.Equal("2", Estado(zip))
        Assert.True(File.Exists(Path.Combine(Ruta(), "Por_Procesar", zip)))
        Assert.Equal(Color.Red, color)
    End Sub

    <Fact>
    Public Sub La_opcion_3_para_todos_rechaza_el_lote()
        Limpiar()
        ' A DDEN error does not stop the invoices, so the lote reaches frmDecidirPorLote and its
        ' error report goes out with the rejection.
        Dim zip As String = Crear("0000103", "001-0000103", Sub(t, l) If t = "dden" Then l(0) = Poner(l(0), 40, "X"), {"dfac", "date", "dfar", "ddia", "dser", "dden"})
        Dim antes As Integer = Correos().Length
        Dim g As New Guion
        ' Both dialogs are expected: frmListaErrores first, which is cancelled, then
        ' frmDecidirPorLote, which is answered with option 3.
        g.Cuando("frmListaErrores", Sub(f) DirectCast(f, Validador_TEDEF.frmListaErrores).btnCancelar.PerformClick())
        g.Cuando("frmDecidirPorLote", Decidir(3))
        Dim color As Color
        g.Procesar("61", despues:=Sub(v) color = v.ListView1.Items(0).ForeColor)

        Assert.Equal(0, Cuenta("Oracle", "factura", "1-103"))
        Assert.Equal(0, Cuenta("Oracle", "detalle_factura", "1-103"))
        Assert.Equal(0, Cuenta("Oracle_2", "intrfaz_coa", "103"))
        Assert.Equal("2", Estado(zip))
        Assert.True(File.Exists(Path.Combine(Ruta(), "Por_Procesar", zip)))
        Assert.Equal(Color.Red, color)
        ' The rejection mail is recognised by LOTE_RECHAZADO in its text.
        Assert.Contains(Correos().Skip(antes), Function(m) m.Contains("LOTE_RECHAZADO"))
    End Sub

    <Fact>
    Public Sub Un_lote_con_errores_se_informa_y_la_correccion_lo_valida()
        Limpiar()
        ' The first DATE line gets a day that does not exist in its month, at position 116, so
        ' frmListaErrores opens with one error.
        Dim zip As String = Crear("0000104", "001-0000104", Sub(t, l) If t = "date" Then l(0) = Poner(l(0), 116, "20240230"))
        Dim antes As Integer = Correos().Length
        Dim g As New Guion
        Dim campo As Object = Nothing, dato As Object = Nothing
        ' The action records field and datum before the edit, then types a valid date into the
        ' grid's sDato cell and accepts. It edits the current cell, as a user would.
        g.Cuando("frmListaErrores", Sub(f)
                                        Dim grilla As DataGridView = DirectCast(f, Validador_TEDEF.frmListaErrores).DataGridView1
                                        campo = grilla.Rows(0).Cells("iCampo").Value
                                        dato = grilla.Rows(0).Cells("sDato").Value
                                        grilla.CurrentCell = grilla.Rows(0).Cells("sDato")
                                        grilla.CurrentCell.Value = "20240229"
                                        DirectCast(f, Validador_TEDEF.frmListaErrores).btnAceptar.PerformClick()
                                    End Sub)
        g.Cuando("frmDecidirPorLote", Decidir(2))
        g.Procesar("61")

        Assert.Equal(20, campo)
        Assert.Equal("20240230", dato)
        ' Errors are expected in a file under Errores, in a folder named as the zip without .zip,
        ' and as one row in the errores table. Both are expected even though the correction later
        ' lets the lote load with estado 1.
        Dim errores As String() = Directory.GetFiles(Path.Combine(Ruta(), "Errores", Path.GetFileNameWithoutExtension(zip)))
        Assert.Contains("ERR DATE", File.ReadAllText(errores(0)))
        Assert.Equal(1, CInt(Filas("Oracle", "select count(*) from errores where nombrefile = :p0", zip).Rows(0)(0)))
        Dim nuevos As String() = Correos().Skip(antes).ToArray()
        ' The clinic's billing address is expected to get the ERRORES_VALIDACION report, and a
        ' second, medical-audit address is expected to get a mail as well.
        Assert.Contains(nuevos, Function(m) m.Contains("facturacion@clinica-sanmarcos.local") And m.Contains("ERRORES_VALIDACION"))
        Assert.Contains(nuevos, Function(m) m.Contains("auditoria.medica@clinica-sanmarcos.local"))
        Assert.Equal("1", Estado(zip))
        ' detalle_factura is expected to hold the corrected date for correlative 1, not the one in
        ' the file.
        Assert.Equal("2024-02-29", CDate(Filas("Oracle", "select c_fec_ini_presta from detalle_factura where c_nro_doc_pago = :p0 and i_nro_correla_presta = 1", "1-104").Rows(0)(0)).ToString("yyyy-MM-dd"))
    End Sub

    <Fact>
    Public Sub Cancelar_la_correccion_deja_el_lote_como_estaba()
        Limpiar()
        Dim zip As String = Crear("0000105", "001-0000105", Sub(t, l) If t = "date" Then l(0) = Poner(l(0), 116, "20240230"))
        Dim g As New Guion
        ' Only frmListaErrores is answered. If frmDecidirPorLote opened after the cancel, nothing
        ' would answer it and Correr would time out after a minute.
        g.Cuando("frmListaErrores", Sub(f) DirectCast(f, Validador_TEDEF.frmListaErrores).btnCancelar.PerformClick())
        g.Procesar("61")

        Assert.Contains(g.Mensajes, Function(m) m.StartsWith("EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES"))
        Assert.Equal(0, Cuenta("Oracle", "factura", "1-105"))
        Assert.Equal("2", Estado(zip))
        Assert.True(File.Exists(Path.Combine(Ruta(), "Por_Procesar", zip)))
    End Sub

    <Fact>
    Public Sub Una_trama_que_falta_es_un_error_de_estructura()
        Limpiar()
        ' ddia is left out, so the zip holds only four tramas. No dialog action is queued, because
        ' the structure check is expected to stop the lote before any of them.
        Dim zip As String = Crear("0000106", "001-0000106", tramas:={"dfac", "date", "dfar", "dser"})
        Dim antes As Integer = Correos().Length
        Dim g As New Guion
        g.Procesar("61")

        Assert.Contains("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", g.Mensajes)
        Dim errores As String() = Directory.GetFiles(Path.Combine(Ruta(), "Errores", Path.GetFileNameWithoutExtension(zip)))
        ' The log line is expected to start with 01, two spaces, the RUC and 00001. The misnamed
        ' trama in the next test gives 02 in the same place.
        Assert.Contains("01  " & RUC & " 00001", File.ReadAllText(errores(0)))
        Assert.Contains("NO EXISTE TRAMA Disgnosticos (DDIA TXT).", File.ReadAllText(errores(0)))
        Assert.Contains(Correos().Skip(antes), Function(m) m.Contains("facturacion@clinica-sanmarcos.local"))
        ' The zip is left registered with structure errors, not ended by an exception.
        Assert.DoesNotContain(g.Mensajes, Function(m) m.StartsWith("Problemas al cargar el lote"))
        ' Estado 0 here marks a zip registered with structure errors, and it stays in Por_Procesar
        ' for another try.
        Assert.Equal("0", Estado(zip))
        Assert.True(File.Exists(Path.Combine(Ruta(), "Por_Procesar", zip)))

        ' Inserta's own checks leave such a zip the same way.
        File.Move(Path.Combine(Ruta(), "Por_Procesar", zip), Path.Combine(Ruta(), "Comprimidos", zip))
        Dim g2 As New Guion
        Dim cargado As Boolean = True
        ' The zip is moved to Comprimidos first, then Inserta.Insert is called directly with the
        ' clinic name. It must return False, keep estado 0 and leave the zip back in Por_Procesar.
        g2.Correr(Sub() cargado = New Validador_TEDEF.Inserta().Insert("CLINICA EJEMPLO SAN MARCOS", zip, Nothing, False, 0))
        Assert.False(cargado)
        Assert.DoesNotContain(g2.Mensajes, Function(m) m.StartsWith("Problemas al cargar el lote"))
        Assert.Equal("0", Estado(zip))
        Assert.True(File.Exists(Path.Combine(Ruta(), "Por_Procesar", zip)))
    End Sub

    <Fact>
    Public Sub Una_trama_mal_nombrada_es_un_error_de_estructura()
        Limpiar()
        ' Only the ddia file is renamed, with its lote number swapped to 0000999, so its name no
        ' longer matches the zip's lote.
        Dim zip As String = Crear("0000107", "001-0000107", nombre:=Function(a) If(a.StartsWith("ddia"), a.Replace("0000107", "0000999"), a))
        Dim g As New Guion
        g.Procesar("61")

        Dim errores As String() = Directory.GetFiles(Path.Combine(Ruta(), "Errores", Path.GetFileNameWithoutExtension(zip)))
        Assert.Contains("02  " & RUC & " 00001", File.ReadAllText(errores(0)))
        Assert.Contains("VERIFICAR NOMBRE (DDIA TXT)", File.ReadAllText(errores(0)))
        Assert.DoesNotContain(g.Mensajes, Function(m) m.StartsWith("Problemas al cargar el lote"))
        Assert.Equal("0", Estado(zip))
    End Sub

    <Fact>
    Public Sub Un_lote_con_DDEN_carga_sus_servicios_odontologicos_y_un_error_en_DDEN_no_lo_deja_cargar()
        ' Both halves use these six tramas, dden included.
        Dim tramas As String() = {"dfac", "date", "dfar", "ddia", "dser", "dden"}
        Limpiar()
        Crear("0000112", "001-0000112", tramas:=tramas)
        Dim g As New Guion
        g.Cuando("frmDecidirPorLote", Decidir(2))
        g.Procesar("61")
        Assert.Equal(1, Cuenta("Oracle", "servicios_odontologicos", "1-112"))

        ' Limpiar runs between the halves, so the second Procesar lists only lote 0000113.
        Limpiar()
        ' Position 40 of the first DDEN line gets an X. Option 2 is queued, but the cancelled
        ' error list is expected to keep the lote from loading.
        Dim zip As String = Crear("0000113", "001-0000113", Sub(t, l) If t = "dden" Then l(0) = Poner(l(0), 40, "X"), tramas)
        Dim conError As New Guion
        conError.Cuando("frmListaErrores", Sub(f) DirectCast(f, Validador_TEDEF.frmListaErrores).btnCancelar.PerformClick())
        conError.Cuando("frmDecidirPorLote", Decidir(2))
        conError.Procesar("61")
        Assert.Equal(0, Cuenta("Oracle", "factura", "1-113"))
        Assert.Equal("2", Estado(zip))
    End Sub

    <Fact>
    Public Sub No_a_seguir_procesando_deja_el_resto_de_lotes()
        Limpiar()
        ' Both lotes carry the same bad date. Only one frmListaErrores action is queued, because
        ' the No answer is expected to stop processing after the first lote.
        Dim lotes As String() = {Crear("0000108", "001-0000108", Sub(t, l) If t = "date" Then l(0) = Poner(l(0), 116, "20240230")),
                                 Crear("0000109", "001-0000109", Sub(t, l) If t = "date" Then l(0) = Poner(l(0), 116, "20240230"))}
        Dim g As New Guion
        g.Cuando("frmListaErrores", Sub(f) DirectCast(f, Validador_TEDEF.frmListaErrores).btnCancelar.PerformClick())
        ' The box whose text contains this question is answered No. Every other message box still
        ' gets Yes or OK.
        g.Respuestas("¿Desea seguir procesando el resto de lotes?") = DialogResult.No
        g.Procesar("61")

        ' Whichever lote the list shows first fails; the other one is left as it came.
        Assert.Equal({"", "2"}, lotes.Select(Function(z) Estado(z)).OrderBy(Function(e) e).ToArray())
        ' Both zips stay in Por_Procesar: the one rejected with estado 2 and the one never
        ' reached, which has no row.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(Ruta(), "Por_Procesar")).Length)
    End Sub

    <Fact>
    Public Sub Una_correccion_no_pasa_al_lote_siguiente()
        Limpiar()
        ' Lote 0000110 gets the bad date and is corrected in frmListaErrores. Lote 0000111, with
        ' clean data, is created after the first Procesar ends.
        Crear("0000110", "001-0000110", Sub(t, l) If t = "date" Then l(0) = Poner(l(0), 116, "20240230"))
        Dim g As New Guion
        g.Cuando("frmListaErrores", Sub(f)
                                        Dim grilla As DataGridView = DirectCast(f, Validador_TEDEF.frmListaErrores).DataGridView1
                                        grilla.CurrentCell = grilla.Rows(0).Cells("sDato")
                                        grilla.CurrentCell.Value = "20240229"
                                        DirectCast(f, Validador_TEDEF.frmListaErrores).btnAceptar.PerformClick()
                                    End Sub)
        ' One Decidir(2) is queued per lote, since each Procesar opens frmDecidirPorLote once.
        g.Cuando("frmDecidirPorLote", Decidir(2))
        g.Cuando("frmDecidirPorLote", Decidir(2))
        g.Procesar("61", despues:=Sub(v)
                                      Crear("0000111", "001-0000111")
                                      ' btnActualizar reloads the list so the new zip shows up.
                                      ' The first lote is loaded and gone, which leaves 0000111 as
                                      ' Items(0).
                                      v.btnActualizar.PerformClick()
                                      v.ListView1.Items(0).Checked = True
                                      v.btnProcesar.PerformClick()
                                  End Sub)

        ' 0000111 must keep the data's own start date. If the earlier correction leaked into the
        ' next lote, this would read the corrected date instead.
        Assert.Equal("2026-12-01", CDate(Filas("Oracle", "select c_fec_ini_presta from detalle_factura where c_nro_doc_pago = :p0 and i_nro_correla_presta = 1", "1-111").Rows(0)(0)).ToString("yyyy-MM-dd"))
    End Sub

End Class
