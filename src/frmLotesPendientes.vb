' Lists the .zip lote files waiting in the configured "Por_Procesar" folder, lets the user tick
' some, and loads each ticked lote into the database. cargarLotes reads the base folder from the
' ruta_archivos table into s_ruta_lotes and fills ListView1 with one row per zip.
' btnProcesar_Click reads those rows back by column position, so both methods must keep the same
' column order. Each lote goes through ValidaInserta, then the frmListaErrores and
' frmDecidirPorLote dialogs, then Inserta. The branch code handles this via s_ruta_lotes and the
' default form instances.
Imports System.IO
Public Class frmLotesPendientes

    ''' <summary>
    ''' Base lote folder, set by cargarLotes and read by btnProcesar_Click to build "\Por_Procesar\"
    ''' and "\Comprimidos\" paths; it is blanked when the folder does not exist, so processing after
    ''' a failed load uses relative paths.
    ''' </summary>
    Dim s_ruta_lotes As String = ""

    Private Sub frmLotesPendientes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        lblVersion.Text = "VALIDADOR TEDEF - v. " & Application.ProductVersion

        ' Calls the refresh handler directly so the list and its count label are filled before the
        ' user sees the form.
        btnActualizar_Click(sender, e)

        txtCodRamo.Focus()

    End Sub

    ''' <summary>
    ''' Adds one ListView1 row per zip file and expects the list to be empty beforehand. idx starts
    ''' at -1 and is raised per file, so it matches the index of the item just added only when the
    ''' list starts empty, which btnActualizar_Click ensures.
    ''' </summary>
    Private Sub cargarLotes()

        Dim objLiq As Liquidaciones = Nothing
        Dim dt As DataTable = Nothing, dt_estado As DataTable = Nothing, dt_clinica As DataTable = Nothing
        Dim aFiles() As FileInfo = Nothing, oFile As FileInfo = Nothing
        Dim s_lote As String = "", s_sede As String = "", s_ruc As String = "", s_nombre As String = "", s_nombre_clinica As String = ""
        Dim dir As DirectoryInfo = Nothing
        Dim idx As Integer = -1
        Dim b_puede_procesar As Boolean, b_ya_se_proceso As Boolean

        Me.Text = "Espere mientras se actualiza el listado de lotes..."

        Try

            objLiq = New Liquidaciones

            ' Only the first row of the query is used; with no rows Rows(0) throws and the Catch
            ' shows the general load error.
            dt = objLiq.ListaDatos("select descripcion from ruta_archivos where iestado = 1")

            s_ruta_lotes = dt.Rows(0).Item(0).ToString

            If s_ruta_lotes <> "" Then

                If Directory.Exists(s_ruta_lotes) Then

                    ' Existence is checked on the base folder only; if the Por_Procesar subfolder
                    ' is missing, GetFiles throws and the Catch reports it.
                    dir = New DirectoryInfo(s_ruta_lotes & "\Por_Procesar")
                    aFiles = dir.GetFiles("*.zip")

                    For Each oFile In aFiles

                        idx += 1

                        s_nombre = oFile.Name

                        ' Only statuses '1' and '2' are looked up, and the name is compared
                        ' case-insensitively. Single quotes in the name are doubled so they stay
                        ' inside the SQL literal.
                        dt_estado = objLiq.ListaDatos("select vc_estado from archivosprocesados where upper(nombrefile) = upper('" & Replace(oFile.Name, "'", "''") & "') and vc_estado in ('1', '2')")

                        ' A file with no matching row is treated as status "1", the same as a file
                        ' that is pending.
                        Dim _estado As String = "1"

                        If dt_estado.Rows.Count > 0 Then _estado = dt_estado.Rows(0).Item(0).ToString

                        b_puede_procesar = True
                        b_ya_se_proceso = False
                        If _estado = "2" Then
                            b_ya_se_proceso = True
                            b_puede_procesar = False
                        End If

                        ' Fields are cut from fixed positions of the file name: characters 5 to 15
                        ' (11 chars), 17 to 21 (5 chars) and 23 to 29 (7 chars), so the name must
                        ' follow that layout.
                        s_ruc = Mid(s_nombre, 5, 11)
                        s_sede = Mid(s_nombre, 17, 5)
                        s_lote = Mid(s_nombre, 23, 7)

                        ' CLng turns the five-character sede into a number, so "00012" matches
                        ' idclinica 12. A non-numeric sede throws, and the Catch ends the whole
                        ' listing, leaving later files out.
                        dt_clinica = objLiq.ListaDatos("select nombreclinica from clinica where ruc = '" & Replace(s_ruc, "'", "''") & "' and idclinica = " & Trim(CLng(s_sede)))

                        ' If no clinic matches, Rows(0) throws and the listing stops at this file.
                        s_nombre_clinica = dt_clinica.Rows(0).Item(0).ToString()
                        Me.ListView1.Items.Add(s_ruc)
                        ListView1.Items.Item(idx).SubItems.Add(s_nombre_clinica)
                        ListView1.Items.Item(idx).SubItems.Add(s_sede)
                        ListView1.Items.Item(idx).SubItems.Add(s_lote)
                        ListView1.Items.Item(idx).SubItems.Add(s_nombre)
                        ' Red marks a lote whose stored status is "2"; all others are shown in
                        ' black.
                        ListView1.Items.Item(idx).ForeColor = IIf(b_ya_se_proceso, Color.Red, IIf(b_puede_procesar, Color.Black, Color.Blue))

                    Next

                Else

                    ' Blanking the path means a later Procesar click builds paths without the base
                    ' folder.
                    s_ruta_lotes = ""

                    MsgBox("La ruta de lotes < Por Procesar > no existe." & vbCrLf & _
                           "Debe configurar correctamente esta ruta, desde el programa de < Liquidaciones >.")

                End If

            Else

                MsgBox("No se ha especificado la ruta de lotes < Por Procesar >." & vbCrLf & _
                       "Esta ruta debe ser configurada desde el programa de < Liquidaciones >.")

            End If

        Catch ex As Exception

            ' Any failure, including one on a single file, stops the loop, so the list shows only
            ' the files added before it.
            MsgBox("Problemas al cargar la ruta de lotes < Por Procesar >." & vbCrLf & vbCrLf & "Error: " & ex.Message)

        Finally

            If Not objLiq Is Nothing Then objLiq = Nothing
            If Not dt Is Nothing Then dt = Nothing
            If Not dt_clinica Is Nothing Then dt_clinica = Nothing
            If Not dir Is Nothing Then dir = Nothing

            Me.Text = "Listado de lotes pendientes de carga."

        End Try

    End Sub

    ''' <summary>
    ''' Clears first because cargarLotes relies on the list starting empty for its item indexes; the
    ''' count label then reflects the reloaded rows.
    ''' </summary>
    Private Sub btnActualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActualizar.Click

        ListView1.Items.Clear()
        cargarLotes()
        lblQx.Text = "Total Registros = " & ListView1.Items.Count.ToString()

    End Sub

    ''' <summary>
    ''' Only sets the check boxes; nothing is processed until Procesar is clicked.
    ''' </summary>
    Private Sub btnMarcarTodos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMarcarTodos.Click

        Dim oItem As ListViewItem

        For Each oItem In ListView1.Items
            oItem.Checked = True
        Next oItem

    End Sub

    Private Sub btnDesmarcarTodos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDesmarcarTodos.Click

        Dim oItem As ListViewItem

        For Each oItem In ListView1.Items
            oItem.Checked = False
        Next oItem

    End Sub

    ''' <summary>
    ''' Processes the ticked rows in list order. Each lote zip is moved from Por_Procesar to
    ''' Comprimidos, validated, optionally corrected and decided on through two dialogs, and then
    ''' inserted. The user can stop after any failed lote.
    ''' </summary>
    Private Sub btnProcesar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProcesar.Click

        Dim objValidacion As ValidaInserta = Nothing
        Dim objInsert As Inserta = Nothing
        Dim exito As Boolean = False
        Dim s_nombre As String = "", s_lote As String = "", s_clinica As String = "", s_ruc As String = "", s_sede As String = ""
        Dim b_marcado As Boolean = False
        Dim controles_validos As Boolean = False
        ' idx is raised for every row, ticked or not, so idx = i_total exactly when the current
        ' row is the last one in the list.
        Dim idx As Integer = 0, i_total As Integer
        Dim oFile As FileInfo
        Dim oItem As ListViewItem
        Dim bMovio_archivo As Boolean, bBorro_archivo As Boolean

        If ListView1.Items.Count > 0 Then

            i_total = ListView1.Items.Count

            For Each oItem In ListView1.Items
                If oItem.Checked = True Then b_marcado = True : Exit For
            Next oItem

            If b_marcado = True Then

                ' The message asks for a Ramo code here.
                If txtCodRamo.Text = "" Then

                    MsgBox("Debe indicar un Código de Ramo para procesar el(los) lote(s).", MsgBoxStyle.Exclamation)
                    txtCodRamo.Focus()

                    Exit Sub

                End If

                ' txtSeccion is filled by txtCodRamo_LostFocus, and is blank when the Ramo has no
                ' Sección mapping. This check stops silently because validar_ramo_seccion_Str has
                ' already shown the reason.
                If txtSeccion.Text.Trim = "" Then Exit Sub

                If MsgBox("¿Desea cargar los lotes marcados?", MsgBoxStyle.YesNo, "Proceso de carga de lotes...") = MsgBoxResult.Yes Then

                    Me.Text = "Espere mientras se ejecuta el proceso de carga..."
                    exito = False
                    controles_validos = False
                    idx = 0

                    For Each oItem In ListView1.Items

                        idx += 1

                        If oItem.Checked = True Then

                            bMovio_archivo = False : bBorro_archivo = False
                            ' Corrections belong to the lote they were made for.
                            frmListaErrores.dtDatosCorregidos = Nothing

                            ' SubItems(0) is the item text, so SubItems(1) is the second column.
                            s_ruc = oItem.Text
                            s_clinica = oItem.SubItems(1).Text
                            s_sede = oItem.SubItems(2).Text
                            s_lote = oItem.SubItems(3).Text
                            s_nombre = oItem.SubItems(4).Text

                            ' Paths come from s_ruta_lotes as loaded by the last refresh, and the
                            ' file name comes from the fifth column.
                            oFile = New FileInfo(s_ruta_lotes & "\Por_Procesar\" & s_nombre)

                            Try

                                ' The move is a copy followed by a delete. The flags record how
                                ' far it got so the Catch can finish it. CopyTo does not
                                ' overwrite, so a zip of the same name already in Comprimidos
                                ' raises an error before anything is deleted.
                                oFile.CopyTo(s_ruta_lotes & "\Comprimidos\" & s_nombre)
                                bMovio_archivo = True
                                oFile.Delete()
                                bBorro_archivo = True

                                ' A new validator per lote, so no errors or pending invoices carry
                                ' over from the previous lote.
                                objValidacion = New ValidaInserta

                                If Not objValidacion.tError Is Nothing Then objValidacion.tError = Nothing
                                ' The first pass runs without corrections; Nothing is passed in
                                ' the third argument.
                                exito = objValidacion.Insert(s_clinica, s_nombre, Nothing)

                                If Not objValidacion.tError Is Nothing Then
                                    If objValidacion.tError.Rows.Count > 0 Then

                                        ' The dialog is a default instance whose fields persist
                                        ' between calls. Cancel is preset to True so that closing
                                        ' the dialog without choosing counts as cancelling, and
                                        ' the flags are reset for each lote.
                                        frmListaErrores.bCorrigioErrores = False
                                        frmListaErrores.bCancelarCorreccion = True
                                        frmListaErrores.DataGridView1.DataSource = objValidacion.tError
                                        frmListaErrores.ShowDialog()

                                        ' Revalidation happens only when the user neither
                                        ' cancelled nor left errors uncorrected.
                                        If Not frmListaErrores.bCancelarCorreccion Then
                                            If frmListaErrores.bCorrigioErrores Then

                                                ' At this point the zip is expected back in
                                                ' Por_Procesar. It is copied to Comprimidos only if
                                                ' no copy is already there, then removed from
                                                ' Por_Procesar before revalidation.
                                                Dim oFile2 As FileInfo = New FileInfo(s_ruta_lotes & "\Por_Procesar\" & s_nombre)

                                                If Not File.Exists(s_ruta_lotes & "\Comprimidos\" & s_nombre) Then
                                                    oFile2.CopyTo(s_ruta_lotes & "\Comprimidos\" & s_nombre)
                                                End If

                                                oFile2.Delete()
                                                oFile2 = Nothing

                                                ' Each helper validator the first pass created is
                                                ' replaced with a fresh instance, so the second
                                                ' Insert does not reuse its state.
                                                If Not objValidacion.ObjDetFac Is Nothing Then

                                                    objValidacion.ObjDetFac = Nothing
                                                    objValidacion.ObjDetFac = New ValidarDetalleFactura

                                                End If

                                                If Not objValidacion.ObjFac Is Nothing Then

                                                    objValidacion.ObjFac = Nothing
                                                    objValidacion.ObjFac = New ValidarFactura

                                                End If

                                                If Not objValidacion.ObjProd Is Nothing Then

                                                    objValidacion.ObjProd = Nothing
                                                    objValidacion.ObjProd = New ProductosFarmacia

                                                End If

                                                If Not objValidacion.ObjDiag Is Nothing Then

                                                    objValidacion.ObjDiag = Nothing
                                                    objValidacion.ObjDiag = New Diagnosticos

                                                End If

                                                If Not objValidacion.ObjProc Is Nothing Then

                                                    objValidacion.ObjProc = Nothing
                                                    objValidacion.ObjProc = New ProcedimientosServicios

                                                End If

                                                If Not objValidacion.ObjOdo Is Nothing Then

                                                    objValidacion.ObjOdo = Nothing
                                                    objValidacion.ObjOdo = New ServicioOdontologico

                                                End If

                                                ' The second pass feeds the user's corrections into
                                                ' the same validation and overwrites the first
                                                ' result in exito.
                                                exito = objValidacion.Insert(s_clinica, s_nombre, frmListaErrores.dtDatosCorregidos)

                                            End If

                                        End If

                                    End If

                                End If

                                ' Pending invoices hand the outcome to frmDecidirPorLote. Its
                                ' b_todo_ok replaces exito, so the dialog can block or allow the
                                ' insert regardless of the validation result.
                                If Not objValidacion.dt_facturas_pendientes Is Nothing Then

                                    If objValidacion.dt_facturas_pendientes.Rows.Count > 0 Then

                                        frmDecidirPorLote.init(s_ruc, s_sede, s_lote, s_clinica)
                                        frmDecidirPorLote.DataGridView1.DataSource = objValidacion.dt_facturas_pendientes
                                        frmDecidirPorLote.ShowDialog()

                                        exito = frmDecidirPorLote.b_todo_ok

                                    End If

                                End If

                                ' On failure the user may stop the loop. For the last row, the
                                ' prompt appears only when there is a message, since there is
                                ' nothing left to continue to.
                                If Not exito Then

                                    If idx <> i_total Then

                                        If MsgBox(IIf(objValidacion.s_mensaje <> "", objValidacion.s_mensaje & vbCrLf, "") & _
                                                  "¿Desea seguir procesando el resto de lotes?", _
                                                  MsgBoxStyle.Question + MsgBoxStyle.YesNo, _
                                                  "Confirmar") = MsgBoxResult.No Then

                                            Exit For

                                        End If

                                    Else

                                        If objValidacion.s_mensaje.Trim <> "" Then

                                            If MsgBox(IIf(objValidacion.s_mensaje <> "", objValidacion.s_mensaje & vbCrLf, "") & _
                                                      "¿Desea seguir procesando el resto de lotes?", _
                                                      MsgBoxStyle.Question + MsgBoxStyle.YesNo, _
                                                      "Confirmar") = MsgBoxResult.No Then

                                                Exit For

                                            End If

                                        End If

                                    End If

                                Else

                                    ' On success the zip is moved again, which needs it back in
                                    ' Por_Procesar and absent from Comprimidos. Otherwise CopyTo
                                    ' throws and the Catch reports the lote.
                                    oFile = Nothing
                                    oFile = New FileInfo(s_ruta_lotes & "\Por_Procesar\" & s_nombre)

                                    oFile.CopyTo(s_ruta_lotes & "\Comprimidos\" & s_nombre)
                                    bMovio_archivo = True
                                    oFile.Delete()
                                    bBorro_archivo = True

                                    objInsert = New Inserta()

                                    ' Inserta receives the decision grid, the apply-to-all flag
                                    ' and the option from frmDecidirPorLote, plus any corrections,
                                    ' all read from the default form instances. These may still
                                    ' hold values from an earlier lote if that dialog was not
                                    ' shown for this one.
                                    controles_validos = objInsert.Insert(s_clinica, _
                                                                         s_nombre, _
                                                                         frmDecidirPorLote.DataGridView1, _
                                                                         frmDecidirPorLote.b_accion_todos, _
                                                                         frmDecidirPorLote.i_opcion, _
                                                                         frmListaErrores.dtDatosCorregidos)

                                    ' Same stop-or-continue prompt as for a validation failure,
                                    ' using Inserta's message.
                                    If controles_validos = False Then

                                        If idx <> i_total Then

                                            If MsgBox(IIf(objInsert.s_mensaje <> "", objInsert.s_mensaje & vbCrLf, "") & _
                                                     "¿Desea seguir procesando el resto de lotes?", _
                                                     MsgBoxStyle.Question + MsgBoxStyle.YesNo, _
                                                     "Confirmar") = MsgBoxResult.No Then

                                                Exit For

                                            End If

                                        Else

                                            If objInsert.s_mensaje.Trim <> "" Then

                                                If MsgBox(IIf(objInsert.s_mensaje <> "", objInsert.s_mensaje & vbCrLf, "") & _
                                                         "¿Desea seguir procesando el resto de lotes?", _
                                                         MsgBoxStyle.Question + MsgBoxStyle.YesNo, _
                                                         "Confirmar") = MsgBoxResult.No Then

                                                    Exit For

                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            Catch ex As Exception

                                ' If the copy succeeded but the delete did not complete, deleting
                                ' the Por_Procesar file again leaves the lote only in Comprimidos.
                                ' If the copy itself failed, both files are left untouched.
                                If Not bBorro_archivo Then
                                    If bMovio_archivo Then
                                        oFile.Delete()
                                    End If
                                End If

                                ' Adds the validator's own message when one was set before the
                                ' error.
                                If Not objValidacion Is Nothing Then
                                    MsgBox("Problemas al carga el lote(B)." & vbCrLf & vbCrLf & _
                                           "Error (A) : " & ex.Message & IIf(objValidacion.s_mensaje <> "", vbCrLf & "Error (B) : " & objValidacion.s_mensaje, ""), MsgBoxStyle.Critical)
                                Else
                                    MsgBox("Problemas al carga el lote(B)." & vbCrLf & vbCrLf & _
                                           "Error (A) : " & ex.Message, MsgBoxStyle.Critical)
                                End If

                            Finally

                                ' Clearing the references makes the next ticked row start with new
                                ' objects, and lets the Catch of the next row tell whether a
                                ' validator was created.
                                If Not objValidacion Is Nothing Then objValidacion = Nothing
                                If Not objInsert Is Nothing Then objInsert = Nothing
                                If Not oFile Is Nothing Then oFile = Nothing

                            End Try

                        End If

                    Next

                    ' Refreshes when the last processed lote fully succeeded, or when the loop
                    ' reached the last row. An early stop after a failure leaves the list
                    ' unchanged.
                    If (exito And controles_validos) Or idx = i_total Then
                        btnActualizar_Click(sender, e)
                    End If

                    MsgBox("Proceso terminado.")

                    Me.Text = "Listado de lotes pendientes de carga."

                Else

                    Exit Sub

                End If

            Else

                MsgBox("No se ha marcado ningún lote para cargar.")
                Exit Sub

            End If

        Else

            MsgBox("No existen lotes para cargar.")
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Leaving the Ramo box resolves its Sección at once, so txtSeccion is blank exactly when there
    ''' is no valid mapping, and btnProcesar_Click relies on that.
    ''' </summary>
    Private Sub txtCodRamo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCodRamo.LostFocus

        If txtCodRamo.Text.Trim = "" Then

            txtSeccion.Text = ""

        Else

            ' The code is trimmed and upper-cased, so "ab " and "AB" look up the same Ramo.
            txtSeccion.Text = validar_ramo_seccion_Str(txtCodRamo.Text.Trim.ToUpper)

        End If

    End Sub

    ''' <summary>
    ''' Returns the Sección mapped to a Ramo code, or "" after showing a message when there is no
    ''' mapping or the lookup fails. An empty result is what blocks processing.
    ''' </summary>
    Public Function validar_ramo_seccion_Str(ByVal s_cod_ramo As String) As String

        Dim objIns As InsertarDatos = Nothing
        Dim s_ret As String = ""

        Try

            objIns = New InsertarDatos

            s_ret = objIns.sp_Ramo_Seccion(s_cod_ramo)
            ' The first two characters of the stored procedure's result are dropped, then spaces
            ' are trimmed; for example "AB 12" becomes "12".
            s_ret = Trim(Mid(s_ret, 3))

            ' Both "-1" and an empty remainder mean the Ramo has no Sección entry.
            If s_ret = "-1" Or s_ret = "" Then

                MsgBox("El Ramo indicado por el Usuario no tiene una equivalencia de Sección" & vbCrLf & _
                       "en la Base de Datos (tabla < ramo_seccion >)." & vbCrLf & _
                       "Corregir este dato y volver a intentar a procesar el(los) lote(lotes).", MsgBoxStyle.Exclamation)

                Return ""

            Else

                Return s_ret

            End If

        Catch ex As Exception

            ' Errors are shown here and turned into "", so callers never see an exception from
            ' this lookup.
            MsgBox("Problemas al validar equivalencia de Ramo - Sección en la Base de Datos (b)." & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return ""

        Finally

            If Not objIns Is Nothing Then objIns = Nothing

        End Try

    End Function

    Private Sub pbConexiones_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbConexiones.Click

        ' Opens the database connection settings modally.
        Call frmConfigBD.ShowDialog()

    End Sub

End Class
