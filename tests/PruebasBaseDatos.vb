''' <summary>
''' What the main window reads from the TEDEF database, and the states of a processed zip.
''' </summary>
Public Class PruebasBaseDatos

    <Fact>
    Public Sub La_lista_muestra_el_lote_con_su_clinica_y_el_ramo_su_seccion()
        ' Limpiar runs first, so ListView1 holds only this lote and Items(0) is it.
        Limpiar()
        Crear("0000301", "001-0000301")
        Dim g As New Guion
        Dim clinica As String = "", seccion As String = "", sinSeccion As String = Nothing
        g.Correr(Sub()
                     Dim principal = Guion.Formularios.frmLotesPendientes
                     principal.Show()
                     clinica = principal.ListView1.Items(0).SubItems(1).Text
                     ' Escribir leaves the box so that its LostFocus looks the sección up. Ramo 61
                     ' is expected to give 10. Ramo 99 has no equivalence, so it is expected to
                     ' give an empty box and a message box, which Guion answers and records in
                     ' Mensajes.
                     Guion.Escribir(principal.txtCodRamo, "61")
                     seccion = principal.txtSeccion.Text
                     Guion.Escribir(principal.txtCodRamo, "99")
                     sinSeccion = principal.txtSeccion.Text
                 End Sub)
        Assert.Equal("CLINICA EJEMPLO SAN MARCOS", clinica)
        Assert.Equal("10", seccion)
        Assert.Equal("", sinSeccion)
        Assert.Contains(g.Mensajes, Function(m) m.StartsWith("El Ramo indicado por el Usuario no tiene una equivalencia de Sección"))
    End Sub

    <Fact>
    Public Sub Un_lote_ya_cargado_se_salta()
        Limpiar()
        Dim zip As String = Crear("0000302", "001-0000302")
        Dim g As New Guion
        ' This action only checks chkAccion and accepts, with no option set. The first Procesar
        ' must still end with estado 1, or the second half proves nothing.
        g.Cuando("frmDecidirPorLote", Sub(f)
                                          Dim dlg = DirectCast(f, Validador_TEDEF.frmDecidirPorLote)
                                          dlg.chkAccion.Checked = True
                                          dlg.btnAceptar.PerformClick()
                                      End Sub)
        g.Procesar("61")
        ' Estado is a lambda so the query runs again after the direct call. Rows(0) assumes that
        ' archivosprocesados has a row for the zip.
        Dim estado = Function() Filas("Oracle", "select vc_estado from archivosprocesados where nombrefile = :p0", zip).Rows(0)(0).ToString
        Assert.Equal("1", estado())

        ' Validating it again would register it with 2.
        g.Correr(Sub() Call New Validador_TEDEF.ValidaInserta().Insert("CLINICA EJEMPLO SAN MARCOS", zip))
        ' It must still be 1 after ValidaInserta.Insert runs on the loaded zip. Correr runs it so
        ' that any dialog it opens is answered.
        Assert.Equal("1", estado())
    End Sub

End Class
