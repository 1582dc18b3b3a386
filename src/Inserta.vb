' Loads zipped TEDEF lotes from a configured folder and inserts their invoices under two
' transactions, TEDEF and INSUNIX, which one InsertarDatos object opens, flags and ends. Insert
' drives the run. For each zip it checks that the required tramas exist and are named after the
' zip, then parses and validates them through the validator fields. When every validator passes,
' it inserts each invoice and calls the Inserta methods for that invoice's detail, pharmacy,
' diagnosis, procedure and dental rows. Any step reports failure by clearing bProcesTEDEFOK or
' bProcesINSUNIXOK, and the code after the invoice loop commits a transaction only while its flag
' is still set. Errors are written to a text file under Errores and mailed through EnviarMail, and
' each zip is registered with state 1 or 2, with state 2 zips copied to Por_Procesar.
Imports System.Net.Mail
Imports Ionic.Utils.Zip
Imports System.Data
Imports System.IO
Imports System.Configuration.ConfigurationSettings
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlClient
Imports System.Data.OracleClient

''' <summary>
''' Each Inserta holds one validator per trama and one table per parsed trama. Insert reassigns the
''' tables for every zip, and after each load it reads that validator's PValida flag and
''' ListaErrores. Between zips, a validator keeps whatever state its own List call leaves.
''' </summary>
Public Class Inserta

    ''' <summary>
    ''' These validator instances are created once with the Inserta object and reused for every zip
    ''' of every Insert call. The insert loop relies on the PValida flag each one holds after its
    ''' latest List call, so a trama must be loaded before its flag is read.
    ''' </summary>
    Private ObjFac As New ValidarFactura
    Private ObjDetFac As New ValidarDetalleFactura
    Private ObjProc As New ProcedimientosServicios
    Private ObjProd As New ProductosFarmacia
    Private ObjOdo As New ServicioOdontologico
    Private ObjDiag As New Diagnosticos
    Private objDralaRia As New ValidaDRALARIA

    Dim TFac As New DataTable
    Dim TDet As New DataTable
    Dim TProc As New DataTable
    Dim TProd As New DataTable
    Dim TOdo As New DataTable
    Dim TDiag As New DataTable

    ''' <summary>
    ''' The caller reads this after Insert returns. Insert clears it at the start and again on
    ''' success, and sets it when invoices fail validation. The local s_mensaje declared in Insert's
    ''' mail block shadows it, so building the mail body never changes this field.
    ''' </summary>
    Public s_mensaje As String = ""

    ''' <summary>
    ''' Insert sets this from its grid parameter before any zip is handled. InsertarDetalleFactura
    ''' matches a detail row against cells 2, 4, 6, 7 and 8 of each grid row and reads the option
    ''' text from the column named Column1, so the grid's column order is part of that contract.
    ''' </summary>
    Private dg_facturas_pendientes As System.Windows.Forms.DataGridView

    ''''''''''''''''''''''''''''''''''''''''''''''
    ' detalle de la Factura
    ''''''''''''''''''''''''''''''''''''''''''''''
    Public Function InsertarDetalleFactura(ByVal TDet As DataTable, _
                                           ByVal idFactura As String, _
                                           ByVal oInsertarDatos As InsertarDatos, _
                                           ByVal lote As String, _
                                           ByVal s_clinica As String, _
                                           ByVal b_accion_todos As Boolean, _
                                           ByVal i_opcion As Int16) _
                                       As String
        ' This method inserts the detail rows of one invoice into TEDEF, resolving ramo, section,
        ' policy and certificate per row. For a row whose authorization type is "99" with no
        ' number, those values come from the form. Otherwise the claim lookup is tried first, then
        ' the web service, and then the form's ramo or the grid option.
        Dim s_respuesta As String = "1|"
        ' s_novedad holds each lookup answer in turn. Every branch strips two-character prefixes
        ' from it in place, so its value at any point depends on how many Mid calls have already
        ' run on it.
        Dim s_novedad As String
        Dim dt As DataTable
        Dim idx As Integer
        Dim nro_certificado As String
        Dim nro_poliza As String
        ' These are 1-based positions of "[" and "]" as returned by InStr, and they are 0 when the
        ' character is absent.
        Dim p_i_pos As Integer
        Dim p_i_pos_fin As Integer
        ' All four values are assigned on every path of each row before the insert: the 99 path,
        ' both failure paths, both no-data paths and both parse paths. So nothing carries over
        ' from one detail row to the next within an invoice.
        Dim cod_ramo As String
        Dim cod_seccion As String
        Dim rdn As DataRow
        Dim i_contador As Integer

        Try

            ' i_contador counts the rows handed to InsertaDetalleFActura. It plays no part in the
            ' returned value.
            i_contador = 0 ' inicializando el contador de registro

            ' realizando la busqueda de la información a insertar
            dt = oInsertarDatos.SelectDataTable(TDet, idFactura)

            ' Each detail row is resolved and inserted on its own. An exception on any row
            ' propagates out, and rows already inserted for this invoice remain in the open TEDEF
            ' transaction until Insert's Catch rolls it back.
            For Each rdn In dt.Rows

                ' Authorization type "99" with an empty number has nothing to look up. Ramo and
                ' section come straight from the form, nro_poliza and nro_certificado stay empty, and no
                ' service is called for such rows.
                If Trim(rdn("C_COD_DOC_AUTORI_PRESTA")) = "99" And _
                    Trim(rdn("C_NRO_DOC_AUTORI_PRESTA")) = "" Then

                    ' frmLotesPendientes is read through its default form instance, so these are
                    ' whatever that form shows at this moment. Here the ramo keeps its typed case,
                    ' while the section is upper-cased.
                    cod_ramo = frmLotesPendientes.txtCodRamo.Text.Trim()
                    cod_seccion = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                    nro_poliza = ""
                    nro_certificado = ""

                    ' Option 3 chosen for every comprobante rejects the lote here too.
                    If b_accion_todos And i_opcion = 3 Then
                        ' Clearing the flag is how the abort reaches Insert. Insert tests the flag
                        ' right after this call returns, leaves the invoice loop, clears the
                        ' INSUNIX flag as well, and both transactions are rolled back after the
                        ' loop.
                        oInsertarDatos.bProcesTEDEFOK = False
                        InsertarDetalleFactura = ""
                        Exit Function
                    End If

                Else

                    ' The authorization number is trimmed for the lookup, while the untrimmed
                    ' column value is what gets inserted further down. A "1|" answer is treated as
                    ' a connection failure, and anything else as an answer whose remainder is
                    ' parsed.
                    s_novedad = oInsertarDatos.sp_tedef_stro(Trim(rdn("C_NRO_DOC_AUTORI_PRESTA")))

                    ' Se encayo problemas de conexión con el servidor TEDEF
                    If Left(s_novedad, 2) = "1|" Then
                        ' evitando cargas erradas usando cod_ramo '-1' evita el ingreso de los registros
                        cod_ramo = "-1"
                        cod_seccion = "-1"
                        nro_poliza = "-1"
                        nro_certificado = "-1"
                    Else

                        ' This strips only the first two-character prefix. The remainder either
                        ' equals the no-data marker tested next, or carries a second two-character
                        ' prefix in front of "ramo[póliza]certificado". The branch at the bottom strips
                        ' that second prefix before parsing.
                        s_novedad = Mid(s_novedad, 3)

                        If Trim(s_novedad) = "0|_[_]_" Then
                            'dispara la consulta al web service
                            s_novedad = oInsertarDatos.sp_getDatosVTIME(Trim(rdn("C_NRO_DOC_AUTORI_PRESTA")))

                            'verificando si hubo algún error con el webservice
                            If Left(s_novedad, 2) = "1|" Then
                                ' evitando cargas erradas usando cod_ramo '-1' evita el ingreso de los registros
                                cod_ramo = "-1"
                                cod_seccion = "-1"
                                nro_poliza = "-1"
                                nro_certificado = "-1"

                            Else

                                ' The web service answer follows the same two-prefix convention as
                                ' the claim lookup. A "1|" prefix was handled just above, and here
                                ' the first prefix is dropped so the no-data marker can be tested
                                ' on the rest.
                                s_novedad = Mid(s_novedad, 3)

                                If Trim(s_novedad) = "0|_[_]_" Then

                                    'Trae ramo y código que registro el usuario.
                                    cod_ramo = ""
                                    ' cod_ramo is cleared just before being compared with the
                                    ' form's ramo. So the grid or i_opcion is consulted only when
                                    ' the form has a ramo typed in. With an empty form ramo, the
                                    ' row is inserted with empty ramo, section, policy and certificate.
                                    cod_seccion = ""
                                    nro_poliza = ""
                                    nro_certificado = ""

                                    ' antes de obtener el ramo como una opción general y manual
                                    'verificar que el ramo haya sido seleccionado en el Form
                                    'y no haya un archivo DDEN ó DSER con información de Ramo

                                    If cod_ramo.Trim.ToUpper <> frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper Then
                                        ' se captura el ramo de forma general si aún no ha sido definido en el form
                                        If Not (b_accion_todos) Then
                                            ' A grid row matches on the five-part key of RUC,
                                            ' sede, document type, document number and
                                            ' correlative, and only the first match is read. With
                                            ' no match, i_opcion keeps the value the caller
                                            ' passed. Because i_opcion is assigned here, an option
                                            ' read for one detail row stays in effect for later
                                            ' rows of the same invoice.
                                            For idx = 0 To dg_facturas_pendientes.Rows.Count() - 1
                                                ' The column indexes are positional. Reordering the
                                                ' grid's columns changes which cell is compared with
                                                ' which field of the detail row.
                                                If dg_facturas_pendientes(2, idx).Value.ToString.Trim = Trim(rdn("C_NRO_RUC_PRESTA_SERVI")) And _
                                                    dg_facturas_pendientes(4, idx).Value.ToString.Trim = Trim(rdn("C_NRO_SEDE_PRESTA_SERVI")) And _
                                                    dg_facturas_pendientes(6, idx).Value.ToString.Trim = Trim(rdn("C_NRO_TIP_DOCPAGO")) And _
                                                    dg_facturas_pendientes(7, idx).Value.ToString.Trim = Trim(rdn("C_NRO_DOC_PAGO")) And _
                                                    dg_facturas_pendientes(8, idx).Value.ToString.Trim = Trim(rdn("I_NRO_CORRELA_PRESTA")) Then

                                                    ' Column1 must hold one of the three option texts
                                                    ' exactly after trimming. Any other text leaves
                                                    ' i_opcion unchanged for this row.
                                                    If Trim(dg_facturas_pendientes("Column1", idx).Value.ToString) = "1-Usar RAMO a partir de SINIESTRO" Then
                                                        i_opcion = 1
                                                    ElseIf Trim(dg_facturas_pendientes("Column1", idx).Value.ToString.Trim) = "2-Usar RAMO indicado por Usuario" Then
                                                        i_opcion = 2
                                                    ElseIf Trim(dg_facturas_pendientes("Column1", idx).Value.ToString.Trim) = "3-Devolver/Rechazar Lote" Then
                                                        i_opcion = 3
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        ' In this branch option 1 keeps the cleared values, so the
                                        ' row goes in with empty ramo, section, policy and certificate.
                                        If i_opcion = 1 Then ' no se hace nada, se mantiene que aparezca el ramo segun el siniestro

                                        ElseIf i_opcion = 2 Then ' se usa el ramo que aparece en el frame: Datos del Lote
                                            ' Option 2 takes ramo and section from the form and
                                            ' clears nro_poliza and nro_certificado, so the inserted row
                                            ' carries no policy or certificate.
                                            cod_ramo = frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper
                                            cod_seccion = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                                            nro_poliza = ""
                                            nro_certificado = ""
                                        ElseIf i_opcion = 3 Then ' se anula todo el lote y se marca como lote devuelto
                                            oInsertarDatos.bProcesTEDEFOK = False
                                            ' Returning "" stops the invoice before the current
                                            ' row is inserted. Detail rows already inserted for it
                                            ' stay in the TEDEF transaction until Insert rolls it
                                            ' back.
                                            InsertarDetalleFactura = ""
                                            Exit Function
                                        End If
                                    End If
                                Else
                                    s_novedad = Mid(s_novedad, 3)
                                    p_i_pos = InStr(s_novedad, "[", CompareMethod.Binary)
                                    ' The web service answer uses the same "ramo[póliza]certificado"
                                    ' layout as the branch below, and both brackets are required
                                    ' or Mid throws on a negative length.
                                    cod_ramo = Mid(s_novedad, 1, p_i_pos - 1)
                                    p_i_pos_fin = InStr(s_novedad, "]", CompareMethod.Binary)
                                    ' The policy is the text strictly between the brackets. For
                                    ' example, "7[]9" has "[" at 2 and "]" at 3, so the length is
                                    ' 3 - 2 - 1 = 0 and the policy is empty, while the ramo is "7"
                                    ' and the certificate "9".
                                    nro_poliza = Mid(s_novedad, p_i_pos + 1, p_i_pos_fin - p_i_pos - 1)
                                    nro_certificado = Mid(s_novedad, p_i_pos_fin + 1)

                                    ' verificando si el sp_tipo_doc existente en el lote: DDEN o DSER corresponde con el tipo_doc digitado por el usuario
                                    cod_seccion = oInsertarDatos.sp_Ramo_Seccion(cod_ramo)

                                    ' The section is looked up from the parsed ramo. A "1|" prefix
                                    ' marks a failed lookup: only the section becomes "-1", while
                                    ' the parsed ramo, policy and certificate are kept. Otherwise the
                                    ' two-character prefix is stripped.
                                    If Left(cod_seccion, 2) = "1|" Then
                                        ' evitando cargas erradas usando cod_ramo '-1' evita el ingreso de los registros
                                        cod_seccion = "-1"
                                    Else
                                        ' Mid from position 3 drops exactly two characters, so a
                                        ' five-character section answer yields a three-character
                                        ' section.
                                        cod_seccion = Mid(cod_seccion, 3)
                                    End If

                                    ' se captura el ramo de forma general si aún no ha sido definido en el form
                                    If cod_ramo.Trim.ToUpper <> frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper Then
                                        ' When b_accion_todos is set, the grid is not consulted
                                        ' and the option passed by the caller applies to every
                                        ' row. Otherwise the matching grid row's Column1 decides,
                                        ' as long as one is found.
                                        If Not (b_accion_todos) Then
                                            For idx = 0 To dg_facturas_pendientes.Rows.Count() - 1
                                                If dg_facturas_pendientes(2, idx).Value.ToString.Trim = Trim(rdn("C_NRO_RUC_PRESTA_SERVI")) And _
                                                    dg_facturas_pendientes(4, idx).Value.ToString.Trim = Trim(rdn("C_NRO_SEDE_PRESTA_SERVI")) And _
                                                    dg_facturas_pendientes(6, idx).Value.ToString.Trim = Trim(rdn("C_NRO_TIP_DOCPAGO")) And _
                                                    dg_facturas_pendientes(7, idx).Value.ToString.Trim = Trim(rdn("C_NRO_DOC_PAGO")) And _
                                                    dg_facturas_pendientes(8, idx).Value.ToString.Trim = Trim(rdn("I_NRO_CORRELA_PRESTA")) Then

                                                    If Trim(dg_facturas_pendientes("Column1", idx).Value.ToString) = "1-Usar RAMO a partir de SINIESTRO" Then
                                                        i_opcion = 1
                                                    ElseIf Trim(dg_facturas_pendientes("Column1", idx).Value.ToString.Trim) = "2-Usar RAMO indicado por Usuario" Then
                                                        i_opcion = 2
                                                    ElseIf Trim(dg_facturas_pendientes("Column1", idx).Value.ToString.Trim) = "3-Devolver/Rechazar Lote" Then
                                                        i_opcion = 3
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        ' Option 1 keeps the ramo, section, policy and certificate
                                        ' obtained from the lookup.
                                        If i_opcion = 1 Then ' no se hace nada, se mantiene que aparezca el ramo segun el siniestro

                                        ElseIf i_opcion = 2 Then ' se usa el ramo que aparece en el frame: Datos del Lote
                                            ' Option 2 here discards the looked-up section and the
                                            ' parsed policy and certificate. It replaces ramo and
                                            ' section with the form's upper-cased values.
                                            cod_ramo = frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper
                                            cod_seccion = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                                            nro_poliza = ""
                                            nro_certificado = ""
                                        ElseIf i_opcion = 3 Then ' se anula todo el lote y se marca como lote devuelto
                                            oInsertarDatos.bProcesTEDEFOK = False
                                            InsertarDetalleFactura = ""
                                            Exit Function
                                        End If
                                    End If

                                End If
                            End If
                        Else
                            s_novedad = Mid(s_novedad, 3)
                            ' After the two two-character prefixes are stripped, the answer must
                            ' read "ramo[póliza]certificado". For example, "12[3456]01" has "[" at
                            ' position 3 and "]" at position 8. That gives cod_ramo "12" (the
                            ' first 3 - 1 = 2 characters), nro_poliza "3456" (from position 4, for 8
                            ' - 3 - 1 = 4 characters) and nro_certificado "01" (everything from position
                            ' 9).
                            p_i_pos = InStr(s_novedad, "[", CompareMethod.Binary)
                            cod_ramo = Mid(s_novedad, 1, p_i_pos - 1)
                            p_i_pos_fin = InStr(s_novedad, "]", CompareMethod.Binary)
                            ' The length of nro_poliza is p_i_pos_fin - p_i_pos - 1. If "[" is
                            ' absent, or "]" comes before it, Mid receives a negative length and
                            ' throws. The Catch below logs and rethrows that, and Insert then
                            ' abandons the whole lote.
                            nro_poliza = Mid(s_novedad, p_i_pos + 1, p_i_pos_fin - p_i_pos - 1)
                            ' Mid with only a start position returns everything after "]". Any
                            ' trailing text, including spaces, lands in nro_certificado, and the
                            ' insert call trims it.
                            nro_certificado = Mid(s_novedad, p_i_pos_fin + 1)

                            ' verificando si el sp_tipo_doc existente en el lote: DDEN o DSER corresponde con el tipo_doc digitado por el usuario
                            cod_seccion = oInsertarDatos.sp_Ramo_Seccion(cod_ramo)

                            ' A failed section lookup leaves section "-1" but keeps the parsed
                            ' ramo, policy and certificate.
                            If Left(cod_seccion, 2) = "1|" Then
                                ' evitando cargas erradas usando cod_ramo '-1' evita el ingreso de los registros
                                cod_seccion = "-1"
                            Else
                                cod_seccion = Mid(cod_seccion, 3)
                            End If

                            ' se captura el ramo de forma general si aún no ha sido definido en el form
                            If cod_ramo.Trim.ToUpper <> frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper Then
                                ' The same grid lookup runs for rows parsed from the claim answer.
                                ' An earlier row of this invoice may already have changed i_opcion
                                ' for the rest of this call.
                                If Not (b_accion_todos) Then
                                    For idx = 0 To dg_facturas_pendientes.Rows.Count() - 1
                                        If dg_facturas_pendientes(2, idx).Value.ToString.Trim = Trim(rdn("C_NRO_RUC_PRESTA_SERVI")) And _
                                            dg_facturas_pendientes(4, idx).Value.ToString.Trim = Trim(rdn("C_NRO_SEDE_PRESTA_SERVI")) And _
                                            dg_facturas_pendientes(6, idx).Value.ToString.Trim = Trim(rdn("C_NRO_TIP_DOCPAGO")) And _
                                            dg_facturas_pendientes(7, idx).Value.ToString.Trim = Trim(rdn("C_NRO_DOC_PAGO")) And _
                                            dg_facturas_pendientes(8, idx).Value.ToString.Trim = Trim(rdn("I_NRO_CORRELA_PRESTA")) Then

                                            If Trim(dg_facturas_pendientes("Column1", idx).Value.ToString) = "1-Usar RAMO a partir de SINIESTRO" Then
                                                i_opcion = 1
                                            ElseIf Trim(dg_facturas_pendientes("Column1", idx).Value.ToString.Trim) = "2-Usar RAMO indicado por Usuario" Then
                                                i_opcion = 2
                                            ElseIf Trim(dg_facturas_pendientes("Column1", idx).Value.ToString.Trim) = "3-Devolver/Rechazar Lote" Then
                                                i_opcion = 3
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' In this branch, option 1 keeps the ramo, policy and certificate
                                ' parsed from the claim answer, together with the section looked
                                ' up from that ramo.
                                If i_opcion = 1 Then ' no se hace nada, se mantiene que aparezca el ramo segun el siniestro

                                ElseIf i_opcion = 2 Then ' se usa el ramo que aparece en el frame: Datos del Lote
                                    ' The ramo is upper-cased here and in the other option-2
                                    ' branches, while the 99 path keeps the form's case.
                                    cod_ramo = frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper
                                    cod_seccion = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                                    nro_poliza = ""
                                    nro_certificado = ""
                                ElseIf i_opcion = 3 Then ' se anula todo el lote y se marca como lote devuelto
                                    oInsertarDatos.bProcesTEDEFOK = False
                                    InsertarDetalleFactura = ""
                                    Exit Function
                                End If
                            End If
                        End If

                    End If
                End If

                ' The function returns the section of the last detail row processed. It returns
                ' "1|" when the invoice has no detail rows, and "" when option 3 aborted. Insert
                ' passes this value as s_seccion to execSP_POS5I900 and to the interface record.
                s_respuesta = cod_seccion

                ' The insert receives the raw row values plus the resolved section, policy and
                ' certificate, each trimmed. cod_ramo serves only to pick the section and is not
                ' among the inserted values. Blank numeric fields become 0 or 0.00 before parsing.
                ' Integer.Parse and Double.Parse follow the current culture, so the machine's
                ' decimal separator decides whether a value such as 12.50 parses. Dates in
                ' yyyyMMdd are rebuilt as dd/MM/yyyy from characters 7-8, 5-6 and 1-4, and a blank
                ' date stays "".
                oInsertarDatos.InsertaDetalleFActura(rdn("C_NRO_RUC_PRESTA_SERVI"), _
                                                rdn("C_NRO_SEDE_PRESTA_SERVI"), _
                                                rdn("C_NRO_TIP_DOCPAGO"), _
                                                rdn("C_NRO_DOC_PAGO"), _
                                                Integer.Parse(IIf(Trim(rdn("I_NRO_CORRELA_PRESTA")) = "", "0", rdn("I_NRO_CORRELA_PRESTA"))), _
                                                rdn("C_COD_ENTI_VINCU"), _
                                                rdn("C_COD_SEGURO_PACI"), _
                                                rdn("C_NRO_TIP_AFILIA"), _
                                                rdn("C_NRO_HISTO_CLINI"), _
                                                rdn("C_COD_DOC_AUTORI_PRESTA"), _
                                                rdn("C_NRO_DOC_AUTORI_PRESTA"), _
                                                rdn("C_COD_DOC_AUTORIPRESTA_SEGUN"), _
                                                rdn("C_NRO_DOC_AUTORIPRESTA_SEGUN"), _
                                                rdn("C_NRO_AUTOGENERA_AUTORI"), _
                                                rdn("C_CODTIP_SERV_PRESTA"), _
                                                rdn("C_CODTIP_ORI_SERV_PRESTA"), _
                                                rdn("C_NRO_CLASI_PRESTA"), _
                                                rdn("C_CODTIP_COBERTURA"), _
                                                rdn("C_COD_COBERTURA"), _
                                                IIf(Trim(rdn("C_FEC_INI_PRESTA")) = "", "", Mid(rdn("C_FEC_INI_PRESTA"), 7, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_INI_PRESTA"), 5, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_INI_PRESTA"), 1, 4)), _
                                                rdn("C_HORA_INI_PRESTA"), _
                                                rdn("C_COD_RESP_PRESTA"), _
                                                rdn("C_NRO_RESP_PRESTA"), _
                                                rdn("C_COD_ESPECIALIDAD"), _
                                                rdn("C_NRO_RUC_ENTI_REFE"), _
                                                IIf(Trim(rdn("C_FEC_TRANSFERENCIA")) = "", "", Mid(rdn("C_FEC_TRANSFERENCIA"), 7, 2) & "/" & _
                                                                                                Mid(rdn("C_FEC_TRANSFERENCIA"), 5, 2) & "/" & _
                                                                                                Mid(rdn("C_FEC_TRANSFERENCIA"), 1, 4)), _
                                                rdn("C_CODTIP_HOSPI"), _
                                                IIf(Trim(rdn("C_FEC_ING_HOSPI")) = "", "", Mid(rdn("C_FEC_ING_HOSPI"), 7, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_ING_HOSPI"), 5, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_ING_HOSPI"), 1, 4)), _
                                                IIf(Trim(rdn("C_FEC_EGRE_HOSPI")) = "", "", Mid(rdn("C_FEC_EGRE_HOSPI"), 7, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_EGRE_HOSPI"), 5, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_EGRE_HOSPI"), 1, 4)), _
                                                rdn("C_CODTIP_EGRE_HOSPI"), _
                                                Integer.Parse(IIf(Trim(rdn("I_NRO_DIAS_ESTANCIA")) = "", "0", rdn("I_NRO_DIAS_ESTANCIA"))), _
                                                Double.Parse(IIf(Trim(rdn("F_PAGO_FIJO")) = "", "0.00", rdn("F_PAGO_FIJO"))), _
                                                Double.Parse(IIf(Trim(rdn("F_PAGO_VARIABLE")) = "", "0.00", rdn("F_PAGO_VARIABLE"))), _
                                                Double.Parse(IIf(Trim(rdn("F_MONTOS_CUBIERTOS")) = "", "0.00", rdn("F_MONTOS_CUBIERTOS"))), _
                                                rdn("C_NRO_RUC_PROVE"), _
                                                rdn("C_NRO_SEDE_PROVE"), _
                                                rdn("C_COD_PRESTA_ORIGEN"), _
                                                rdn("C_NRO_RUC_ORIGEN_PRESTA"), _
                                                rdn("C_COD_SEDE_ORIGEN_PRESTA"), _
                                                Double.Parse(IIf(Trim(rdn("F_MONTO_PRE_PACTADO")) = "", "0.00", rdn("F_MONTO_PRE_PACTADO"))), _
                                                rdn("C_APATERNO_PACI"), _
                                                rdn("C_AMATERNO_PACI"), _
                                                rdn("C_NOMBRES_PACI"), _
                                                rdn("C_NRO_ESTA_PACI"), _
                                                IIf(Trim(rdn("C_FEC_NACI_PACI")) = "", "", Mid(rdn("C_FEC_NACI_PACI"), 7, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_NACI_PACI"), 5, 2) & "/" & _
                                                                                            Mid(rdn("C_FEC_NACI_PACI"), 1, 4)), _
                                                rdn("C_NRO_SEXO"), _
                                                rdn("C_COD_FILIACION"), _
                                                rdn("C_NRO_RECEPCION"), _
                                                Trim(cod_seccion), _
                                                Trim(nro_poliza), _
                                                Trim(nro_certificado))
                i_contador = i_contador + 1
            Next
            Return s_respuesta
        Catch oe As OracleException
            ' Oracle errors and other errors go to the same log file in the application directory
            ' with different tags, and both are rethrown so Insert's Catch handles the zip. The
            ' file is opened in append mode, so entries accumulate across runs.
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDetalleFactura.txt", True)
            sw.WriteLine("InsertarDetalleFactura - Error(1): " & oe.Message)
            sw.Close()
            sw = Nothing
            Throw oe
        Catch ex As Exception
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDetalleFactura.txt", True)
            sw.WriteLine("InsertarDetalleFactura - Error(2): " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts the pharmacy rows of one invoice, selected from the DFAR table by invoice id. The
    ''' quantity is parsed as Double and converted with CInt, which rounds halves to the even
    ''' integer, so "2.5" becomes 2 and "3.5" becomes 4.
    ''' </summary>
    Public Sub InsertaProductos(ByVal TProd As DataTable, _
                                ByVal idfactura As String, _
                                ByVal oInsertarDatos As InsertarDatos)
        Dim dt As DataTable
        Dim idx As Integer
        Dim rdn As DataRow

        Try
            idx = 0
            dt = oInsertarDatos.SelectDataTable(TProd, idfactura)

            For Each rdn In dt.Rows
                ' Blank correlatives are replaced by "0" because Integer.Parse throws on an empty
                ' string. The amounts default to 0.00 the same way.
                oInsertarDatos.InsertaDetalleProductos(rdn("c_nro_ruc_presta_servi"), _
                                                        rdn("c_nro_sede_presta_servi"), _
                                                        rdn("c_nro_tip_docpago"), _
                                                        rdn("c_nro_doc_pago"), _
                                                        Integer.Parse(IIf(Trim(rdn("c_nro_correla_presta")) = "", "0", rdn("c_nro_correla_presta"))), _
                                                        Integer.Parse(IIf(Trim(rdn("c_cod_correla_produc")) = "", "0", rdn("c_cod_correla_produc"))), _
                                                        rdn("c_cod_tipo_prod"), _
                                                        rdn("c_cod_producto"), _
                                                        CInt(Double.Parse(IIf(Trim(rdn("i_cant_prod")) = "", "0.00", rdn("i_cant_prod")))), _
                                                        Double.Parse(IIf(Trim(rdn("f_monto_unit")) = "", "0.00", rdn("f_monto_unit"))), _
                                                        Double.Parse(IIf(Trim(rdn("f_cod_pago_prod")) = "", "0.00", rdn("f_cod_pago_prod"))), _
                                                        Double.Parse(IIf(Trim(rdn("f_monto_cubre_prod_farma")) = "", "0.00", rdn("f_monto_cubre_prod_farma"))), _
                                                        Double.Parse(IIf(Trim(rdn("f_monto_nocubre_prod_farma")) = "", "0.00", rdn("f_monto_nocubre_prod_farma"))), _
                                                        rdn("c_cod_diagnostico"), _
                                                        rdn("c_nro_ruc_farma"), _
                                                        rdn("c_prod_exclu_igv"), _
                                                        rdn("c_nro_recep_eps"))
                idx += 1
            Next
        Catch ex As Exception
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\InsertaProductos.txt", True)
            sw.WriteLine("InsertaProductos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Inserts the diagnosis rows of one invoice, selected from the DDIA table by invoice id. Only
    ''' the attention correlative is parsed; every other column is passed as read.
    ''' </summary>
    Public Sub InsertaDiagnosticos(ByVal TDiag As DataTable, _
                                   ByVal idFactura As String, _
                                   ByVal oInsertarDatos As InsertarDatos)

        Dim dt As DataTable
        Dim idx As Integer
        Dim rdn As DataRow

        Try
            idx = 0
            dt = oInsertarDatos.SelectDataTable(TDiag, idFactura)

            For Each rdn In dt.Rows
                ' A blank c_cod_corre_atencion becomes 0 before Integer.Parse.
                oInsertarDatos.InsertaDetalleDiagnostico(rdn("c_nro_ruc_presta_servi"), _
                                                    rdn("c_nro_sede_presta_servi"), _
                                                    rdn("c_nro_tip_docpago"), _
                                                    rdn("c_nro_doc_pago"), _
                                                    Integer.Parse(IIf(Trim(rdn("c_cod_corre_atencion")) = "", "0", rdn("c_cod_corre_atencion"))), _
                                                    rdn("c_cod_enfermdad"), _
                                                    rdn("c_cod_tipo_diagnostico"), _
                                                    rdn("c_nro_clasi_diagno"), _
                                                    rdn("c_nro_recep_eps"))
                idx += 1
            Next
        Catch ex As Exception
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\InsertaDiagnosticos.txt", True)
            sw.WriteLine("InsertaDiagnosticos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the procedure and service rows of one invoice, selected from the DSER table by
    ''' invoice id. Insert calls it and then the dental insert before it tests the TEDEF flag once
    ''' for both.
    ''' </summary>
    Public Sub InsertaProcedimientosServicios(ByVal TProc As DataTable, _
                                              ByVal idfactura As String, _
                                              ByVal oInsertarDatos As InsertarDatos)
        Dim dt As DataTable
        Dim idx As Integer
        Dim rdn As DataRow

        Try
            idx = 0
            dt = oInsertarDatos.SelectDataTable(TProc, idfactura)

            For Each rdn In dt.Rows
                ' The count of times is parsed as Double and rounded with CInt, the same way as
                ' product quantities, so "1.5" becomes 2. c_fec_proce_comple is reordered from
                ' yyyyMMdd to dd/MM/yyyy, and the two cancel amounts default to 0.00 when blank.
                oInsertarDatos.InsertaServiciosProcedimientos(rdn("c_nro_ruc_presta_servi"), _
                                                                rdn("c_nro_sede_presta_servi"), _
                                                                rdn("c_nro_tip_docpago"), _
                                                                rdn("c_nro_doc_pago"), _
                                                                Integer.Parse(IIf(Trim(rdn("c_nro_correla_presta")) = "", "0", rdn("c_nro_correla_presta"))), _
                                                                Integer.Parse(IIf(Trim(rdn("c_nro_correla_serviproc")) = "", "0", rdn("c_nro_correla_serviproc"))), _
                                                                rdn("c_nro_clasi_gastos"), _
                                                                rdn("c_cod_clasi_gastos"), _
                                                                rdn("c_cod_resp_presta"), _
                                                                rdn("c_nro_resp_presta"), _
                                                                IIf(Trim(rdn("c_fec_proce_comple")) = "", "", Mid(rdn("c_fec_proce_comple"), 7, 2) & "/" & _
                                                                                            Mid(rdn("c_fec_proce_comple"), 5, 2) & "/" & _
                                                                                            Mid(rdn("c_fec_proce_comple"), 1, 4)), _
                                                                rdn("c_cod_doc_autori_presta"), _
                                                                rdn("c_nro_autoriza"), _
                                                                CInt(Double.Parse(IIf(Trim(rdn("i_nro_veces_servpresta")) = "", "0.00", rdn("i_nro_veces_servpresta")))), _
                                                                Double.Parse(IIf(Trim(rdn("f_monto_unitario")) = "", "0.00", rdn("f_monto_unitario"))), _
                                                                Double.Parse(IIf(Trim(rdn("f_pago_serv_comple")) = "", "0.00", rdn("f_pago_serv_comple"))), _
                                                                Double.Parse(IIf(Trim(rdn("f_monto_cubre_servproc_comple")) = "", "0.00", rdn("f_monto_cubre_servproc_comple"))), _
                                                                Double.Parse(IIf(Trim(rdn("f_monto_nocubre_serv_comple")) = "", "0.00", rdn("f_monto_nocubre_serv_comple"))), _
                                                                rdn("c_cod_cata_esta_proce"), _
                                                                rdn("c_cod_diagnostico"), _
                                                                rdn("c_cod_doc_sustenta_comple"), _
                                                                rdn("c_nro_doc_sustenta_comple"), _
                                                                rdn("c_nro_ruc_presta_serv_comple"), _
                                                                Double.Parse(IIf(Trim(rdn("f_nro_cancela1")) = "", "0.00", rdn("f_nro_cancela1"))), _
                                                                Double.Parse(IIf(Trim(rdn("f_nro_cancela2")) = "", "0.00", rdn("f_nro_cancela2"))), _
                                                                rdn("c_nro_rubro_servi"), _
                                                                rdn("c_cod_cacenla3"), _
                                                                rdn("c_nro_recep_eps"))
                idx += 1
            Next
        Catch ex As Exception
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\InsertaProcedimientosServicios.txt", True)
            sw.WriteLine("InsertaProcedimientosServicios - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the dental rows of one invoice, selected from the DDEN table by invoice id. Only
    ''' c_nro_correla_aten is parsed; c_nro_correla_serproc_aten is passed as stored.
    ''' </summary>
    Public Sub IngresaServiciosOdontologicos(ByVal TOdo As DataTable, _
                                             ByVal idFactura As String, _
                                             ByVal oInsertarDatos As InsertarDatos)
        Dim dt As DataTable
        Dim idx As Integer
        Dim rdn As DataRow

        Try
            idx = 0
            dt = oInsertarDatos.SelectDataTable(TOdo, idFactura)

            For Each rdn In dt.Rows
                ' A blank attention correlative becomes 0. Any failure is logged to its own file
                ' and rethrown to Insert.
                oInsertarDatos.InsertaServiciosOdontologico(rdn("c_nro_ruc_presta_servi"), _
                                                        rdn("c_nro_sede_presta_servi"), _
                                                        rdn("c_nro_tip_docpago"), _
                                                        rdn("c_nro_doc_pago"), _
                                                        Integer.Parse(IIf(Trim(rdn("c_nro_correla_aten")) = "", "0", rdn("c_nro_correla_aten"))), _
                                                        rdn("c_nro_correla_serproc_aten"), _
                                                        rdn("c_cod_pieza_dent"), _
                                                        rdn("c_cod_super_denta"), _
                                                        rdn("c_nro_recep_eps"))
                idx += 1
            Next
        Catch ex As Exception
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\IngresaServiciosOdontologicos.txt", True)
            sw.WriteLine("IngresaServiciosOdontologicos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Processes every zip in the Comprimidos folder that matches s_lote_zip and returns True only
    ''' when the state left at the end is not 2. With no matching zip, or no active row in
    ''' ruta_archivos, the state stays 0 and the call returns True. tDatosCorregidos is passed
    ''' unchanged to each validator's List method.
    ''' </summary>
    Public Function Insert(ByVal s_clinica As String, _
                           ByVal s_lote_zip As String, _
                           ByVal p_dg_facturas_pendientes As System.Windows.Forms.DataGridView, _
                           ByVal b_accion_todos As Boolean, _
                           ByVal i_opcion As Int16, _
                           Optional tDatosCorregidos As DataTable = Nothing) As Boolean

        Dim tDir As DataTable

        Dim rdn As DataRow
        Dim vEstadoProc As Short

        Dim sLote As String = ""
        Dim sCarpeta As String = ""

        Dim objLiqui As Liquidaciones = Nothing
        Dim oInsertarDatos As InsertarDatos = Nothing

        Dim nro_sucursal As String ' numero de Sucursal que proviene de la tabla clinica
        Dim tSucusal As DataTable ' tabla con la informacion del numero de sucursal dada por la tabla clinica
        Dim tCorreos As DataTable = Nothing

        ' pidx indexes the extra recipients read from clinica_correos.
        Dim pidx As Integer = 0
        Dim s_seccion As String
        Dim s_resultado As String
        Dim cod_prov_lp As Long
        ' Set to True at the start of each zip and cleared when an insert step fails. The zip loop
        ' stops after registering a zip that cleared it.
        Dim i_existeTrxCorrectoIniciado As Boolean

        '' estados de los lotes
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' estado 0: por procesar                             '
        ' estado 1: se procesó con exito                    '
        ' estado 2: encontro errores, revisar carpeta errores'
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''

        nro_sucursal = ""

        ' The run log in the application directory is opened in append mode. It is closed before
        ' the final return and again in the Catch, which first checks BaseStream because a closed
        ' StreamWriter reports Nothing there.
        Dim ofile As New StreamWriter(My.Application.Info.DirectoryPath & "\ValidadorTEDEF.txt", True)
        ofile.WriteLine(get_fecha_hora_actual_Str())

        Try
            If objLiqui Is Nothing Then
                objLiqui = New Liquidaciones
            End If

            If oInsertarDatos Is Nothing Then
                oInsertarDatos = New InsertarDatos
            End If

            s_mensaje = ""
            ' Only the first active row of ruta_archivos is used. Its descripcion column is the
            ' base folder under which the Comprimidos, Descomprimidos, Errores and Por_Procesar
            ' folders are addressed.
            tDir = objLiqui.ListaDatos("select descripcion, carpeta from ruta_archivos where iestado=1")

            If tDir.Rows.Count > 0 Then

                Dim ubicacion As String
                ubicacion = tDir.Rows(0).Item("carpeta").ToString()
                sCarpeta = tDir.Rows(0).Item("descripcion").ToString()

                Dim rutaOrigen As String = (sCarpeta) + "\Comprimidos"

                Dim dirinfo As New DirectoryInfo(rutaOrigen)
                ' s_lote_zip is a GetFiles search pattern, so it can be an exact name or contain
                ' wildcards. Files are handled in the order GetFiles returns them.
                Dim filesArray As FileInfo() = dirinfo.GetFiles(s_lote_zip)

                dg_facturas_pendientes = Nothing
                ' The grid must be stored before the zip loop, because InsertarDetalleFactura
                ' reads the field and not a parameter.
                dg_facturas_pendientes = p_dg_facturas_pendientes

                Dim archivo As FileInfo

                For Each archivo In filesArray
                    i_existeTrxCorrectoIniciado = True
                    sLote = archivo.Name

                    ' The zip is handled only when ValidaExisteArchivos returns 0. Any other
                    ' result skips it without a message, leaving it in Comprimidos and leaving
                    ' vEstadoProc as the previous zip set it.
                    If oInsertarDatos.ValidaExisteArchivos(archivo.Name, 0) = 0 Then
                        ' reiniciando la creacion de las transacciones
                        If Not (oInsertarDatos.bIniTrTEDEF) Then
                            ' A transaction is started only while none is flagged as begun. Once
                            ' open, it stays open until CommitTr or rollbackTr ends it, so the
                            ' flags carry over from one zip to the next.
                            oInsertarDatos.iniTrTEDEF()
                        End If

                        If Not (oInsertarDatos.bProcesTEDEFOK) Then
                            ' Answering No leaves the zip loop at once. The rollback block after
                            ' the loop then ends any transaction that was already begun.
                            If MsgBox("Surgieron problemas al iniciar el proceso de carga (TEDEF), del lote: " & sLote & vbNewLine & "¿Desea seguir procesando el resto de lotes?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Confirmar") = vbNo Then
                                Exit For
                            End If
                        End If

                        If Not (oInsertarDatos.bIniTrINSUNIX) Then
                            oInsertarDatos.iniTrINSUNIX()
                        End If

                        If Not (oInsertarDatos.bProcesINSUNIXOK) Then
                            If MsgBox("Surgieron problemas al iniciar el proceso de carga (INSUNIX), del lote: " & sLote & vbNewLine & "¿Desea seguir procesando el resto de lotes?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Confirmar") = vbNo Then
                                Exit For
                            End If
                        End If

                        ' The zip starts as state 2. Only the invoice loop and an empty error
                        ' table move it to 1.
                        vEstadoProc = 2

                        Dim oErrores As AdminErrores
                        Dim v_nom_clinica As String
                        Dim v_nro_ruc As String
                        Dim v_nro_sed As String
                        Dim v_num_recepcion As String
                        Dim v_corre_rece_eps As String
                        Dim rutaFactura As String
                        Dim rutaDetalle As String
                        Dim rutaProductos As String
                        Dim rutaDiagnostico As String
                        Dim rutaProcedimientos As String
                        Dim rutaOdontologia As String
                        Dim tErrores As DataTable
                        Dim tErrEstructura As DataTable
                        Dim iErr As Integer
                        Dim iErrAct As Integer
                        Dim bTrabajaCon9 As Boolean

                        ofile.WriteLine("Archivo Base: " + archivo.Name)

                        tErrEstructura = New DataTable

                        oErrores = New AdminErrores

                        ' The zip name is read by position: characters 1-3, then the RUC at 5-15,
                        ' the sede at 17-21, the reception number at 23-29 and the correlative at
                        ' 31-38, with separators at 4, 16, 22 and 30. For example,
                        ' "ABC_12345678901_00001_0000123_00000001.zip" yields RUC 12345678901,
                        ' sede 00001, reception 0000123 and correlative 00000001. These pieces
                        ' rebuild the expected trama names.
                        v_nom_clinica = Mid(archivo.Name, 1, 3)
                        v_nro_ruc = Mid(archivo.Name, 5, 11)
                        v_nro_sed = Mid(archivo.Name, 17, 5)
                        v_num_recepcion = Mid(archivo.Name, 23, 7)
                        v_corre_rece_eps = Mid(archivo.Name, 31, 8)

                        ' Only a reception number shorter than 7 characters, from a name too short
                        ' to reach character 29, is rebuilt. Val turns it into a number, and
                        ' LlenaCeros is called with width 7.
                        If Len(v_num_recepcion) < 7 Then
                            v_num_recepcion = oInsertarDatos.LlenaCeros(Val(v_num_recepcion), 7)
                        End If

                        ' Long.Parse turns the sede into a number so that "00001" matches
                        ' idclinica 1. A non-numeric sede throws here, which ends the zip in the
                        ' Catch. Quotes in the RUC are doubled before it goes into the SQL text.
                        tSucusal = objLiqui.ListaDatos("select cod_proveedor_lp, vSucursal from clinica where ruc = '" & v_nro_ruc.Replace("'", "''") & "' and idclinica = " & Long.Parse(v_nro_sed).ToString)

                        ' Without a clinic row the zip is still processed. cod_prov_lp and
                        ' nro_sucursal then keep the previous zip's values, or 0 and "" on the
                        ' first zip, and only the log records the gap.
                        If tSucusal.Rows.Count > 0 Then
                            cod_prov_lp = Long.Parse(tSucusal.Rows(0).Item("cod_proveedor_lp").ToString)
                            nro_sucursal = tSucusal.Rows(0).Item("vSucursal").ToString.Trim
                        Else
                            ofile.WriteLine(" LA CLINICA NO CUENTA CON <Código Proveedor LP y/o número de Sucursal>, NECESARIOS PARA LA CARGA DEL LOTE")
                        End If

                        ' preparar el proyecto para descomprimir el archivo de validación y luego revisar los archivos
                        Dim zippedFile As ZipFile = ZipFile.Read(rutaOrigen & "\" & archivo.Name)
                        Dim rutaDescarga As String = sCarpeta + "\Descomprimidos"
                        ' Every entry path is checked against the destination before extracting,
                        ' so an entry that would resolve outside the folder throws before any file
                        ' of this zip is written. The True argument lets extraction overwrite
                        ' files left by earlier zips.
                        validarEntradasZip(zippedFile, rutaDescarga)
                        zippedFile.ExtractAll(rutaDescarga, True)
                        Dim f_existe_DFAC = False
                        Dim f_existe_DATE = False
                        Dim f_existe_DFAR = False
                        Dim f_existe_DDIA = False
                        Dim f_existe_DSER = False
                        Dim f_existe_DDEN = False
                        Dim f_nombre_DFAC = False
                        Dim f_nombre_DATE = False
                        Dim f_nombre_DFAR = False
                        Dim f_nombre_DDIA = False
                        Dim f_nombre_DSER = False
                        Dim f_nombre_DDEN = False

                        ' Validando la estructura del archivo
                        Dim zippedCarpetaFile As String = archivo.Name.Substring(0, archivo.Name.Length - (archivo.Name.Length - archivo.Name.LastIndexOf(".")))

                        ' zippedCarpetaFile is the zip name without its extension. Length -
                        ' (Length - LastIndexOf(".")) reduces to LastIndexOf("."), so "lote.zip"
                        ' gives "lote". A name with no dot makes LastIndexOf -1, and Substring
                        ' then throws.
                        Directory.CreateDirectory(rutaDescarga & "\Admin\" & zippedCarpetaFile)
                        validarEntradasZip(zippedFile, rutaDescarga & "\Admin\" & zippedCarpetaFile)
                        ' The Admin copy exists only for the presence and name checks. Every path
                        ' deletes it before moving on, and the validators later read the tramas
                        ' from the Descomprimidos root.
                        zippedFile.ExtractAll(rutaDescarga & "\Admin\" & zippedCarpetaFile)

                        ' DFAC, DATE, DFAR, DDIA and DSER are required. A missing one records
                        ' error 01, which setErrores writes, mails and registers, and the user is
                        ' warned; the zip is then left, its Admin copy deleted, and the
                        ' transactions still open after the loop are rolled back. A misnamed
                        ' trama is handled the same way. Both upper- and lower-case patterns are
                        ' tried, and a match in any subfolder of the zip also counts.
                        If existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DFAC_*.txt") Or _
                           existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dfac_*.txt") Then
                            f_existe_DFAC = True
                        Else
                            ' Continue For skips the registration and the copy to Por_Procesar at
                            ' the end of the zip. The zip stays in Comprimidos, and setErrores
                            ' records it through InsertaArchivosProcesados instead.
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            ' oErrores is created anew for each zip, so the table handed to
                            ' setErrores holds only this zip's structure error.
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Factura (DFAC TXT).")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DATE_*.txt") Or _
                            existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "date_*.txt") Then
                            f_existe_DATE = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Detalle Factura (DATE TXT).")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DFAR_*.txt") Or _
                            existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dfar_*.txt") Then
                            f_existe_DFAR = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Productos de Farmacia (DFAR TXT).")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DDIA_*.txt") Or _
                            existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "ddia_*.txt") Then
                            f_existe_DDIA = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Disgnosticos (DDIA TXT).")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DSER_*.txt") Or _
                            existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dser_*.txt") Then
                            f_existe_DSER = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Servicios Proced. (DSER TXT).")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DDEN_*.txt") Or _
                            existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dden_*.txt") Then
                            ' DDEN is optional. Its absence records no error, and the dental
                            ' validator's flag is then ignored by the insert test.
                            f_existe_DDEN = True
                        End If

                        ' verificando que los nombres de las tramas correspondan al lote
                        If f_existe_DFAC And _
                            (existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DFAC_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Or _
                             existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dfac_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt")) Then
                            ' The expected name is rebuilt from the zip name pieces. For RUC R,
                            ' sede S, reception N and correlative C, the trama must be
                            ' DFAC_R_S_N_C.txt, and only the prefix may be lower case.
                            f_nombre_DFAC = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("02", "LA TRAMA Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAC TXT)")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        ' And binds tighter than Or, so this reads as (DATE exists And the
                        ' upper-case name is found) Or the lower-case name is found. f_existe_DATE
                        ' is always True here, because a missing DATE trama already continued, so
                        ' the test reduces to either name being found. The DFAR, DDIA and DSER
                        ' checks below have the same shape.
                        If f_existe_DATE And existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DATE_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Or _
                             existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "date_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Then
                            f_nombre_DATE = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("02", "LA TRAMA Detalle Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DATE TXT)")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If f_existe_DFAR And existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DFAR_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Or _
                             existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dfar_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Then
                            f_nombre_DFAR = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("02", "LA TRAMA Productos de farmacia NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAR TXT)")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If f_existe_DDIA And existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DDIA_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Or _
                             existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "ddia_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Then
                            f_nombre_DDIA = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("02", "LA TRAMA Diagnosticos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDIA TXT)")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If f_existe_DSER And existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DSER_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Or _
                             existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dser_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Then
                            f_nombre_DSER = True
                        Else
                            Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                            oErrores.EstructuraError("02", "LA TRAMA Servicios Proced. NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DSER TXT)")
                            tErrEstructura = oErrores.ListaErrores()
                            setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        ' A DDEN trama with the wrong name rejects the zip, although a zip with no
                        ' DDEN trama passes.
                        If f_existe_DDEN Then
                            If existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "DDEN_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Or _
                                 existeArchivo(rutaDescarga & "\Admin\" & zippedCarpetaFile, "dden_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt") Then
                                f_nombre_DDEN = True
                            Else
                                Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)
                                oErrores.EstructuraError("02", "LA TRAMA Servicios Odontologicos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDEN TXT)")
                                tErrEstructura = oErrores.ListaErrores()
                                setErrores(tErrEstructura, archivo, sCarpeta, oInsertarDatos)
                                MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                                Continue For
                            End If
                        End If

                        ' se borra el directorio de revision Admin luego de procesar
                        Directory.Delete(rutaDescarga & "\Admin\" & zippedCarpetaFile, True)

                        ' Declarando variables para saber el número de errores encontrados en la validación de cada trama 
                        Dim indiceTR As Integer = 0
                        ' carpeta is empty, so each trama is read straight from the Descomprimidos
                        ' root where the first extraction wrote it. The lower-case names used here
                        ' also find upper-case files on the usual case-insensitive Windows file
                        ' system.
                        Dim carpeta As String = ""

                        ' adicionando al repositorio los datos de la factura excluidos en la validacion
                        rutaFactura = rutaDescarga & carpeta & "\dfac_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt"
                        ' ListaFactura parses the DFAC trama into one row per invoice. The errors
                        ' it found are then taken from ListaErrores and start the tErrores
                        ' accumulation for this zip.
                        TFac = ObjFac.ListaFactura(rutaFactura, tDatosCorregidos)
                        tErrores = ObjFac.ListaErrores()

                        ' iErr holds the error total so far. Each later trama compares the new
                        ' total with it and writes a log line only when that trama added errors.
                        iErr = tErrores.Rows.Count

                        If iErr > 0 Then
                            ofile.WriteLine(" Hubo Errores al Validar FACTURA")
                        End If

                        'ojo cuando hay cambio de datos
                        Try
                            ' The per-clinic flag is passed to the detail and procedure validators
                            ' and, as 1 or 0, to the authorization error record.
                            bTrabajaCon9 = objLiqui.b_clinica_trabaja_con_trama_9(v_nro_ruc, v_nro_sed)
                        Catch ex As Exception
                            Throw ex
                        End Try

                        ' adicionando al repositorio los datos de los procedimientos excluidos en la validacion
                        rutaDetalle = rutaDescarga & carpeta & "\date_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt"
                        TDet = ObjDetFac.ListaDetalleFactura(rutaDetalle, bTrabajaCon9, tDatosCorregidos)

                        tErrores.Merge(ObjDetFac.ListaErrores)

                        iErrAct = tErrores.Rows.Count

                        ' The authorization consistency check runs only when the DATE validator
                        ' itself added no errors.
                        If iErrAct > iErr Then
                            iErr = iErrAct
                            ofile.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")
                        Else
                            ' An empty filter returns every row of TDet, ordered by the three
                            ' columns according to their DataType. RUC and sede take no part in
                            ' the ordering or in the grouping below.
                            Dim filasOrdenadas As DataRow() = TDet.Select("", "C_NRO_TIP_DOCPAGO ASC, C_NRO_DOC_PAGO ASC, I_NRO_CORRELA_PRESTA ASC")

                            Dim sTipoDocPago_ant As String = ""
                            Dim sfactura_ant As String = ""
                            Dim sDocAutoriza_ant As String = ""
                            Dim num_autoriza As String = ""
                            Dim sRuc As String
                            Dim sSede As String
                            Dim sTipoDocPago As String
                            Dim sfactura As String
                            Dim correlativo As Integer
                            Dim sDocAutoriza As String
                            Dim sAutorizacion As String
                            Dim mensaje_error As String
                            Dim accion_error As String
                            Dim rdnTDet As DataRow

                            ' Within one document (same type and number), every row must carry the
                            ' authorization number of the document's first row. The exception is
                            ' when either that first row or the current row has authorization type
                            ' "99". The rows are walked sorted by document and correlative, so the
                            ' rows of one document form one group wherever they stand in the file.
                            For Each rdnTDet In filasOrdenadas
                                sRuc = Trim(rdnTDet("C_NRO_RUC_PRESTA_SERVI"))
                                sSede = Trim(rdnTDet("C_NRO_SEDE_PRESTA_SERVI"))
                                sTipoDocPago = Trim(rdnTDet("C_NRO_TIP_DOCPAGO"))
                                sfactura = Trim(rdnTDet("C_NRO_DOC_PAGO"))

                                ' The IIf result is converted to Integer implicitly, so a
                                ' non-numeric correlative throws here and ends the zip in the
                                ' Catch.
                                correlativo = IIf(Trim(rdnTDet("I_NRO_CORRELA_PRESTA")) = "", "0", Trim(rdnTDet("I_NRO_CORRELA_PRESTA")))
                                sDocAutoriza = Trim(rdnTDet("C_COD_DOC_AUTORI_PRESTA"))
                                sAutorizacion = Trim(rdnTDet("C_NRO_DOC_AUTORI_PRESTA"))

                                ' For example, take sorted rows of invoice F1 with correlative 1
                                ' and authorization 111, F1/2 with 222, and F2/1 with 333, none
                                ' with authorization type 99. F1/1 sets the reference, F1/2
                                ' differs from 111 and records error 01 for correlative 2, and
                                ' F2/1 starts a new reference. The reference stays the group's
                                ' first value, so in a group 111, 222, 222 both later rows are
                                ' reported.
                                If (sTipoDocPago_ant <> sTipoDocPago) Or _
                                    (sfactura_ant <> sfactura) Then
                                    sTipoDocPago_ant = sTipoDocPago
                                    sfactura_ant = sfactura
                                    sDocAutoriza_ant = sDocAutoriza
                                    num_autoriza = sAutorizacion
                                    mensaje_error = ""
                                    accion_error = ""
                                Else
                                    If Not (sDocAutoriza = "99") And Not (sDocAutoriza_ant = "99") Then
                                        If Not (num_autoriza = sAutorizacion) Then
                                            ' Clearing PValidaDetalleFactura after the validator
                                            ' has run is what stops every insert of this lote at
                                            ' the validity test. The error row added here makes
                                            ' tErrores non-empty, so the zip ends in state 2 with
                                            ' the mismatch in its error file.
                                            ObjDetFac.PValidaDetalleFactura = 0
                                            mensaje_error = "Nº de Autorización No Valido. El comprobante:|" & (sfactura) & "| registra diferentes números de autorización, comparar el correlativo:|" & correlativo.ToString.Trim & "| con los correlativos anteriores y/o siguientes."
                                            accion_error = "DATE  Nº de Autorización No Valido. El comprobante:|" & (sfactura) & "| registra diferentes números de autorización, comparar el correlativo:|" & correlativo.ToString.Trim & "| con los correlativos anteriores y/o siguientes."
                                            ObjDetFac.EstructuraError("01", _
                                                                      sRuc, _
                                                                      sSede, _
                                                                      sTipoDocPago, _
                                                                      sfactura, _
                                                                      Now, _
                                                                      mensaje_error, _
                                                                      accion_error, _
                                                                      correlativo, _
                                                                      0, _
                                                                      "", _
                                                                      IIf(bTrabajaCon9, 1, 0), _
                                                                      -1, _
                                                                      11, _
                                                                      num_autoriza)
                                            tErrores.Merge(ObjDetFac.ListaErrores())

                                            iErrAct = tErrores.Rows.Count

                                            If iErrAct > iErr Then
                                                iErr = iErrAct
                                                ofile.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")
                                            End If

                                        End If
                                    End If
                                End If
                            Next

                        End If

                        ' adicionando al repositorio los datos de los productos farmacéuticos excluidos en la validacion
                        rutaProductos = rutaDescarga & carpeta & "\dfar_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt"
                        ' Each remaining trama follows the same pattern: parse with the validator,
                        ' merge its errors into tErrores, and log only when the total grew.
                        TProd = ObjProd.ListaProductos(rutaProductos, tDatosCorregidos)
                        tErrores.Merge(ObjProd.ListaErrores())

                        iErrAct = tErrores.Rows.Count

                        If iErrAct > iErr Then
                            iErr = iErrAct
                            ofile.WriteLine(" Hubo Errores al Validar PRODUCTOS FARMACIA")
                        End If

                        ' adicionando al repositorio los datos de los diagnósticos excluidos en la validacion
                        rutaDiagnostico = rutaDescarga & carpeta & "\ddia_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt"
                        TDiag = ObjDiag.ListaDiagnostico(rutaDiagnostico, tDatosCorregidos)
                        tErrores.Merge(ObjDiag.ListaErrores())

                        iErrAct = tErrores.Rows.Count

                        If iErrAct > iErr Then
                            iErr = iErrAct
                            ofile.WriteLine(" Hubo Errores al Validar DIAGNOSTICO")
                        End If

                        ' adicionando al repositorio los datos de los procedimientos excluidos en La validacion
                        rutaProcedimientos = rutaDescarga & carpeta & "\dser_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt"
                        TProc = ObjProc.ListaProcedimientos(rutaProcedimientos, bTrabajaCon9, tDatosCorregidos)
                        tErrores.Merge(ObjProc.ListaErrores())

                        iErrAct = tErrores.Rows.Count

                        If iErrAct > iErr Then
                            iErr = iErrAct
                            ofile.WriteLine(" Hubo Errores al Validar PROCED. SERVICIOS")
                        End If

                        ' adicionando al repositorio los datos de los servicios odontológicos excluidos en la validacion
                        If f_existe_DDEN Then
                            ' f_nombre_DDEN is always True when DDEN exists, because a wrongly
                            ' named DDEN trama already continued to the next zip.
                            If f_nombre_DDEN Then
                                rutaOdontologia = rutaDescarga & carpeta & "\dden_" & v_nro_ruc & "_" & v_nro_sed & "_" & v_num_recepcion & "_" & v_corre_rece_eps & ".txt"
                                TOdo = ObjOdo.ListaServicosOdontologicos(rutaOdontologia, tDatosCorregidos)
                                tErrores.Merge(ObjOdo.ListaErrores())
                                iErrAct = tErrores.Rows.Count

                                If iErrAct > iErr Then
                                    iErr = iErrAct
                                    ofile.WriteLine(" Hubo Errores al Validar SERVICIOS ODONTOLOGICOS")
                                End If
                            End If
                        End If

                        ' The count is of DFAC rows, including invoices that will be skipped as
                        ' already registered.
                        ofile.WriteLine(" Se intentará procesar " & TFac.Rows.Count.ToString & " FACTURA(S)")

                        ' rdn is the method-level DataRow. Each TFac row is one invoice, and its
                        ' idfactura column selects that invoice's rows from the detail, pharmacy,
                        ' diagnosis, procedure and dental tables.
                        For Each rdn In TFac.Rows

                            ' Inserts happen only when all five validators report 1, and the dental
                            ' one too when the lote has a DDEN trama. A single failing trama rejects
                            ' every invoice of the lote, and both transactions are rolled back at
                            ' the first invoice. These flags are the same for every invoice of the
                            ' lote, so the result never changes between iterations.
                            If ObjFac.PValidaFactura = 1 And ObjDetFac.PValidaDetalleFactura = 1 And ObjProd.PValidaProductos = 1 And ObjDiag.pValidaDiagnostico = 1 And ObjProc.PValidaProcedimientos = 1 And (Not f_existe_DDEN Or ObjOdo.PValidaOdontologia = 1) Then
                                ''''''''''''''''''''''''''''''''
                                '' VALIDAR EL NUMERO DE COMPROBANTE
                                ''''''''''''''''''''''''''''''''''
                                ofile.WriteLine("COMPROBANTE [" & rdn("C_NRO_RUC_PRESTA_SERVI") & "-" & _
                                                rdn("C_NRO_SEDE_PRESTA_SERVI") & "-" & _
                                                rdn("C_NRO_TIP_DOCPAGO") & "-" & _
                                                rdn("C_NRO_DOC_PAGO") & "]")

                                ' An invoice already registered is skipped with only a log line,
                                ' and none of its child rows are inserted. indiceTR counts only
                                ' the invoices actually inserted.
                                If oInsertarDatos.ValidaExisteFactura(rdn("C_NRO_RUC_PRESTA_SERVI"), _
                                                rdn("C_NRO_SEDE_PRESTA_SERVI"), _
                                                rdn("C_NRO_TIP_DOCPAGO"), _
                                                    rdn("C_NRO_DOC_PAGO"), 0) = 0 Then
                                    ' Here yyyyMMdd values become dd/MM/yyyy, while the POS5I900
                                    ' call and the interface record below receive yyyy/MM/dd.
                                    oInsertarDatos.InsertaFactura(IIf(Trim(rdn("D_FEC_ENVIO")) = "", "", Mid(rdn("D_FEC_ENVIO"), 7, 2) & "/" & _
                                                                                                    Mid(rdn("D_FEC_ENVIO"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("D_FEC_ENVIO"), 1, 4)), _
                                    rdn("D_HORA_ENVIO"), _
                                    rdn("C_NRO_TIPO_LOTE"), _
                                    rdn("C_NRO_LOTE"), _
                                    rdn("C_NRO_ENTIDAD_FINANCIA"), _
                                    rdn("C_NRO_RUC_PRESTA_SERVI"), _
                                    rdn("C_NRO_SEDE_PRESTA_SERVI"), _
                                    rdn("C_NRO_TIP_DOCPAGO"), _
                                    rdn("C_NRO_DOC_PAGO"), _
                                    rdn("C_TIP_ENTIDA_FACTURA"), _
                                    IIf(Trim(rdn("C_FEC_EMISION")) = "", "", Mid(rdn("C_FEC_EMISION"), 7, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 1, 4)), _
                                    rdn("C_NRO_MECAPAGO"), _
                                    CInt(Double.Parse(IIf(Trim(rdn("I_CANT_SERVI_PRESTA")) = "", "0.00", rdn("I_CANT_SERVI_PRESTA")))), _
                                    IIf(Trim(rdn("C_FEC_INI_PERI_PACTA")) = "", "", Mid(rdn("C_FEC_INI_PERI_PACTA"), 7, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_INI_PERI_PACTA"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_INI_PERI_PACTA"), 1, 4)), _
                                Double.Parse(IIf(Trim(rdn("F_MONTO_PREPACTADO")) = "", "0.00", rdn("F_MONTO_PREPACTADO"))), _
                                rdn("C_NRO_TIPOMONEDA"), _
                                Double.Parse(IIf(Trim(rdn("F_MONTO_NETO")) = "", "0.00", rdn("F_MONTO_NETO"))), _
                                Double.Parse(IIf(Trim(rdn("F_IGV_MONTO")) = "", "0.00", rdn("F_IGV_MONTO"))), _
                                Double.Parse(IIf(Trim(rdn("F_MONTO_TOTAL")) = "", "0.00", rdn("F_MONTO_TOTAL"))), _
                                rdn("C_NRO_TIPDOC_REF"), _
                                    rdn("C_NRO_DOCREF"), _
                                    rdn("C_IND_GLOB_DOCFAC"), _
                                    IIf(Trim(rdn("C_FEC_RECEP_TRANSA")) = "", "", Mid(rdn("C_FEC_RECEP_TRANSA"), 7, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_RECEP_TRANSA"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_RECEP_TRANSA"), 1, 4)), _
                                    IIf(Trim(rdn("D_FEC_RECEP_DOC")) = "", "", Mid(rdn("D_FEC_RECEP_DOC"), 7, 2) & "/" & _
                                                                                                    Mid(rdn("D_FEC_RECEP_DOC"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("D_FEC_RECEP_DOC"), 1, 4)), _
                                    rdn("C_COD_SEPS_ENTI_PRESTASERVI"), rdn("C_NRO_RECEP_EPS"))
                                    ' verificando si se inicio la transaccion para cargar a la factura 
                                    ' y sus datos relacionados con exito, de lo contrario se abandona la carga atómica 
                                    ' del lote y se inicia la carga del siguiente lote
                                    If Not (oInsertarDatos.bProcesTEDEFOK) Then
                                        ' InsertaFactura signals failure through the TEDEF flag.
                                        ' Clearing the INSUNIX flag as well makes the code after
                                        ' the invoice loop roll back both transactions, and
                                        ' clearing i_existeTrxCorrectoIniciado ends the zip loop
                                        ' once this zip has been registered.
                                        vEstadoProc = 2
                                        oInsertarDatos.bProcesINSUNIXOK = False
                                        i_existeTrxCorrectoIniciado = False
                                        Exit For
                                    End If
                                    ' The detail rows are selected by the invoice's idFActura. The
                                    ' section returned becomes s_seccion for the INSUNIX and
                                    ' interface records. A "" return together with a cleared flag
                                    ' means the grid or i_opcion asked to reject the lote.
                                    s_seccion = InsertarDetalleFactura(TDet, rdn("idFActura"), oInsertarDatos, v_num_recepcion, s_clinica, b_accion_todos, i_opcion)

                                    ' verificando si se inicio la transaccion para cargar a la factura 
                                    ' y sus datos relacionados con exito, de lo contrario se abandona la carga atómica 
                                    ' del lote y se inicia la carga del siguiente lote
                                    If Not (oInsertarDatos.bProcesTEDEFOK) Then
                                        vEstadoProc = 2
                                        oInsertarDatos.bProcesINSUNIXOK = False
                                        i_existeTrxCorrectoIniciado = False
                                        Exit For
                                    End If

                                    ' C_NRO_DOC_PAGO is split at its first "-". The part before
                                    ' becomes a Short series and the part after an Integer, so
                                    ' "001-0012345" gives 1 and 12345. With no dash, InStr returns
                                    ' 0 and Mid receives length -1, which throws. Document types
                                    ' 01, 03, 06, 07 and 02 map to 1, 2, 6, 7 and 22, and any
                                    ' other to "". Currency 01 gives MN and 02 gives ME.
                                    ' C_NRO_DOCREF supplies a series from characters 1-3 and a
                                    ' number from 5-11.
                                    s_resultado = oInsertarDatos.execSP_POS5I900("1", _
                                                                    nro_sucursal, _
                                                                    s_seccion, _
                                                                    Short.Parse(Mid(rdn("C_NRO_DOC_PAGO"), 1, InStr(rdn("C_NRO_DOC_PAGO"), "-", CompareMethod.Binary) - 1)), _
                                                                    Integer.Parse(Mid(rdn("C_NRO_DOC_PAGO"), InStr(rdn("C_NRO_DOC_PAGO"), "-", CompareMethod.Binary) + 1)), _
                                                                    IIf(rdn("C_NRO_TIP_DOCPAGO") = "01", "1", IIf(rdn("C_NRO_TIP_DOCPAGO") = "03", "2", IIf(rdn("C_NRO_TIP_DOCPAGO") = "06", "6", IIf(rdn("C_NRO_TIP_DOCPAGO") = "07", "7", IIf(rdn("C_NRO_TIP_DOCPAGO") = "02", "22", ""))))), _
                                                                    IIf(rdn("C_NRO_TIPOMONEDA") = "01", "MN", IIf(rdn("C_NRO_TIPOMONEDA") = "02", "ME", "")), _
                                                                    IIf(Trim(rdn("C_FEC_EMISION")) = "", "", Mid(rdn("C_FEC_EMISION"), 1, 4) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 7, 2)), _
                                                                      IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & _
                                                                                                    Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & _
                                                                                                    Mid(Format(Today, "yyyyMMdd"), 7, 2)), _
                                                                      IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & _
                                                                                                    Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & _
                                                                                                    Mid(Format(Today, "yyyyMMdd"), 7, 2)), _
                                    Double.Parse(IIf(Trim(rdn("F_MONTO_NETO")) = "", "0.00", rdn("F_MONTO_NETO"))), _
                                    Double.Parse(IIf(Trim(rdn("F_IGV_MONTO")) = "", "0.00", rdn("F_IGV_MONTO"))), _
                                    Double.Parse("0.00"), _
                                    Double.Parse("0.00"), _
                                    Double.Parse(IIf(Trim(rdn("F_MONTO_TOTAL")) = "", "0.00", rdn("F_MONTO_TOTAL"))), _
                                    v_nro_ruc, _
                                    "102", _
                                    Double.Parse("0.00"), _
                                    "USER", _
                                    Double.Parse("0.00"), _
                                    IIf(rdn("C_NRO_TIPDOC_REF") = "F", "1", IIf(rdn("C_NRO_TIPDOC_REF") = "C", "6", IIf(rdn("C_NRO_TIPDOC_REF") = "D", "7", ""))), _
                                    Mid(rdn("C_NRO_DOCREF"), 1, 3), _
                                    Mid(rdn("C_NRO_DOCREF"), 5, 7), _
                                    "200901", _
                                    "", _
                                    "NO", _
                                    Double.Parse("0.00"), _
                                "INS", "", IIf(Trim(rdn("C_FEC_EMISION")) = "", "", Mid(rdn("C_FEC_EMISION"), 1, 4) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 7, 2)), _
                                IIf(Math.Round(Double.Parse(rdn("F_MONTO_TOTAL")), 2) = Math.Round(Double.Parse(rdn("F_MONTO_NETO")), 2), "RE", IIf(Math.Round(Double.Parse(rdn("F_IGV_MONTO")) + Double.Parse(rdn("F_MONTO_NETO")), 2) = Math.Round(Double.Parse(rdn("F_MONTO_TOTAL")), 2), "PA", "NN")), _
                                    "", "PEN", "", "", v_num_recepcion, cod_prov_lp)

                                    ' verificando si se inicio la transaccion para cargar a la factura 
                                    ' y sus datos relacionados con exito, de lo contrario se abandona la carga atómica 
                                    ' del lote y se inicia la carga del siguiente lote
                                    If Not (oInsertarDatos.bProcesINSUNIXOK) Then
                                        ' POS5I900 signals failure through the INSUNIX flag. Among
                                        ' its arguments, the RE/PA/NN value compares amounts
                                        ' rounded to two decimals: RE when total equals net, PA
                                        ' when net plus IGV equals total, and NN otherwise. So net
                                        ' 100, IGV 18 and total 118 give PA. Those Parse calls
                                        ' have no blank default, so an empty amount throws and
                                        ' sends the zip to the Catch.
                                        vEstadoProc = 2
                                        oInsertarDatos.bProcesTEDEFOK = False
                                        i_existeTrxCorrectoIniciado = False
                                        Exit For
                                    End If

                                    ' registro de la carga de la tabla INTRFAZ_COA_TEDEF
                                    oInsertarDatos.InsertaINTRFAZ_COA_TEDEF("1", nro_sucursal, s_seccion, _
                                                                            Short.Parse(Mid(rdn("C_NRO_DOC_PAGO"), 1, InStr(rdn("C_NRO_DOC_PAGO"), "-", CompareMethod.Binary) - 1)), _
                                                                            Integer.Parse(Mid(rdn("C_NRO_DOC_PAGO"), InStr(rdn("C_NRO_DOC_PAGO"), "-", CompareMethod.Binary) + 1)), _
                                                                            IIf(rdn("C_NRO_TIP_DOCPAGO") = "01", "1", IIf(rdn("C_NRO_TIP_DOCPAGO") = "03", "2", IIf(rdn("C_NRO_TIP_DOCPAGO") = "06", "6", IIf(rdn("C_NRO_TIP_DOCPAGO") = "07", "7", IIf(rdn("C_NRO_TIP_DOCPAGO") = "02", "22", "--"))))), _
                                                                            IIf(rdn("C_NRO_TIPOMONEDA") = "01", "MN", IIf(rdn("C_NRO_TIPOMONEDA") = "02", "ME", "")), _
                                                                            IIf(Trim(rdn("C_FEC_EMISION")) = "", "", Mid(rdn("C_FEC_EMISION"), 1, 4) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 7, 2)), _
                                                                            IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & _
                                                                                                            Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & _
                                                                                                          Mid(Format(Today, "yyyyMMdd"), 7, 2)), _
                                                                            IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & _
                                                                                                    Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & _
                                                                                                  Mid(Format(Today, "yyyyMMdd"), 7, 2)), _
                                                                   Double.Parse(IIf(Trim(rdn("F_MONTO_NETO")) = "", "0.00", rdn("F_MONTO_NETO"))), _
                                                                   Double.Parse(IIf(Trim(rdn("F_IGV_MONTO")) = "", "0.00", rdn("F_IGV_MONTO"))), _
                                                                   Double.Parse("0.00"), _
                                                                   Double.Parse("0.00"), _
                                                                   Double.Parse(IIf(Trim(rdn("F_MONTO_TOTAL")) = "", "0.00", rdn("F_MONTO_TOTAL"))), _
                                                                   v_nro_ruc, _
                                                                   "102", _
                                                                   Double.Parse("0.00"), _
                                                                   "USER", _
                                                                   Double.Parse("0.00"), _
                                                                   IIf(rdn("C_NRO_TIPDOC_REF") = "F", "1", IIf(rdn("C_NRO_TIPDOC_REF") = "C", "6", IIf(rdn("C_NRO_TIPDOC_REF") = "D", "7", ""))), _
                                                                   Mid(rdn("C_NRO_DOCREF"), 1, 3), _
                                                                   Mid(rdn("C_NRO_DOCREF"), 5, 7), _
                                                                   "200901", _
                                                                   "", _
                                                                   "NO", _
                                                                   Double.Parse("0.00"), _
                                                                   Mid(s_resultado, 1, 1), _
                                                                   "INS", _
                                                                   Mid(s_resultado, 3, Len(s_resultado)), _
                                                                   "PEN", _
                                                                   IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & _
                                                                                                   Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & _
                                                                                                 Mid(Format(Today, "yyyyMMdd"), 7, 2)), _
                                                                   IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & _
                                                                                                   Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & _
                                                                                                 Mid(Format(Today, "yyyyMMdd"), 7, 2)), _
                                                                   "", _
                                                                   IIf(Trim(rdn("C_FEC_EMISION")) = "", "", Mid(rdn("C_FEC_EMISION"), 1, 4) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 5, 2) & "/" & _
                                                                                                    Mid(rdn("C_FEC_EMISION"), 7, 2)), _
                                                                   IIf(Math.Round(Double.Parse(rdn("F_MONTO_TOTAL")), 2) = Math.Round(Double.Parse(rdn("F_MONTO_NETO")), 2), "RE", IIf(Math.Round(Double.Parse(rdn("F_IGV_MONTO")) + Double.Parse(rdn("F_MONTO_NETO")), 2) = Math.Round(Double.Parse(rdn("F_MONTO_TOTAL")), 2), "PA", "NN")), _
                                                                   "", "", v_num_recepcion, cod_prov_lp)
                                    ' verificando si se inicio la transaccion para cargar a la factura 
                                    ' y sus datos relacionados con exito, de lo contrario se abandona la carga atómica 
                                    ' del lote y se inicia la carga del siguiente lote
                                    If Not (oInsertarDatos.bProcesTEDEFOK) Then
                                        ' The interface record just above repeats the POS5I900
                                        ' arguments and adds s_resultado, split into its first
                                        ' character and the text from position 3 on, so "x|text"
                                        ' gives "x" and "text". Its document-type fallback is "--"
                                        ' instead of "". Its failure is signalled through the
                                        ' TEDEF flag.
                                        vEstadoProc = 2
                                        oInsertarDatos.bProcesINSUNIXOK = False
                                        i_existeTrxCorrectoIniciado = False
                                        Exit For
                                    End If

                                    ' The child inserts run in a fixed order: pharmacy, then
                                    ' diagnoses, then procedures and dental. The TEDEF flag is
                                    ' checked after each group so that a failure stops the
                                    ' remaining inserts.
                                    InsertaProductos(TProd, rdn("idfactura"), oInsertarDatos)
                                    ' verificando si se inicio la transaccion para cargar a la factura 
                                    ' y sus datos relacionados con exito, de lo contrario se abandona la carga atómica 
                                    ' del lote y se inicia la carga del siguiente lote
                                    If Not (oInsertarDatos.bProcesTEDEFOK) Then
                                        vEstadoProc = 2
                                        oInsertarDatos.bProcesINSUNIXOK = False
                                        i_existeTrxCorrectoIniciado = False
                                        Exit For
                                    End If

                                    InsertaDiagnosticos(TDiag, rdn("idfactura"), oInsertarDatos)
                                    ' verificando si se inicio la transaccion para cargar a la factura 
                                    ' y sus datos relacionados con exito, de lo contrario se abandona la carga atómica 
                                    ' del lote y se inicia la carga del siguiente lote
                                    If Not (oInsertarDatos.bProcesTEDEFOK) Then
                                        vEstadoProc = 2
                                        oInsertarDatos.bProcesINSUNIXOK = False
                                        i_existeTrxCorrectoIniciado = False
                                        Exit For
                                    End If

                                    ' Procedures and dental rows are inserted back to back, and a
                                    ' single flag check follows both.
                                    InsertaProcedimientosServicios(TProc, rdn("idfactura"), oInsertarDatos)
                                    ' The dental rows; TOdo is empty when the lote has no DDEN trama.
                                    IngresaServiciosOdontologicos(TOdo, rdn("idfactura"), oInsertarDatos)
                                    ' verificando si se inicio la transaccion para cargar procedimientos relacionados a la factura 
                                    ' con exito, de lo contrario se abandona la carga atómica 
                                    ' del lote y se inicia la carga del siguiente lote
                                    If Not (oInsertarDatos.bProcesTEDEFOK) Then
                                        vEstadoProc = 2
                                        oInsertarDatos.bProcesINSUNIXOK = False
                                        i_existeTrxCorrectoIniciado = False
                                        Exit For
                                    End If

                                    ' indiceTR is advanced only after every insert of the invoice
                                    ' has kept both flags set.
                                    indiceTR += 1
                                Else
                                    ofile.WriteLine(" EL COMPROBANTE YA ESTA REGISTRADO EN LA BASE DE DATOS")
                                End If

                            Else
                                ' s_mensaje here is the class field, which the caller reads after
                                ' Insert returns False.
                                s_mensaje = "EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES, verificar la carpeta de Errores."
                                ofile.WriteLine(" EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES")

                                If ObjFac.PValidaFactura = 0 Then
                                    ofile.WriteLine(" VERIFICAR TXT FACTURA")
                                End If

                                If ObjDetFac.PValidaDetalleFactura = 0 Then
                                    ofile.WriteLine(" VERIFICAR TXT DETALLE FACTURA")
                                End If

                                If ObjProd.PValidaProductos = 0 Then
                                    ofile.WriteLine(" VERIFICAR TXT PRODUCTOS FARMACIA")
                                End If

                                If ObjDiag.pValidaDiagnostico = 0 Then
                                    ofile.WriteLine(" VERIFICAR TXT DIAGNOSTICOS")
                                End If

                                If ObjProc.PValidaProcedimientos = 0 Then
                                    ofile.WriteLine(" VERIFICAR TXT PROCED. SERVICIOS")
                                End If

                                ' The flag is cleared just before it is tested, so the inner test
                                ' always rolls back when a TEDEF transaction is flagged as begun.
                                ' The INSUNIX flag below is handled the same way.
                                oInsertarDatos.bProcesTEDEFOK = False

                                ' reiniciando la creacion de las transacciones
                                If oInsertarDatos.bIniTrTEDEF Then
                                    If Not (oInsertarDatos.bProcesTEDEFOK) Then
                                        Call rollbackTr(1, oInsertarDatos)
                                    End If
                                End If

                                oInsertarDatos.bProcesINSUNIXOK = False

                                ' reiniciando la creacion de las transacciones
                                If oInsertarDatos.bIniTrINSUNIX Then
                                    If Not (oInsertarDatos.bProcesINSUNIXOK) Then
                                        Call rollbackTr(2, oInsertarDatos)
                                    End If
                                End If

                            End If
                            ' This runs after every invoice, including rejected ones. The
                            ' error-count test below turns the state back to 2 when any trama
                            ' reported errors, and the flag checks after that do the same for a
                            ' rolled-back transaction.
                            vEstadoProc = 1
                        Next

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        '' generando el archivo de errores del lote
                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                        ' adaptación del algoritmo de generación del nombre del archivo de errores
                        If tErrores.Rows.Count > 0 Then
                            ' Any error row, from a rejected lote or from a lote whose invoices
                            ' were still inserted, gives state 2. All rows go to the database, to
                            ' the error file and to the clinic by mail.
                            vEstadoProc = 2
                            Dim zippedCarpetaFileError As String = archivo.Name.Substring(0, archivo.Name.Length - (archivo.Name.Length - archivo.Name.LastIndexOf(".")))

                            Directory.CreateDirectory(sCarpeta & "\Errores\" & zippedCarpetaFileError)

                            Dim carpetaErrores As String = sCarpeta & "\Errores\" & zippedCarpetaFileError & "\"
                            Dim sTiempo = oInsertarDatos.Tiempo

                            ' The error file sits in Errores under a folder named after the zip,
                            ' and its name is the zip name without extension plus the Tiempo value
                            ' from InsertarDatos. The mail below attaches the same path.
                            Dim oStream As Stream = File.OpenWrite(carpetaErrores + zippedCarpetaFileError + "_" + sTiempo + ".txt")
                            Dim writer As New StreamWriter(oStream, System.Text.Encoding.UTF8)
                            Dim sCorrelativo As String
                            Dim oInsertaError As InsertarDatos

                            '' insertando errores en la base y en el archivo *.txt
                            For Each rdnError As DataRow In tErrores.Rows
                                ' Short correlatives are handed to LlenaCeros with width 5 for the
                                ' text file only. The database row receives the original value.
                                sCorrelativo = rdnError("C_NRO_CORRE_PRESTA")
                                If sCorrelativo.Length < 5 Then
                                    sCorrelativo = oInsertarDatos.LlenaCeros(Val(sCorrelativo), 5)
                                End If
                                ' A fresh InsertarDatos is used for each error row instead of
                                ' oInsertarDatos.
                                oInsertaError = New InsertarDatos
                                oInsertaError.InsertaErrores(rdnError("c_nro_ruc_presta_servi"), _
                                                             rdnError("c_nro_sede_presta_servi"), _
                                                             rdnError("c_nro_tip_docpago"), _
                                                             rdnError("IDFACTURA"), _
                                                             CDate(rdnError("FECHAREGISTRO")).ToShortDateString, _
                                                             rdnError("DESCRIPCION"), _
                                                             rdnError("OBSERVACIONES"), _
                                                             archivo.Name, _
                                                             rdnError("C_NRO_CORRE_PRESTA"), _
                                                             rdnError("C_NRO_CORRE_ATE"), _
                                                             2, _
                                                             4, _
                                                             "")
                                oInsertaError = Nothing
                                ' Each text line holds the invoice id, two spaces, the padded
                                ' correlative, today's short date, ERR and the observation.
                                writer.WriteLine(rdnError("IDFACTURA") & "  " & sCorrelativo & " " & Date.Now.ToShortDateString & " " & "ERR" & " " & rdnError("OBSERVACIONES"))
                            Next

                            writer.Close()

                            Dim s_de As String
                            Dim s_para As String
                            Dim s_pass As String
                            Dim s_server As String
                            Dim n_puerto As String

                            ' Mail settings come from appSettings. A missing key makes ToString
                            ' throw, which ends the zip in the Catch. The strPara value is
                            ' replaced below by the clinic's email.
                            s_server = ConfigurationManager.AppSettings("strSMTP").ToString
                            s_de = ConfigurationManager.AppSettings("strDe").ToString
                            s_para = ConfigurationManager.AppSettings("strPara").ToString
                            s_pass = ConfigurationManager.AppSettings("strPass").ToString
                            n_puerto = ConfigurationManager.AppSettings("strPuerto").ToString

                            Dim s_asunto As String
                            Dim s_attach As String
                            Dim s_mensaje As String
                            Dim s_estado_mail As String
                            Dim s_proveedor As String
                            Dim dt_clinica As DataTable

                            s_attach = carpetaErrores & zippedCarpetaFileError & "_" & sTiempo & ".txt"
                            s_asunto = ConfigurationManager.AppSettings("asunto_respuesta_servidor").ToString

                            s_estado_mail = ""
                            ' This tests Insert's own i_opcion. An option 3 read from the grid
                            ' inside InsertarDetalleFactura does not reach here, because that
                            ' parameter is passed ByVal.
                            If i_opcion = 3 Then
                                s_estado_mail = ConfigurationManager.AppSettings("estado_lote_rechazado").ToString
                            Else
                                s_estado_mail = ConfigurationManager.AppSettings("estado_errores_validacion").ToString
                            End If

                            ' The clinic is looked up by RUC only, and its first row supplies the
                            ' name and recipient. With no row, Rows(0) throws and the zip ends in
                            ' the Catch.
                            dt_clinica = objLiqui.ListaDatos("select idclinica, nombreclinica, ruc, email from clinica where ruc='" & v_nro_ruc.Replace("'", "''") & "'")
                            s_proveedor = dt_clinica.Rows(0).Item("nombreclinica").ToString
                            s_para = dt_clinica.Rows(0).Item("email").ToString
                            s_mensaje = "Sres. " & s_proveedor & " : " & vbCr & " Por intermedio de la presente se remite adjunto el lote " & _
                                        v_num_recepcion & " del proceso de facturacion 837 " & vbCr & "Atentamente " & vbCr & vbCr & " Compañía de Seguros Ejemplo"

                            ' EnviarMail rethrows on failure. A send error then reaches the Catch
                            ' after the error rows are already stored and the error file is
                            ' written.
                            Call EnviarMail(s_de, _
                                            s_para, _
                                            s_asunto & "_" & zippedCarpetaFileError & "_" & sTiempo & "_" & s_estado_mail, _
                                            s_mensaje, _
                                            s_attach, _
                                            s_server, _
                                            s_pass, _
                                            n_puerto)

                            ' envio de correos adicionales
                            tCorreos = objLiqui.ListaDatos("select correo_adicional from clinica_correos where ruc='" & v_nro_ruc.Replace("'", "''") & "' and idclinica=" & Long.Parse(v_nro_sed).ToString)

                            ' Each extra address gets a separate message with the same subject,
                            ' body and attachment.
                            If tCorreos.Rows.Count > 0 Then
                                For pidx = 0 To tCorreos.Rows.Count - 1
                                    s_para = tCorreos.Rows(pidx).Item("correo_adicional").ToString
                                    Call EnviarMail(s_de, _
                                            s_para, _
                                            s_asunto & "_" & zippedCarpetaFileError & "_" & sTiempo & "_" & s_estado_mail, _
                                            s_mensaje, _
                                            s_attach, _
                                            s_server, _
                                            s_pass, _
                                            n_puerto)
                                Next
                            End If

                        Else
                            vEstadoProc = 1
                        End If

                        tErrores.Dispose()
                        tErrores.Clear()

                        tErrEstructura.Dispose()
                        tErrEstructura.Clear()

                        ' verificando si se deshacen las transacciones por errores en la inserción para cada trama: TEDEF,INSUNIX
                        ' si se hizo el rollback, se añade el estado 2 en la tabla de archivos procesados
                        If Not (oInsertarDatos.bProcesTEDEFOK) Then
                            ' reiniciando la creacion de las transacciones
                            If oInsertarDatos.bIniTrTEDEF Then
                                Call rollbackTr(1, oInsertarDatos)
                            End If
                            vEstadoProc = 2
                        Else
                            ' se hizo la carga con tra satisfactoria
                            Call CommitTr(1, oInsertarDatos) ' hace el commit para implementar los registros en la base de datos
                            ' CommitTr has already called endTrTEDEF for this commit, so this is
                            ' its second call. The INSUNIX branch below does the same.
                            oInsertarDatos.endTrTEDEF()
                        End If

                        If Not (oInsertarDatos.bProcesINSUNIXOK) Then
                            ' reiniciando la creacion de las transacciones
                            If oInsertarDatos.bIniTrINSUNIX Then
                                Call rollbackTr(2, oInsertarDatos)
                            End If
                            vEstadoProc = 2
                        Else
                            ' se hizo la carga con tra satisfactoria
                            Call CommitTr(2, oInsertarDatos) ' hace el commit para implementar los registros en la base de datos
                            oInsertarDatos.endTrINSUNIX()
                        End If

                        ' insertando el lote como: procesado y validado
                        Dim oRegistro As New InsertarDatos
                        ' The state is registered with today's short date through a fresh
                        ' InsertarDatos. For state 2, CopyTo without overwrite throws when
                        ' Por_Procesar already holds a file of that name.
                        oRegistro.registra_archivo_procesado_int(archivo.Name, _
                                                          Date.Now.ToShortDateString, vEstadoProc)
                        oRegistro = Nothing
                        If vEstadoProc = 2 Then
                            archivo.CopyTo(sCarpeta & "\Por_Procesar\" & archivo.Name)
                        End If
                    End If

                    ' Stops after a zip whose inserts failed. The zip is registered first, so the
                    ' remaining matches are left for a later run.
                    If Not i_existeTrxCorrectoIniciado Then Exit For

                Next
                ' si hubo problemas al iniciar la creación de transações de cada conjunto de validación
                '  se deshacen los cambios en la base de datos
                If Not (oInsertarDatos.bProcesTEDEFOK) Or oInsertarDatos.bIniTrTEDEF Then
                    ' reiniciando la creacion de las transacciones
                    If oInsertarDatos.bIniTrTEDEF Then
                        ' Transactions still open are rolled back here when the loop was left
                        ' early, for example when the user chose to stop after a failed start or
                        ' a zip failed the structure checks.
                        Call rollbackTr(1, oInsertarDatos)
                    End If
                    ' This block ends transactions still flagged as begun when the loop was left
                    ' early. It also forces state 2 whenever a flag is cleared, even if the
                    ' transaction was already ended.
                    vEstadoProc = 2
                End If

                If Not (oInsertarDatos.bProcesINSUNIXOK) Or oInsertarDatos.bIniTrINSUNIX Then
                    ' reiniciando la creacion de las transacciones
                    If oInsertarDatos.bIniTrINSUNIX Then
                        Call rollbackTr(2, oInsertarDatos)
                    End If
                    vEstadoProc = 2
                End If
            End If

            ofile.WriteLine("Insert: Fin Proceso < OK >")

            ofile.Close()

            ' Only sLote, the last zip reached, is moved on state 2: it is copied to Por_Procesar
            ' if not already there and deleted from Comprimidos.
            If vEstadoProc = 2 Then
                If Not (sLote = "") Then
                    ' si se procesa con errores, se devuelve al punto de partida para ser revisado con la nueva estructura
                    Dim zippedFile As New FileInfo(sCarpeta & "\Comprimidos\" & sLote)
                    If Not File.Exists(sCarpeta & "\Por_Procesar\" & sLote) Then
                        zippedFile.CopyTo(sCarpeta & "\Por_Procesar\" & sLote)
                    End If
                    zippedFile.Delete()
                    zippedFile = Nothing
                End If

                Insert = False
            Else
                s_mensaje = ""
                Insert = True
            End If
        Catch ex As Exception
            ' Any exception aborts the current zip. Both transactions are rolled back if started,
            ' and sLote is registered with state 2 and moved to Por_Procesar. The user sees the
            ' message, and the call returns False.
            ' The log is already closed when the failure came after the end of the process.
            If ofile.BaseStream IsNot Nothing Then ofile.WriteLine("Insert - Error: " & ex.Message)
            ofile.Close()

            If Not (oInsertarDatos Is Nothing) Then
                ' reiniciando la creacion de las transacciones
                If oInsertarDatos.bIniTrTEDEF Then
                    Call rollbackTr(1, oInsertarDatos)
                End If
                ' reiniciando la creacion de las transacciones
                If oInsertarDatos.bIniTrINSUNIX Then
                    Call rollbackTr(2, oInsertarDatos)
                End If
            End If

            ' insertamos un lote como no procesado 2 - estado que representa lote por procesar = con errores
            If Not (sLote = "") Then
                Dim oRegistro As New InsertarDatos
                oRegistro.registra_archivo_procesado_int(sLote, _
                                        Date.Now.ToShortDateString, 2)
                ' si se procesa con errores, se devuelve al punto de partida para ser revisado con la nueva estructura

                Dim zippedFile As New FileInfo(sCarpeta & "\Comprimidos\" & sLote)
                ' The zip may already be back in Por_Procesar, copied there for a state 2 before
                ' the failure.
                If Not File.Exists(sCarpeta & "\Por_Procesar\" & sLote) Then
                    zippedFile.CopyTo(sCarpeta & "\Por_Procesar\" & sLote)
                End If
                zippedFile.Delete()
                zippedFile = Nothing

                oRegistro = Nothing
            End If

            ' The user sees the message for any failure, and Insert returns False without
            ' rethrowing.
            MsgBox("Problemas al cargar el lote(A)." & vbCrLf & vbCrLf & "Error: " + ex.Message)
            Insert = False
        Finally
            ' The locals are released without an explicit Dispose. The validators and tables held
            ' in fields stay with the Inserta instance.
            If Not (objLiqui Is Nothing) Then
                objLiqui = Nothing
            End If
            If Not (oInsertarDatos Is Nothing) Then
                oInsertarDatos = Nothing
            End If
            If Not (ofile Is Nothing) Then
                ofile = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' bd 1 selects TEDEF and bd 2 selects INSUNIX, and any other value does nothing. If Commit
    ''' throws, endTr is skipped and the exception goes to the caller.
    ''' </summary>
    Private Sub CommitTr(ByVal bd As Integer, ByVal oInsertarDatos As InsertarDatos)
        Try
            If bd = 1 Then
                oInsertarDatos.trTEDEF.Commit()
                oInsertarDatos.endTrTEDEF()
            ElseIf bd = 2 Then
                oInsertarDatos.trINSUNIX.Commit()
                oInsertarDatos.endTrINSUNIX()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors CommitTr. The rollback and the endTr call for the chosen transaction run in that
    ''' order, and a failure skips endTr.
    ''' </summary>
    Private Sub rollbackTr(ByVal bd As Integer, ByVal oInsertarDatos As InsertarDatos)
        Try
            If bd = 1 Then
                oInsertarDatos.trTEDEF.Rollback()
                oInsertarDatos.endTrTEDEF()
            ElseIf bd = 2 Then
                oInsertarDatos.trINSUNIX.Rollback()
                oInsertarDatos.endTrINSUNIX()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Declared as a Function without a return type, so it returns Object Nothing. Callers use it
    ''' as a procedure. Each call appends the sender, recipient, subject, attachment and outcome to
    ''' envio_de_correos.log.
    ''' </summary>
    Public Function EnviarMail(ByVal StrDesde As String, ByVal StrPara As String, ByVal StrAsunto As String, ByVal StrMensaje As String, ByVal StrFile As String, ByVal ServerSMTP As String, ByVal strPasss As String, ByVal strPuerto As String)

        Dim ofile As New StreamWriter(My.Application.Info.DirectoryPath & "\envio_de_correos.log", True)
        ofile.WriteLine(get_fecha_hora_actual_Str())
        ofile.WriteLine("Desde            : " & StrDesde)
        ofile.WriteLine("Para             : " & StrPara)
        ofile.WriteLine("Asunto           : " & StrAsunto)
        ofile.WriteLine("Docs. Adjuntos   : " & StrFile)

        Try

            Dim cliente As SmtpClient
            ' Each address is parsed by MailAddress, which throws on an empty string or on text
            ' that is not one valid address. The failure is logged and rethrown.
            Dim mandarMail As New MailMessage(New MailAddress(StrDesde.Trim), New MailAddress(StrPara))

            mandarMail.Subject = StrAsunto.Trim()
            mandarMail.Body = StrMensaje.Trim() & vbNewLine
            mandarMail.Priority = MailPriority.High

            If StrFile <> "" Then
                Dim Adjunto As New Attachment(StrFile)
                mandarMail.Attachments.Add(Adjunto)
            End If

            cliente = New SmtpClient
            ' The sender address doubles as the SMTP user name, with strPasss as the password.
            cliente.Credentials = New System.Net.NetworkCredential(StrDesde, strPasss)
            cliente.Host = ServerSMTP
            ' strPuerto is converted to Integer implicitly, so non-numeric text throws before
            ' anything is sent.
            cliente.Port = strPuerto
            ' The connection turns into TLS (STARTTLS) before the credentials go out.
            cliente.EnableSsl = True
            cliente.Send(mandarMail)
            ' Disposing the message and its attachment releases the attached error file.
            mandarMail.Attachments.Dispose()
            mandarMail.Dispose()

            ofile.WriteLine("Estado de envio  : OK")
            ofile.WriteLine("Errores al enviar: Ninguno.")

        Catch ex As Exception
            ' The failure is logged before rethrowing, and the Finally closes the log on both
            ' paths.
            ofile.WriteLine("Estado de envio  : NO SE PUDO ENVIAR")
            ofile.WriteLine("Errores al enviar: " & ex.Message)
            Throw ex
        Finally
            If Not ofile Is Nothing Then
                ofile.Close()
                ofile = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Handles a structure error found before parsing. It writes the rows to the same Errores
    ''' layout Insert uses, mails the clinic only when strPass is not empty, and registers the zip
    ''' through InsertaArchivosProcesados with state 0, even when tError has no rows.
    ''' </summary>
    Private Sub setErrores(ByVal tError As DataTable, ByVal f As FileInfo, ByVal ruta As String, ByVal oInsertarDatos As InsertarDatos)
        Dim sRuc As String = Mid(f.Name, 5, 11)
        Dim sedes As String = Mid(f.Name, 17, 5)
        Dim sNumRece As String = Mid(f.Name, 23, 7)
        Dim objLiqui As Liquidaciones = Nothing

        Try
            If tError.Rows.Count > 0 Then

                Dim zippedCarpetaFileError As String = f.Name.Substring(0, f.Name.Length - (f.Name.Length - f.Name.LastIndexOf(".")))

                Directory.CreateDirectory(ruta & "\Errores\" & zippedCarpetaFileError)

                Dim carpetaErrores As String = ruta & "\Errores\" & zippedCarpetaFileError & "\"
                Dim sTiempo = oInsertarDatos.Tiempo

                Dim oStream As Stream = File.OpenWrite(carpetaErrores + zippedCarpetaFileError + "_" + sTiempo + ".txt")
                Dim writer As New StreamWriter(oStream, System.Text.Encoding.UTF8)
                Dim sRucSede As String
                ' escribiendo los errores en el archivo *.txt
                For Each rdn As Data.DataRow In tError.Rows
                    sRucSede = sRuc & " " & sedes
                    ' Each line holds the error id, two spaces, RUC and sede from the zip name,
                    ' today's short date, ERR and the description.
                    writer.WriteLine(rdn("IDERROR") & "  " & sRucSede & " " & Date.Now.ToShortDateString & " " & "ERR" & " " & rdn("DESCRIPCION"))
                Next

                writer.Close()
                oStream.Close()

                Dim s_de As String
                Dim s_para As String
                Dim s_pass As String
                Dim s_server As String
                Dim nPuerto As String

                s_server = ConfigurationManager.AppSettings("strSMTP").ToString
                s_de = ConfigurationManager.AppSettings("strDe").ToString
                s_para = ConfigurationManager.AppSettings("strPara").ToString
                s_pass = ConfigurationManager.AppSettings("strPass").ToString
                nPuerto = ConfigurationManager.AppSettings("strPuerto").ToString

                Dim s_asunto As String
                Dim s_attach As String
                Dim s_mensaje As String
                Dim s_proveedor As String
                Dim s_estado_mail As String
                Dim dt_clinica As DataTable

                s_attach = carpetaErrores & zippedCarpetaFileError & "_" & sTiempo & ".txt"
                s_asunto = ConfigurationManager.AppSettings("asunto_respuesta_servidor").ToString
                s_estado_mail = ConfigurationManager.AppSettings("estado_errores_validacion").ToString

                If objLiqui Is Nothing Then
                    objLiqui = New Liquidaciones
                End If

                dt_clinica = objLiqui.ListaDatos("select idclinica, nombreclinica, ruc, email from clinica where ruc='" & sRuc.Replace("'", "''") & "'")

                s_proveedor = dt_clinica.Rows(0).Item("nombreclinica").ToString
                s_para = dt_clinica.Rows(0).Item("email").ToString
                s_mensaje = "Sres. " & s_proveedor & " : " & vbCr & " Por intermedio de la presente se remite adjunto el lote " & _
                            sNumRece & " del proceso de facturacion 837 " & vbCr & "Atentamente " & vbCr & vbCr & " Compañía de Seguros Ejemplo."

                ' An empty password skips the mail but not the error file or the registration.
                If s_pass.Length <> 0 Then
                    EnviarMail(s_de, _
                               s_para, _
                               s_asunto & "_" & zippedCarpetaFileError & "_" & sTiempo & "_" & s_estado_mail, _
                               s_mensaje, _
                               s_attach, _
                               s_server, _
                               s_pass, _
                               nPuerto)
                End If

            End If
            tError.Dispose()
            tError.Clear()
            ' The zip is registered with state 0, unlike the states 1 and 2 that Insert registers
            ' after a full pass.
            oInsertarDatos.InsertaArchivosProcesados(f.Name, _
                                             Date.Now.ToShortDateString, 0)
        Catch ex As Exception
            Throw ex
        Finally
            If Not objLiqui Is Nothing Then
                objLiqui = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Resolves each entry against the full destination path and rejects any result that is neither
    ''' the folder itself nor inside it. With destino C:\x, "a\b.txt" resolves to C:\x\a\b.txt and
    ''' passes, while "..\b.txt" resolves to C:\b.txt and throws IOException. Appending the
    ''' separator to the prefix keeps C:\xy from matching C:\x, and the comparison ignores case.
    ''' </summary>
    Private Sub validarEntradasZip(ByVal zip As ZipFile, ByVal destino As String)
        Dim baseDir As String = Path.GetFullPath(destino).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim basePrefijo As String = baseDir & Path.DirectorySeparatorChar
        For Each entrada As ZipEntry In zip
            Dim destinoEntrada As String = Path.GetFullPath(Path.Combine(basePrefijo, entrada.FileName)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            If Not (String.Equals(destinoEntrada, baseDir, StringComparison.OrdinalIgnoreCase) Or _
                    destinoEntrada.StartsWith(basePrefijo, StringComparison.OrdinalIgnoreCase)) Then
                Throw New IOException("La entrada del archivo comprimido queda fuera de la carpeta de destino: " & entrada.FileName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts files matching a wildcard filter in ruta and all of its subfolders, returning True on
    ''' any match. GetFiles throws when ruta does not exist, and the exception is rethrown.
    ''' </summary>
    Private Function existeArchivo(ByVal ruta As String, ByVal filtro As String) As Boolean
        Dim cont As Integer = 0
        Try
            For Each foundFile As String In My.Computer.FileSystem.GetFiles( _
              ruta, FileIO.SearchOption.SearchAllSubDirectories, filtro)
                ' ejecutar si se encuentra un archivo.
                cont = cont + 1
            Next
            If cont > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Builds a timestamp with two-digit day, month, hour, minute and second and a four-digit year,
    ''' in day/month/year order, with the hour from 0 to 23.
    ''' </summary>
    Public Function get_fecha_hora_actual_Str() As String
        Return Format(DatePart(DateInterval.Day, Now()), "00") & _
                "/" & Format(DatePart(DateInterval.Month, Now()), "00") & _
                "/" & Format(DatePart(DateInterval.Year, Now()), "0000") & _
                " " & Format(DatePart(DateInterval.Hour, Now()), "00") & _
                ":" & Format(DatePart(DateInterval.Minute, Now()), "00") & _
                ":" & Format(DatePart(DateInterval.Second, Now()), "00")
    End Function

End Class
