' Loads zipped billing lots from a configured folder, checks and validates their text tramas, and
' records the outcome of each lot. Insert finds the matching zips in Comprimidos and skips any
' already registered. For each remaining zip it reads the RUC, institution, lot and date from the
' zip name, extracts the zip, and checks that the DFAC, DATE, DFAR, DDIA and DSER tramas (plus an
' optional DDEN) exist under the exact expected names. It then runs the validator fields over the
' tramas and merges their errors into tError. When validation passes, invoices go to
' InsertaFactura and InsertarDetalleFactura, which lists ramo mismatches in
' dt_facturas_pendientes. Errors are written to a file under Errores and mailed through
' EnviarMail, while setErrores handles trama-structure failures, rollbackTr ends the two
' transactions and verificarEntradasZip runs before every extraction.
Imports System.Data
Imports System.Data.OracleClient
Imports System.Net.Mail
Imports System.Net
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager
Imports System.IO
Imports Ionic.Utils.Zip

''' <summary>
''' Holds one validator object per trama type and the tables parsed from the zip being processed.
''' Its public fields, s_mensaje, dt_facturas_pendientes and tError, stay filled after Insert
''' returns, so one instance carries state from call to call.
''' </summary>
Public Class ValidaInserta
    ''' <summary>
    ''' These validators are shared by every zip this instance handles. Each one's Lista method
    ''' parses one trama file and its ListaErrores gives the errors found. Its PValida flag is read
    ''' afterwards to decide whether invoices may be inserted. Whatever internal state they keep is
    ''' therefore seen across zips.
    ''' </summary>
    Public ObjFac As New Validador_TEDEF.ValidarFactura
    Public ObjDetFac As New Validador_TEDEF.ValidarDetalleFactura
    Public ObjProc As New Validador_TEDEF.ProcedimientosServicios
    Public ObjProd As New Validador_TEDEF.ProductosFarmacia
    Public ObjOdo As New Validador_TEDEF.ServicioOdontologico
    Public ObjDiag As New Validador_TEDEF.Diagnosticos

    Private objDralaRia As New Validador_TEDEF.ValidaDRALARIA

    ''' <summary>
    ''' Tables parsed from the current zip's tramas; Insert replaces them for every zip. TFac drives
    ''' the insert loop and TDet is handed to InsertarDetalleFactura, while the other four are only
    ''' kept.
    ''' </summary>
    Private TFac As New DataTable
    Private TDet As New DataTable
    Private TProc As New DataTable
    Private TProd As New DataTable
    Private TOdo As New DataTable
    Private TDiag As New DataTable
    ''' <summary>
    ''' Message for the caller: emptied at the start of Insert and on a finish without status 2, and
    ''' set to a warning when a lot has invoices that failed validation.
    ''' </summary>
    Public s_mensaje As String = ""
    ''' <summary>
    ''' Created on the first InsertarDetalleFactura call and only appended to afterwards. It
    ''' therefore gathers pending rows from every invoice and every Insert call made on this
    ''' instance until a caller replaces it.
    ''' </summary>
    Public dt_facturas_pendientes As DataTable
    ''' <summary>
    ''' Errors of the zip being processed. It starts as the invoice validator's list, and the errors
    ''' of every later validator and of the cross-row check are merged into it. Its row count
    ''' decides whether an error file is written and mails go out.
    ''' </summary>
    Public tError As DataTable

    ''' <summary>
    ''' Resolves ramo, seccion, poliza and certificate for each detail row that SelectDataTable
    ''' returns for idFactura. It adds a row to dt_facturas_pendientes when the row has no
    ''' authorization to look up, or when the ramo found differs from the one typed in
    ''' frmLotesPendientes.txtCodRamo. It returns the seccion of the last row handled, "1|" when
    ''' there are no rows, and "-1" when that row's lookup failed. Any exception is appended to
    ''' InsertarDetalleFactura.txt in the program folder and thrown again.
    ''' </summary>
    Public Function InsertarDetalleFactura(ByVal TDet As DataTable, ByVal idFactura As String, ByVal oInsertarDatos As Validador_TEDEF.InsertarDatos, ByVal lote As String, ByVal s_clinica As String) As String
        Try
            Dim valret As String = "1|"
            Dim ds As String
            Dim ndete As Integer = 0
            ' SelectDataTable receives the whole detail table and the invoice id; the loop below
            ' walks only the rows it returns, not TDet itself.
            Dim ti As DataTable = oInsertarDatos.SelectDataTable(TDet, idFactura)

            ' Built only once. Its fifteen text columns pair the document keys of a row with the
            ' values found by the lookups (the _LP columns) and the values typed by the user (the
            ' _USUARIO columns).
            If dt_facturas_pendientes Is Nothing Then
                dt_facturas_pendientes = New DataTable("facturas_pendientes")
                dt_facturas_pendientes.Columns.Add("OBSERVACIONES", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("RUC", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("CLINICA", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("SEDE", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("LOTE", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("TIPO_DOC", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("NRO_DOC", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("ID_PRESTAMO", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("NRO_SINIESTRO", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("RAMO_LP", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("SECCION_LP", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("POLIZA_LP", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("CERTIF_LP", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("RAMO_USUARIO", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("SECCION_USUARIO", Type.GetType("System.String"))
            End If

            Dim dr As DataRow
            Dim cod_seccion As String
            Dim poliza As String
            Dim certi As String
            Dim cod_ramo As String

            For Each rDet As DataRow In ti.Rows
                ' Code "99" with a blank authorization number gives nothing to look up. The user's
                ' ramo and seccion become the row's values and the row is listed as pending with a
                ' note, every time; poliza and certificate stay empty.
                If Trim(rDet.Item("C_COD_DOC_AUTORI_PRESTA")) = "99" And Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA")) = "" Then
                    dr = dt_facturas_pendientes.NewRow
                    dr("OBSERVACIONES") = "El comprobante No aplica Documento de autorización de la prestación. Se establecerá por defecto el Código de Ramo indicado por el Usuario, es decir " + frmLotesPendientes.txtCodRamo.Text.Trim
                    dr("RUC") = rDet.Item("C_NRO_RUC_PRESTA_SERVI")
                    dr("CLINICA") = s_clinica
                    dr("SEDE") = rDet.Item("C_NRO_SEDE_PRESTA_SERVI")
                    dr("LOTE") = lote
                    dr("TIPO_DOC") = rDet.Item("C_NRO_TIP_DOCPAGO")
                    dr("NRO_DOC") = rDet.Item("C_NRO_DOC_PAGO")
                    dr("ID_PRESTAMO") = Trim(rDet.Item("I_NRO_CORRELA_PRESTA"))
                    dr("NRO_SINIESTRO") = Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA"))
                    dr("RAMO_LP") = ""
                    dr("SECCION_LP") = ""
                    dr("POLIZA_LP") = ""
                    dr("CERTIF_LP") = ""
                    dr("RAMO_USUARIO") = frmLotesPendientes.txtCodRamo.Text.Trim
                    dr("SECCION_USUARIO") = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                    dt_facturas_pendientes.Rows.Add(dr)

                    cod_ramo = frmLotesPendientes.txtCodRamo.Text.Trim
                    cod_seccion = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                    poliza = ""
                    certi = ""
                Else
                    ' Lookup replies are strings, and a leading "1|" marks a failed call. That
                    ' sets all four values to "-1", and no pending row is written for the row.
                    ' Otherwise Mid(ds, 3) drops the first two characters, and the rest is either
                    ' the "0|_[_]_" placeholder or "0|" followed by ramo[poliza]certi.
                    ds = oInsertarDatos.sp_tedef_stro(Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA")))
                    If Left(ds, 2) = "1|" Then
                        cod_ramo = "-1"
                        cod_seccion = "-1"
                        poliza = "-1"
                        certi = "-1"
                    Else
                        ds = Mid(ds, 3)
                        If Trim(ds) = "0|_[_]_" Then
                            ' The first lookup gave the placeholder, so the same authorization
                            ' number is tried with sp_getDatosVTIME. Its reply is read with the
                            ' same "1|" and placeholder rules.
                            ds = oInsertarDatos.sp_getDatosVTIME(Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA")))
                            If Left(ds, 2) = "1|" Then
                                cod_ramo = "-1"
                                cod_seccion = "-1"
                                poliza = "-1"
                                certi = "-1"
                            Else
                                ds = Mid(ds, 3)
                                ' Both lookups returned the placeholder, so cod_ramo becomes "".
                                ' A pending row is therefore added whenever the user's ramo box is
                                ' not blank.
                                If Trim(ds) = "0|_[_]_" Then
                                    cod_ramo = ""
                                    cod_seccion = ""
                                    poliza = ""
                                    certi = ""

                                    If cod_ramo.Trim.ToUpper <> frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper Then
                                        dr = dt_facturas_pendientes.NewRow
                                        dr("OBSERVACIONES") = "El Código de Ramo devuelto por el SP y el indicado por el Usuario nos diferentes."
                                        dr("RUC") = rDet.Item("C_NRO_RUC_PRESTA_SERVI")
                                        dr("CLINICA") = s_clinica
                                        dr("LOTE") = lote
                                        dr("SEDE") = rDet.Item("C_NRO_SEDE_PRESTA_SERVI")
                                        dr("TIPO_DOC") = rDet.Item("C_NRO_TIP_DOCPAGO")
                                        dr("NRO_DOC") = rDet.Item("C_NRO_DOC_PAGO")
                                        dr("ID_PRESTAMO") = Trim(rDet.Item("I_NRO_CORRELA_PRESTA"))
                                        dr("NRO_SINIESTRO") = Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA"))
                                        dr("RAMO_LP") = cod_ramo
                                        dr("SECCION_LP") = cod_seccion
                                        dr("POLIZA_LP") = poliza
                                        dr("CERTIF_LP") = certi
                                        dr("RAMO_USUARIO") = frmLotesPendientes.txtCodRamo.Text.Trim
                                        dr("SECCION_USUARIO") = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                                        dt_facturas_pendientes.Rows.Add(dr)
                                    End If
                                Else
                                    ds = Mid(ds, 3)
                                    ' The remaining text must have the form ramo[poliza]certi.
                                    ' Example: "61[12345]7" gives t = 3 and f = 9, so cod_ramo is
                                    ' "61", poliza is Mid(ds, 4, 5) = "12345" and certi is "7".
                                    ' Without a "[", t is 0, Mid gets a length of -1 and throws,
                                    ' and the exception ends in the Catch below.
                                    Dim t As Integer = InStr(ds, "[")
                                    cod_ramo = Mid(ds, 1, t - 1)
                                    Dim f As Integer = InStr(ds, "]")
                                    poliza = Mid(ds, t + 1, f - t - 1)
                                    certi = Mid(ds, f + 1)

                                    ' sp_Ramo_Seccion maps the ramo to a seccion. A reply starting
                                    ' "1|" gives "-1"; otherwise its first two characters are
                                    ' dropped, the same rule the other lookups use.
                                    cod_seccion = oInsertarDatos.sp_Ramo_Seccion(cod_ramo)
                                    If Left(cod_seccion, 2) = "1|" Then
                                        cod_seccion = "-1"
                                    Else
                                        cod_seccion = Mid(cod_seccion, 3)
                                    End If

                                    ' Both sides are trimmed and compared without case, so " 61"
                                    ' and "61" match. A "-1" seccion from a failed seccion lookup
                                    ' does not add a row by itself; only a ramo mismatch does.
                                    If cod_ramo.Trim.ToUpper <> frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper Then
                                        dr = dt_facturas_pendientes.NewRow
                                        dr("OBSERVACIONES") = "El Código de Ramo devuelto por el SP y el indicado por el Usuario nos diferentes."
                                        dr("RUC") = rDet.Item("C_NRO_RUC_PRESTA_SERVI")
                                        dr("LOTE") = lote
                                        dr("CLINICA") = s_clinica
                                        dr("SEDE") = rDet.Item("C_NRO_SEDE_PRESTA_SERVI")
                                        dr("TIPO_DOC") = rDet.Item("C_NRO_TIP_DOCPAGO")
                                        dr("NRO_DOC") = rDet.Item("C_NRO_DOC_PAGO")
                                        dr("ID_PRESTAMO") = Trim(rDet.Item("I_NRO_CORRELA_PRESTA"))
                                        dr("NRO_SINIESTRO") = Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA"))
                                        dr("RAMO_LP") = cod_ramo
                                        dr("SECCION_LP") = cod_seccion
                                        dr("POLIZA_LP") = poliza
                                        dr("CERTIF_LP") = certi
                                        dr("RAMO_USUARIO") = frmLotesPendientes.txtCodRamo.Text.Trim
                                        dr("SECCION_USUARIO") = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                                        dt_facturas_pendientes.Rows.Add(dr)
                                    End If
                                End If
                            End If
                        Else
                            ' Found on the first lookup, so the reply gets the same
                            ' ramo[poliza]certi parse as in the VTIME branch. A reply with "[" but
                            ' no "]" gives f = 0 and a negative length for the poliza, which also
                            ' throws into the Catch.
                            ds = Mid(ds, 3)
                            Dim t As Integer = InStr(ds, "[")
                            cod_ramo = Mid(ds, 1, t - 1)
                            Dim f As Integer = InStr(ds, "]")
                            poliza = Mid(ds, t + 1, f - t - 1)
                            certi = Mid(ds, f + 1)

                            cod_seccion = oInsertarDatos.sp_Ramo_Seccion(cod_ramo)
                            If Left(cod_seccion, 2) = "1|" Then
                                cod_seccion = "-1"
                            Else
                                cod_seccion = Mid(cod_seccion, 3)
                            End If

                            If cod_ramo.Trim.ToUpper <> frmLotesPendientes.txtCodRamo.Text.Trim.ToUpper Then
                                dr = dt_facturas_pendientes.NewRow
                                dr("OBSERVACIONES") = "El Código de Ramo devuelto por el SP y el indicado por el Usuario nos diferentes."
                                dr("RUC") = rDet.Item("C_NRO_RUC_PRESTA_SERVI")
                                dr("LOTE") = lote
                                dr("CLINICA") = s_clinica
                                dr("SEDE") = rDet.Item("C_NRO_SEDE_PRESTA_SERVI")
                                dr("TIPO_DOC") = rDet.Item("C_NRO_TIP_DOCPAGO")
                                dr("NRO_DOC") = rDet.Item("C_NRO_DOC_PAGO")
                                dr("ID_PRESTAMO") = Trim(rDet.Item("I_NRO_CORRELA_PRESTA"))
                                dr("NRO_SINIESTRO") = Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA"))
                                dr("RAMO_LP") = cod_ramo
                                dr("SECCION_LP") = cod_seccion
                                dr("POLIZA_LP") = poliza
                                dr("CERTIF_LP") = certi
                                dr("RAMO_USUARIO") = frmLotesPendientes.txtCodRamo.Text.Trim
                                dr("SECCION_USUARIO") = frmLotesPendientes.txtSeccion.Text.Trim.ToUpper
                                dt_facturas_pendientes.Rows.Add(dr)
                            End If
                        End If
                    End If
                End If

                ' valret is overwritten on every row, so only the last row's seccion is returned;
                ' ndete counts the rows handled.
                valret = cod_seccion
                ndete += 1
            Next

            Return valret
        Catch odbe As System.Data.OracleClient.OracleException
            ' OracleException and any other exception are tagged Error(1) and Error(2) in the same
            ' append-mode file before being thrown again.
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDetalleFactura.txt", True)
            sw.WriteLine("InsertarDetalleFactura - Error(1): " & odbe.Message)
            sw.Close()
            sw = Nothing
            Throw odbe
        Catch ex As Exception
            Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDetalleFactura.txt", True)
            sw.WriteLine("InsertarDetalleFactura - Error(2): " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Processes the zips in base\Comprimidos that match the s_lote_zip pattern, passing
    ''' tDatosCorregidos to every trama parser. It returns btrEstado when status ends at 2 and True
    ''' for any other status. On an exception it rolls back any started transaction, registers the
    ''' current zip with 2, moves it to Por_Procesar, shows the error and returns False.
    ''' </summary>
    Public Function Insert(ByVal s_clinica As String, ByVal s_lote_zip As String, Optional ByVal tDatosCorregidos As DataTable = Nothing) As Boolean
        Dim btrEstado As Boolean
        ' Per-zip state given to registra_archivo_procesado_int: 1 after a validation with no
        ' errors, 2 when errors or failures leave the zip to be processed again. The value left at
        ' the end of the Try chooses how the call ends.
        Dim status As Short 'Estatus del proceso

        Dim bTrabajaCon9 As Boolean

        Dim cod_prov_lp As Long
        Dim dtTemporal As DataTable
        Dim boolFileZip As Boolean

        Dim ruta As String = ""

        ' Run log opened in append mode for the whole call. It is closed at the end of the Try or
        ' in the Catch.
        Dim sw As New StreamWriter(My.Application.Info.DirectoryPath & "\ValidadorTEDEF.txt", True)
        sw.WriteLine(get_fecha_hora_actual_Str)

        Dim oLiquidaciones As Liquidaciones = Nothing
        Dim oInsertarDatos As Validador_TEDEF.InsertarDatos = Nothing

        Dim dtRutas As DataTable

        Dim rutaArchivos As String
        Dim rutaLote As String

        Dim archivoLote As String = ""

        Try
            If oLiquidaciones Is Nothing Then oLiquidaciones = New Liquidaciones
            If oInsertarDatos Is Nothing Then oInsertarDatos = New Validador_TEDEF.InsertarDatos

            s_mensaje = ""

            ' Only the first active row of ruta_archivos is used. Its descripcion is the base
            ' folder holding Comprimidos, Descomprimidos, Errores and Por_Procesar. With no active
            ' row nothing is processed, status stays 0 and the call returns True.
            dtRutas = oLiquidaciones.ListaDatos("select descripcion, carpeta from ruta_archivos where iestado=1")

            If dtRutas.Rows.Count > 0 Then
                rutaArchivos = dtRutas.Rows(0).Item("carpeta").ToString
                ruta = dtRutas.Rows(0).Item("descripcion").ToString
                rutaLote = ruta & "\Comprimidos"

                Dim dir As New IO.DirectoryInfo(rutaLote)
                ' s_lote_zip is a GetFiles search pattern. A plain name matches at most one zip
                ' and a wildcard lets the loop handle several; no match leaves archivoLote empty.
                Dim fileDir As FileInfo() = dir.GetFiles(s_lote_zip)

                For Each f As FileInfo In fileDir
                    boolFileZip = True
                    archivoLote = f.Name
                    Dim existe_zip As Integer
                    ' Only zips for which ValidaExisteArchivos returns 0 are processed. Any other
                    ' value skips the zip without logging or moving it inside the loop.
                    existe_zip = oInsertarDatos.ValidaExisteArchivos(f.Name, 0)

                    If existe_zip = 0 Then
                        ' Each transaction is started only while its bIniTr flag is False. If the
                        ' start leaves the matching bProces...OK flag False, the user decides: No
                        ' leaves the loop and Yes carries on with the same zip.
                        If oInsertarDatos.bIniTrTEDEF = False Then oInsertarDatos.iniTrTEDEF()
                        If oInsertarDatos.bProcesTEDEFOK = False Then
                            If MsgBox("Surgieron problemas al iniciar el proceso de carga (TEDEF), del lote: " & archivoLote & vbCrLf & "¿Desea seguir procesando el resto de lotes?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Confirmar") = MsgBoxResult.No Then Exit For
                        End If

                        If oInsertarDatos.bIniTrINSUNIX = False Then oInsertarDatos.iniTrINSUNIX()
                        If oInsertarDatos.bProcesINSUNIXOK = False Then
                            If MsgBox("Surgieron problemas al iniciar el proceso de carga (INSUNIX), del lote: " & archivoLote & vbCrLf & "¿Desea seguir procesando el resto de lotes?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Confirmar") = MsgBoxResult.No Then Exit For
                        End If

                        ' Status 2 and btrEstado False are this zip's starting values. The zip
                        ' reaches status 1 only through the error count after validation.
                        status = 2
                        btrEstado = False
                        sw.WriteLine("Archivo Base: " & f.Name)
                        Dim dtError As New DataTable

                        ' One AdminErrores per zip. Every failed check below records its entry
                        ' with EstructuraError and leaves the zip with Continue For.
                        Dim oErrores As New AdminErrores

                        ' The zip name must follow a fixed layout of one-based positions: 1-3
                        ' cycle, 5-15 RUC, 17-21 institution, 23-29 lot and 31-38 date, with a
                        ' separator between fields. For a name shaped like
                        ' CCC_RRRRRRRRRRR_IIIII_LLLLLLL_DDDDDDDD.zip, each Mid call takes one
                        ' block. A shorter name yields short or empty fields rather than an error.
                        Dim ciclo As String = Mid(f.Name, 1, 3)
                        Dim os_ruc As String = Mid(f.Name, 5, 11)
                        Dim institucion As String = Mid(f.Name, 17, 5)
                        Dim lote As String = Mid(f.Name, 23, 7)
                        Dim fecha As String = Mid(f.Name, 31, 8)

                        ' Only a name too short to fill the lot block reaches LlenaCeros. Val
                        ' reads the partial text as a number first and stops at the first
                        ' non-numeric character.
                        If Len(lote) < 7 Then lote = oInsertarDatos.LlenaCeros(Val(lote), 7)

                        ' Long.Parse turns institution text such as 00012 into 12 for the numeric
                        ' idclinica column, and throws on non-digits into the outer Catch. A
                        ' clinic with no row only gets a log line, and loading goes on.
                        dtTemporal = oLiquidaciones.ListaDatos("select cod_proveedor_lp from clinica where ruc = '" & os_ruc.Replace("'", "''") & "' and idclinica = " & Long.Parse(institucion).ToString)
                        If dtTemporal.Rows.Count > 0 Then
                            cod_prov_lp = Long.Parse(dtTemporal.Rows(0).Item("cod_proveedor_lp").ToString)
                        Else
                            sw.WriteLine(" LA CLINICA NO CUENTA CON <COD_PROVEEDOR_LP>, NECESARIO PARA LA CARGA DEL LOTE")
                        End If

                        ' The zip is extracted twice. The first copy goes into Descomprimidos with
                        ' overwrite, where the parsers later read the tramas. The second goes into
                        ' a new Admin\<zip name> folder that serves only the presence and name
                        ' checks and is deleted afterwards. verificarEntradasZip runs before both
                        ' extractions.
                        Dim zip As ZipFile = ZipFile.Read(rutaLote & "\" & f.Name)
                        Dim zipFolder As String = ruta + "\" + "Descomprimidos"
                        verificarEntradasZip(zip, zipFolder)
                        zip.ExtractAll(zipFolder, True)

                        Dim bFAC As Boolean = False
                        Dim bDATE As Boolean = False
                        Dim bDFAR As Boolean = False
                        Dim bDDEN As Boolean = False
                        Dim bDDIA As Boolean = False
                        Dim bDSER As Boolean = False

                        Dim bol_FAC As Boolean = False
                        Dim bol_DATE As Boolean = False
                        Dim bol_DFAR As Boolean = False
                        Dim bol_DDIA As Boolean = False
                        Dim bol_DSER As Boolean = False
                        Dim bol_DDEN As Boolean = False

                        ' The length expression reduces to LastIndexOf("."), so sDir is the zip
                        ' name without its last extension: lote.v2.zip gives lote.v2. A name with
                        ' no dot makes Substring receive -1 and throw.
                        Dim sDir As String = f.Name.Substring(0, (f.Name.Length - (f.Name.Length - f.Name.LastIndexOf("."))))
                        Directory.CreateDirectory(zipFolder & "\Admin\" & sDir)
                        verificarEntradasZip(zip, zipFolder & "\Admin\" & sDir)
                        zip.ExtractAll(zipFolder & "\Admin\" & sDir)
                        'HACE EL CONTROL DE ARCHIVOS TXT
                        If existeArchivo(zipFolder & "\Admin\" & sDir, "DFAC_*.txt") = True Or existeArchivo(zipFolder & "\Admin\" & sDir, "dfac_*.txt") Then
                            bFAC = True
                        Else
                            ' A missing required file is recorded, mailed to the clinic and shown
                            ' to the user, and the zip is left there: its Admin copy is gone and
                            ' it cannot be validated. It stays registered with 0 and goes back to
                            ' Por_Procesar after the loop. A misnamed trama is handled the same
                            ' way.
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            ' Code 01 marks a missing trama and code 02 a trama whose name does
                            ' not match the zip. Either way the list goes to setErrores, which
                            ' writes it to a file, mails it and registers the zip.
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Factura (DFAC TXT).")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(zipFolder & "\Admin\" & sDir, "DATE_*.txt") = True Or existeArchivo(zipFolder & "\Admin\" & sDir, "date_*.txt") Then
                            bDATE = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Detalle Factura (DATE TXT).")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(zipFolder & "\Admin\" & sDir, "DFAR_*.txt") = True Or existeArchivo(zipFolder & "\Admin\" & sDir, "dfar_*.txt") Then
                            bDFAR = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Productos de Farmacia (DFAR TXT).")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(zipFolder & "\Admin\" & sDir, "DDIA_*.txt") = True Or existeArchivo(zipFolder & "\Admin\" & sDir, "ddia_*.txt") Then
                            bDDIA = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Disgnosticos (DDIA TXT).")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If existeArchivo(zipFolder & "\Admin\" & sDir, "DSER_*.txt") = True Or existeArchivo(zipFolder & "\Admin\" & sDir, "dser_*.txt") Then
                            bDSER = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("01", "NO EXISTE TRAMA Servicios Proced. (DSER TXT).")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        ' DDEN is optional, so its absence is no error. bDDEN only switches on its
                        ' exact-name check and the dental parse further down.
                        If existeArchivo(zipFolder & "\Admin\" & sDir, "DDEN_*.txt") = True Or existeArchivo(zipFolder & "\Admin\" & sDir, "dden_*.txt") Then
                            bDDEN = True
                        End If
                        'FIN

                        If (bFAC = True) And (existeArchivo(zipFolder & "\Admin\" & sDir, "DFAC_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True Or existeArchivo(zipFolder & "\Admin\" & sDir, "dfac_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True) Then
                            bol_FAC = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("02", "LA TRAMA Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAC TXT)")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If


                        If (bDATE = True) And (existeArchivo(zipFolder & "\Admin\" & sDir, "DATE_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True) Or existeArchivo(zipFolder & "\Admin\" & sDir, "date_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True Then
                            bol_DATE = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("02", "LA TRAMA Detalle Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DATE TXT)")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If (bDFAR = True) And (existeArchivo(zipFolder & "\Admin\" & sDir, "DFAR_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True) Or existeArchivo(zipFolder & "\Admin\" & sDir, "dfar_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True Then
                            bol_DFAR = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("02", "LA TRAMA Productos de farmacia NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAR TXT)")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If (bDDIA = True) And (existeArchivo(zipFolder & "\Admin\" & sDir, "DDIA_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True) Or existeArchivo(zipFolder & "\Admin\" & sDir, "ddia_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True Then
                            bol_DDIA = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("02", "LA TRAMA Diagnosticos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDIA TXT)")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If (bDSER = True) And (existeArchivo(zipFolder & "\Admin\" & sDir, "DSER_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True) Or existeArchivo(zipFolder & "\Admin\" & sDir, "dser_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True Then
                            bol_DSER = True
                        Else
                            Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                            oErrores.EstructuraError("02", "LA TRAMA Servicios Proced. NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DSER TXT)")
                            dtError = oErrores.ListaErrores()
                            setErrores(dtError, f, ruta, oInsertarDatos)
                            MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                            Continue For
                        End If

                        If bDDEN = True Then
                            If (existeArchivo(zipFolder & "\Admin\" & sDir, "DDEN_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True) Or existeArchivo(zipFolder & "\Admin\" & sDir, "dden_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt") = True Then
                                bol_DDEN = True
                            Else
                                Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                                oErrores.EstructuraError("02", "LA TRAMA Servicios Odontologicos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDEN TXT)")
                                dtError = oErrores.ListaErrores()
                                setErrores(dtError, f, ruta, oInsertarDatos)
                                MsgBox("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.", MsgBoxStyle.Exclamation)
                                Continue For
                            End If
                        End If

                        ' The Admin copy is only needed for the checks and is removed here on the
                        ' path where every check passed; every failure path above removed it
                        ' before Continue For.
                        Directory.Delete(zipFolder & "\Admin\" & sDir, True)
                        'FIN DE CONTROL DE TRAMAS TXT

                        Dim carpeta As String = ""
                        ' carpeta is empty, so the parsers read the copies extracted straight into
                        ' Descomprimidos. On a case-insensitive file system such as the Windows
                        ' default, the lowercase prefix still opens an uppercase DFAC_ file.
                        Dim Ftxt As String = zipFolder & carpeta & "\" & "dfac_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt"
                        TFac = ObjFac.ListaFactura(Ftxt, tDatosCorregidos)
                        ' errores_ant holds the error count already seen. Each later stage
                        ' compares the merged count with it, so a stage's log line is written only
                        ' when that stage added errors.
                        tError = ObjFac.ListaErrores()
                        Dim errores_ant As Integer = tError.Rows.Count
                        Dim errores_act As Integer
                        If errores_ant > 0 Then sw.WriteLine(" Hubo Errores al Validar FACTURA")

                        Try
                            ' The clinic's trama-9 setting changes how the detail and procedure
                            ' files are parsed and is passed to EstructuraError as 1 or 0. A
                            ' failure to read it ends the zip in the outer Catch.
                            bTrabajaCon9 = oLiquidaciones.b_clinica_trabaja_con_trama_9(os_ruc, institucion)
                        Catch ex As Exception
                            Throw ex
                        End Try

                        Dim Dtxt As String = zipFolder & carpeta & "\" & "date_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt"
                        TDet = ObjDetFac.ListaDetalleFactura(Dtxt, bTrabajaCon9, tDatosCorregidos)
                        ' The detail errors are appended to the same table that later feeds the
                        ' error file and the database.
                        tError.Merge(ObjDetFac.ListaErrores())
                        errores_act = tError.Rows.Count
                        If errores_act > errores_ant Then
                            errores_ant = errores_act
                            sw.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")
                        Else
                            ' The cross-row check runs only when parsing the detail file added no
                            ' errors. Select with an empty filter returns every row, ordered by
                            ' the three columns.
                            Dim filasOrdenadas As DataRow() = TDet.Select("", "C_NRO_TIP_DOCPAGO ASC, C_NRO_DOC_PAGO ASC, I_NRO_CORRELA_PRESTA ASC")

                            Dim vRucSelect As String
                            Dim vSedeSelect As String
                            Dim vTipoDocPagoSelect As String
                            Dim vNumDocPagoSelect As String
                            Dim vCorrelaPrestaSelect As Integer
                            Dim vCodDocAutoPrestaSelect As String
                            Dim vNumDocAutoPrestaSelect As String
                            Dim vMensaje As String
                            Dim vMensajeSP As String

                            Dim vTipoDocPagoSelect_AUX As String = ""
                            Dim vNumDocPagoSelect_AUX As String = ""
                            Dim vCodDocAutoPrestaSelect_AUX As String = ""
                            Dim vNumDocAutoPrestaSelect_AUX As String = ""

                            For Each rDet As DataRow In filasOrdenadas
                                vRucSelect = Trim(rDet.Item("C_NRO_RUC_PRESTA_SERVI"))
                                vSedeSelect = Trim(rDet.Item("C_NRO_SEDE_PRESTA_SERVI"))
                                vTipoDocPagoSelect = Trim(rDet.Item("C_NRO_TIP_DOCPAGO"))
                                vNumDocPagoSelect = Trim(rDet.Item("C_NRO_DOC_PAGO"))

                                ' A blank correlative becomes 0. The text is converted to Integer
                                ' on assignment, so a non-numeric value throws into the outer
                                ' Catch.
                                vCorrelaPrestaSelect = IIf(Trim(rDet.Item("I_NRO_CORRELA_PRESTA")) = "", "0", Trim(rDet.Item("I_NRO_CORRELA_PRESTA")))
                                vCodDocAutoPrestaSelect = Trim(rDet.Item("C_COD_DOC_AUTORI_PRESTA"))
                                vNumDocAutoPrestaSelect = Trim(rDet.Item("C_NRO_DOC_AUTORI_PRESTA"))

                                ' Rows are compared sorted by payment document type, number and
                                ' correlative. Each run of rows with the same payment document type
                                ' and number is checked against the first row of that run, so the
                                ' rows of one document are compared together wherever they stand in
                                ' the file.
                                If (vTipoDocPagoSelect_AUX <> vTipoDocPagoSelect) Or (vNumDocPagoSelect_AUX <> vNumDocPagoSelect) Then
                                    vTipoDocPagoSelect_AUX = vTipoDocPagoSelect
                                    vNumDocPagoSelect_AUX = vNumDocPagoSelect

                                    ' The first row of each run sets the reference authorization
                                    ' code and number that the later rows of that run are compared
                                    ' with.
                                    vCodDocAutoPrestaSelect_AUX = vCodDocAutoPrestaSelect
                                    vNumDocAutoPrestaSelect_AUX = vNumDocAutoPrestaSelect

                                    vMensaje = ""
                                    vMensajeSP = ""
                                Else
                                    ' Example: one payment document's rows carry authorization
                                    ' numbers 500, 500 and 600 under codes other than 99. Only the
                                    ' row with 600 is reported, naming its correlative and, as the
                                    ' last argument, the 500 of the run's first row. A row with
                                    ' code 99, or a run whose first row has code 99, is exempt.
                                    ' Setting PValidaDetalleFactura to 0 keeps every invoice of
                                    ' the zip from being inserted.
                                    If vCodDocAutoPrestaSelect <> "99" And vCodDocAutoPrestaSelect_AUX <> "99" Then
                                        If vNumDocAutoPrestaSelect_AUX <> vNumDocAutoPrestaSelect Then
                                            ObjDetFac.PValidaDetalleFactura = 0

                                            vMensaje = "Nº de Autorización No Valido. El comprobante:|" + vNumDocPagoSelect + "| registra diferentes números de autorización, comparar el correlativo:|" + vCorrelaPrestaSelect.ToString.Trim + "| con los correlativos anteriores y/o siguientes."
                                            vMensajeSP = "DATE  Nº de Autorización No Valido. El comprobante:|" + vNumDocPagoSelect + "| registra diferentes números de autorización, comparar el correlativo:|" + vCorrelaPrestaSelect.ToString.Trim + "| con los correlativos anteriores y/o siguientes."
                                            ObjDetFac.EstructuraError("01", vRucSelect, vSedeSelect, vTipoDocPagoSelect, vNumDocPagoSelect, Now, vMensaje, vMensajeSP, vCorrelaPrestaSelect, 0, "", IIf(bTrabajaCon9, 1, 0), -1, 11, vNumDocAutoPrestaSelect_AUX)
                                            tError.Merge(ObjDetFac.ListaErrores())
                                            errores_act = tError.Rows.Count
                                            If errores_act > errores_ant Then
                                                errores_ant = errores_act
                                                sw.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        Dim FarmTxt As String = zipFolder & carpeta & "\" & "dfar_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt"
                        ' The pharmacy, diagnosis and procedure files are parsed whether or not
                        ' earlier stages failed, so one run reports the errors of every trama.
                        TProd = ObjProd.ListaProductos(FarmTxt, tDatosCorregidos)

                        tError.Merge(ObjProd.ListaErrores())
                        errores_act = tError.Rows.Count
                        If errores_act > errores_ant Then
                            errores_ant = errores_act
                            sw.WriteLine(" Hubo Errores al Validar PRODUCTOS FARMACIA")
                        End If

                        Dim DiagTxt As String = zipFolder & carpeta & "\" & "ddia_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt"
                        TDiag = ObjDiag.ListaDiagnostico(DiagTxt, tDatosCorregidos)
                        tError.Merge(ObjDiag.ListaErrores())
                        errores_act = tError.Rows.Count
                        If errores_act > errores_ant Then
                            errores_ant = errores_act
                            sw.WriteLine(" Hubo Errores al Validar DIAGNOSTICO")
                        End If

                        Dim ProcTxt As String = zipFolder & carpeta & "\" & "dser_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt"
                        TProc = ObjProc.ListaProcedimientos(ProcTxt, bTrabajaCon9, tDatosCorregidos)
                        tError.Merge(ObjProc.ListaErrores())
                        errores_act = tError.Rows.Count
                        If errores_act > errores_ant Then
                            errores_ant = errores_act
                            sw.WriteLine(" Hubo Errores al Validar PROCED. SERVICIOS")
                        End If

                        ' The dental file is parsed only when it was present and passed its
                        ' exact-name check.
                        If bDDEN = True Then
                            If bol_DDEN Then
                                Dim OdoTxt As String = zipFolder & carpeta & "\" & "dden_" & os_ruc & "_" & institucion & "_" & lote & "_" & fecha & ".txt"
                                TOdo = ObjOdo.ListaServicosOdontologicos(OdoTxt, tDatosCorregidos)
                                tError.Merge(ObjOdo.ListaErrores())
                                errores_act = tError.Rows.Count

                                If errores_act > errores_ant Then
                                    errores_ant = errores_act
                                    sw.WriteLine(" Hubo Errores al Validar SERVICIOS ODONTOLOGICOS")
                                End If
                            End If
                        End If
                        ' The count logged is how many invoices the invoice parser returned,
                        ' before any validation flag is looked at.
                        sw.WriteLine(" Se intentará procesar " & TFac.Rows.Count.ToString & " FACTURA(S)")
                        Dim esValido As Boolean = True
                        ' The five PValida flags do not change inside this loop. So either every
                        ' invoice of TFac goes down the insert path, or every one takes the
                        ' failure path. status is set to 1 after each row and decided again by the
                        ' error count afterwards.
                        For Each rFac As DataRow In TFac.Rows
                            If ObjFac.PValidaFactura = 1 And ObjDetFac.PValidaDetalleFactura = 1 And ObjProd.PValidaProductos = 1 And ObjDiag.pValidaDiagnostico = 1 And ObjProc.PValidaProcedimientos = 1 Then
                                ' The invoice is looked up by RUC, branch, payment document type
                                ' and number. Only a result of 0 leads to the insert; any other
                                ' value logs that the document is already registered.
                                If oInsertarDatos.ValidaExisteFactura(rFac.Item("C_NRO_RUC_PRESTA_SERVI"), rFac.Item("C_NRO_SEDE_PRESTA_SERVI"), rFac.Item("C_NRO_TIP_DOCPAGO"), rFac.Item("C_NRO_DOC_PAGO"), 0) = 0 Then 'SE AGREGÓ EL PARÁMETRO PARA SABER SI SE ESTÁ VALIDANDO EL LOTE PARA RE-VALIDACIÓN DE LOTES ENVIADOS A CLÍNICA O PARA UN PROCESO NUEVO(0 PARA PROCESO NUEVO SIN FABRICA)
                                    ' Dates held as yyyymmdd text are rearranged to dd/mm/yyyy
                                    ' with Mid (characters 7-8, then 5-6, then 1-4), and blank
                                    ' dates stay empty. Blank amounts become 0.00 before
                                    ' Double.Parse. The service count is parsed as Double and then
                                    ' rounded to Integer by CInt.
                                    oInsertarDatos.InsertaFactura(IIf(Trim(rFac.Item("D_FEC_ENVIO")) = "", "", Mid(rFac.Item("D_FEC_ENVIO"), 7, 2) + "/" & Mid(rFac.Item("D_FEC_ENVIO"), 5, 2) + "/" & Mid(rFac.Item("D_FEC_ENVIO"), 1, 4)), rFac.Item("D_HORA_ENVIO"), rFac.Item("C_NRO_TIPO_LOTE"), rFac.Item("C_NRO_LOTE"), rFac.Item("C_NRO_ENTIDAD_FINANCIA"), rFac.Item("C_NRO_RUC_PRESTA_SERVI"), rFac.Item("C_NRO_SEDE_PRESTA_SERVI"), rFac.Item("C_NRO_TIP_DOCPAGO"), rFac.Item("C_NRO_DOC_PAGO"), rFac.Item("C_TIP_ENTIDA_FACTURA"), IIf(Trim(rFac.Item("C_FEC_EMISION")) = "", "", Mid(rFac.Item("C_FEC_EMISION"), 7, 2) + "/" & Mid(rFac.Item("C_FEC_EMISION"), 5, 2) + "/" & Mid(rFac.Item("C_FEC_EMISION"), 1, 4)), rFac.Item("C_NRO_MECAPAGO"), CInt(Double.Parse(IIf(Trim(rFac.Item("I_CANT_SERVI_PRESTA")) = "", "0.00", rFac.Item("I_CANT_SERVI_PRESTA")))), IIf(Trim(rFac.Item("C_FEC_INI_PERI_PACTA")) = "", "", Mid(rFac.Item("C_FEC_INI_PERI_PACTA"), 7, 2) + "/" & Mid(rFac.Item("C_FEC_INI_PERI_PACTA"), 5, 2) + "/" & Mid(rFac.Item("C_FEC_INI_PERI_PACTA"), 1, 4)), Double.Parse(IIf(Trim(rFac.Item("F_MONTO_PREPACTADO")) = "", "0.00", rFac.Item("F_MONTO_PREPACTADO"))), rFac.Item("C_NRO_TIPOMONEDA"), Double.Parse(IIf(Trim(rFac.Item("F_MONTO_NETO")) = "", "0.00", rFac.Item("F_MONTO_NETO"))), Double.Parse(IIf(Trim(rFac.Item("F_IGV_MONTO")) = "", "0.00", rFac.Item("F_IGV_MONTO"))), Double.Parse(IIf(Trim(rFac.Item("F_MONTO_TOTAL")) = "", "0.00", rFac.Item("F_MONTO_TOTAL"))), rFac.Item("C_NRO_TIPDOC_REF"), rFac.Item("C_NRO_DOCREF"), rFac.Item("C_IND_GLOB_DOCFAC"), IIf(Trim(rFac.Item("C_FEC_RECEP_TRANSA")) = "", "", Mid(rFac.Item("C_FEC_RECEP_TRANSA"), 7, 2) & "/" & Mid(rFac.Item("C_FEC_RECEP_TRANSA"), 5, 2) & "/" & Mid(rFac.Item("C_FEC_RECEP_TRANSA"), 1, 4)), IIf(Trim(rFac.Item("D_FEC_RECEP_DOC")) = "", "", Mid(rFac.Item("D_FEC_RECEP_DOC"), 7, 2) & "/" & Mid(rFac.Item("D_FEC_RECEP_DOC"), 5, 2) & "/" & Mid(rFac.Item("D_FEC_RECEP_DOC"), 1, 4)), rFac.Item("C_COD_SEPS_ENTI_PRESTASERVI"), rFac.Item("C_NRO_RECEP_EPS"))
                                    ' The value it returns is not used.
                                    InsertarDetalleFactura(TDet, rFac.Item("idFActura"), oInsertarDatos, lote, s_clinica)
                                Else
                                    sw.WriteLine(" EL COMPROBANTE YA ESTA REGISTRADO EN LA BASE DE DATOS")
                                End If
                            Else
                                ' On this path the log names each trama whose flag is 0, and any
                                ' transaction already started is rolled back through rollbackTr.
                                s_mensaje = "EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES, verificar la carpeta de Errores."
                                sw.WriteLine(" EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES")
                                If ObjFac.PValidaFactura = 0 Then
                                    sw.WriteLine(" VERIFICAR TXT FACTURA")
                                End If
                                If ObjDetFac.PValidaDetalleFactura = 0 Then
                                    sw.WriteLine(" VERIFICAR TXT DETALLE FACTURA")
                                End If
                                If ObjProd.PValidaProductos = 0 Then
                                    sw.WriteLine(" VERIFICAR TXT PRODUCTOS FARMACIA")
                                End If
                                If ObjDiag.pValidaDiagnostico = 0 Then
                                    sw.WriteLine(" VERIFICAR TXT DIAGNOSTICOS")
                                End If
                                If ObjProc.PValidaProcedimientos = 0 Then
                                    sw.WriteLine(" VERIFICAR TXT PROCED. SERVICIOS")
                                End If

                                oInsertarDatos.bProcesTEDEFOK = False
                                If oInsertarDatos.bIniTrTEDEF Then
                                    If oInsertarDatos.bProcesTEDEFOK = False Then
                                        rollbackTr(1, oInsertarDatos)
                                    End If
                                End If
                                oInsertarDatos.bProcesINSUNIXOK = False
                                If oInsertarDatos.bIniTrINSUNIX Then
                                    If oInsertarDatos.bProcesINSUNIXOK = False Then
                                        rollbackTr(2, oInsertarDatos)
                                    End If
                                End If
                                esValido = False
                            End If
                            status = 1
                        Next
                        ' Any error from any stage, the cross-row check included, sets status 2
                        ' and produces a file under Errores\<zip name>. The file name is the zip
                        ' name plus the value of oInsertarDatos.Tiempo().
                        If tError.Rows.Count > 0 Then
                            status = 2
                            btrEstado = False
                            Dim path As String = f.Name.Substring(0, (f.Name.Length - (f.Name.Length - f.Name.LastIndexOf("."))))
                            Directory.CreateDirectory(ruta + "\Errores\" & path)

                            Dim carpetaErrores As String = ruta + "\Errores\" & path + "\"

                            Dim tiempo As String = oInsertarDatos.Tiempo()

                            Dim objfile As Stream = System.IO.File.OpenWrite(carpetaErrores & path & "_" & tiempo & ".txt")
                            Dim objstream As New StreamWriter(objfile, System.Text.Encoding.UTF8)

                            For Each dr As DataRow In tError.Rows
                                ' Correlatives shorter than five characters are passed through
                                ' LlenaCeros with a width of 5 for the file line only; the
                                ' database call gets the original value. Each line holds
                                ' IDFACTURA, the correlative, today's date, ERR and the
                                ' observation.
                                Dim sCorrelativo As String = CType(dr("C_NRO_CORRE_PRESTA"), String)
                                If sCorrelativo.Length < 5 Then
                                    sCorrelativo = oInsertarDatos.LlenaCeros(Val(sCorrelativo), 5)
                                End If
                                ' Each error row is also stored through its own InsertarDatos
                                ' instance, with the zip name as the file, the fixed values 2 and
                                ' 4, and an empty last argument.
                                Dim oInsertarErrores As New InsertarDatos
                                oInsertarErrores.InsertaErrores(dr("c_nro_ruc_presta_servi"), dr("c_nro_sede_presta_servi"), dr("c_nro_tip_docpago"), dr("IDFACTURA"), CType(dr("FECHAREGISTRO"), Date).ToShortDateString, dr("DESCRIPCION"), dr("OBSERVACIONES"), f.Name, dr("C_NRO_CORRE_PRESTA"), dr("C_NRO_CORRE_ATE"), 2, 4, "")
                                oInsertarErrores = Nothing
                                objstream.WriteLine(dr("IDFACTURA") & "  " & sCorrelativo & " " & Now.ToShortDateString & " " & "ERR" & " " & dr("OBSERVACIONES"))
                            Next

                            objstream.Close()
                            If Not (objstream Is Nothing) Then objstream = Nothing
                            objfile.Close()
                            If Not (objfile Is Nothing) Then objfile = Nothing

                            Dim strSMTP As String
                            Dim strDe As String
                            Dim strPara As String
                            Dim strPass As String
                            Dim strPuerto As String
                            Dim strAdjunto As String

                            Dim strNombreClinica As String
                            Dim strAsunto As String
                            Dim strMensaje As String

                            Dim EstCorreo As String

                            Dim dtCorreos As DataTable
                            Dim dtCliente As DataTable

                            ' Mail settings come from appSettings. ToString on a missing key
                            ' throws a NullReferenceException into the outer Catch. The strPara
                            ' read here is replaced by the clinic's email before any mail is sent.
                            strSMTP = System.Configuration.ConfigurationManager.AppSettings("strSMTP").ToString()
                            strDe = System.Configuration.ConfigurationManager.AppSettings("strDe").ToString()
                            strPara = System.Configuration.ConfigurationManager.AppSettings("strPara").ToString()
                            strPass = System.Configuration.ConfigurationManager.AppSettings("strPass").ToString()
                            strPuerto = System.Configuration.ConfigurationManager.AppSettings("strPuerto").ToString()

                            strAdjunto = carpetaErrores & path & "_" & tiempo & ".txt"

                            strAsunto = System.Configuration.ConfigurationManager.AppSettings("asunto_respuesta_servidor").ToString()
                            EstCorreo = System.Configuration.ConfigurationManager.AppSettings("estado_errores_validacion").ToString()

                            ' Rows(0) assumes the RUC has a clinic row; with none, an
                            ' IndexOutOfRangeException ends the zip in the outer Catch. The mail
                            ' body names that clinic and the lot.
                            dtCliente = oLiquidaciones.ListaDatos("select idclinica, nombreclinica, ruc, email from clinica where ruc='" & os_ruc.Replace("'", "''") & "'")
                            strNombreClinica = dtCliente.Rows(0).Item("nombreclinica").ToString
                            strPara = dtCliente.Rows(0).Item("email").ToString

                            strMensaje = "Sres. " & strNombreClinica & " : " & vbCr & " Por intermedio de la presente se remite adjunto el lote " & lote & " del proceso de facturacion 837 " & vbCr & "Atentamente " & vbCr & vbCr & " Compañía Aseguradora Ejemplo"

                            'ENVIA CORREOS DESDE EL SERVIDOR 

                            EnviarMail(strDe, strPara, strAsunto & "_" & path & "_" & tiempo & "_" & EstCorreo, strMensaje, strAdjunto, strSMTP, strPass, strPuerto)

                            ' After the main address, the same mail and attachment go to every
                            ' extra address listed in clinica_correos for the RUC and institution.
                            ' EnviarMail throws on a failed send, so one bad address stops the
                            ' rest and ends the zip in the outer Catch.
                            dtCorreos = oLiquidaciones.ListaDatos("select correo_adicional from clinica_correos where ruc='" & os_ruc.Replace("'", "''") & "' and idclinica=" & Long.Parse(institucion).ToString)

                            If dtCorreos.Rows.Count > 0 Then
                                Dim i As Integer = 0
                                Do While i <= dtCorreos.Rows.Count - 1
                                    strPara = dtCorreos.Rows(i).Item("correo_adicional").ToString()

                                    EnviarMail(strDe, strPara, strAsunto & "_" & path & "_" & tiempo & "_" & EstCorreo, strMensaje, strAdjunto, strSMTP, strPass, strPuerto)

                                    i = i + 1
                                Loop
                            End If
                        Else
                            ' No errors: status 1, and this zip's result is whether the insert
                            ' loop passed validation. With an empty TFac, esValido stays True.
                            status = 1
                            btrEstado = esValido
                        End If

                        dtError.Dispose()
                        dtError.Clear()

                        oInsertarDatos.bProcesTEDEFOK = False
                        If oInsertarDatos.bProcesTEDEFOK = False Then
                            If oInsertarDatos.bIniTrTEDEF Then
                                rollbackTr(1, oInsertarDatos)
                            End If
                            status = 2
                        End If

                        oInsertarDatos.bProcesINSUNIXOK = False
                        If oInsertarDatos.bProcesINSUNIXOK = False Then
                            If oInsertarDatos.bIniTrINSUNIX Then
                                rollbackTr(2, oInsertarDatos)
                            End If
                            status = 2
                        End If

                        ' The zip is registered with its final status through a new InsertarDatos,
                        ' and a status of 2 also copies it to Por_Procesar. CopyTo without
                        ' overwrite throws if a file of that name is already there, which ends in
                        ' the outer Catch.
                        Dim oInsertarDatos1 As New InsertarDatos
                        oInsertarDatos1.registra_archivo_procesado_int(f.Name, Now.ToShortDateString, status)
                        oInsertarDatos1 = Nothing

                        If status = 2 Then
                            f.CopyTo(ruta & "\Por_Procesar\" & f.Name)
                        End If
                    End If

                    If Not boolFileZip Then Exit For
                Next

                oInsertarDatos.bProcesTEDEFOK = False
                If oInsertarDatos.bProcesTEDEFOK = False Then
                    If oInsertarDatos.bIniTrTEDEF Then
                        rollbackTr(1, oInsertarDatos)
                    End If
                    status = 2
                End If

                oInsertarDatos.bProcesINSUNIXOK = False
                If oInsertarDatos.bProcesINSUNIXOK = False Then
                    If oInsertarDatos.bIniTrINSUNIX Then
                        rollbackTr(2, oInsertarDatos)
                    End If
                    status = 2
                End If

            End If

            sw.WriteLine("Insert: Fin Proceso < OK >")
            sw.Close()
            ' With status 2, the last zip handled, if any, is copied to Por_Procesar unless a copy
            ' is already there, then removed from Comprimidos, and btrEstado is returned. Any
            ' other status clears s_mensaje and returns True.
            If status = 2 Then
                If archivoLote <> "" Then
                    Dim file As New FileInfo(ruta & "\Comprimidos\" + archivoLote)
                    If Not System.IO.File.Exists(ruta & "\Por_Procesar\" & archivoLote) Then
                        file.CopyTo(ruta & "\Por_Procesar\" + archivoLote)
                    End If
                    file.Delete()

                    file = Nothing
                End If

                Return btrEstado
            Else
                s_mensaje = ""
                Return True
            End If
        Catch ex As Exception
            ' The log is already closed when the failure came after the end of the process.
            If sw.BaseStream IsNot Nothing Then sw.WriteLine("Insert - Error: " & ex.Message)
            sw.Close()

            ' Transactions still marked as started are rolled back before the zip is registered
            ' with 2 and moved to Por_Procesar, the same folder the main path uses for zips to be
            ' processed again.
            If (Not (oInsertarDatos Is Nothing)) Then
                If oInsertarDatos.bIniTrTEDEF Then rollbackTr(1, oInsertarDatos)
                If oInsertarDatos.bIniTrINSUNIX Then rollbackTr(2, oInsertarDatos)
            End If
            If archivoLote <> "" Then
                Dim oInsertarDatos2 As New InsertarDatos()
                oInsertarDatos2.registra_archivo_procesado_int(archivoLote, Now.ToShortDateString, 2)
                oInsertarDatos2 = Nothing

                Dim file As New FileInfo(ruta & "\Comprimidos\" & archivoLote)
                ' The zip may already be back in Por_Procesar, copied there for a state 2 before
                ' the failure.
                If Not System.IO.File.Exists(ruta & "\Por_Procesar\" & archivoLote) Then
                    file.CopyTo(ruta & "\Por_Procesar\" & archivoLote)
                End If
                file.Delete()
                file = Nothing
            End If
            ' The user sees the exception text in a blocking box; the Finally block then drops the
            ' references and the call returns False.
            MsgBox("Problemas al cargar el lote(A)." & vbCrLf & vbCrLf & "Error: " & ex.Message)
            Return False
        Finally
            If Not (oLiquidaciones Is Nothing) Then oLiquidaciones = Nothing
            If Not (oInsertarDatos Is Nothing) Then oInsertarDatos = Nothing
            If Not (sw Is Nothing) Then sw = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rolls back and ends one of the two transactions held by oInsertarDatos: 1 selects trTEDEF
    ''' with endTrTEDEF, 2 selects trINSUNIX with endTrINSUNIX, and any other value does nothing.
    ''' The rollback comes before the end call, and a failure in either goes to the caller.
    ''' </summary>
    Private Sub rollbackTr(ByVal bd As Integer, ByVal oInsertarDatos As Validador_TEDEF.InsertarDatos)
        Try
            If bd = 1 Then
                oInsertarDatos.trTEDEF.Rollback()
                'TERMINA LA TRANSACCION TEDEF
                oInsertarDatos.endTrTEDEF()
            ElseIf bd = 2 Then
                'TERMINA LA TRANSACCION INSUNIX
                oInsertarDatos.trINSUNIX.Rollback()
                oInsertarDatos.endTrINSUNIX()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Sends one high-priority message, with an attachment unless StrFile is empty. It appends the
    ''' sender, recipient, subject, attachment path and outcome to envio_de_correos.log in the
    ''' program folder. A send failure is logged and thrown again, so callers looping over addresses
    ''' stop at the first failure. The log is closed in Finally either way.
    ''' </summary>
    Public Function EnviarMail(ByVal StrDesde As String, ByVal StrPara As String, ByVal StrAsunto As String, ByVal StrMensaje As String, ByVal StrFile As String, ByVal ServerSMTP As String, ByVal strPasss As String, ByVal strPuerto As String)
        Dim Swlog = New StreamWriter(My.Application.Info.DirectoryPath & "\envio_de_correos.log", True)
        Swlog.WriteLine(get_fecha_hora_actual_Str)
        Swlog.WriteLine("Desde            : " & StrDesde)
        Swlog.WriteLine("Para             : " & StrPara)
        Swlog.WriteLine("Asunto           : " & StrAsunto)
        Swlog.WriteLine("Docs. Adjuntos   : " & StrFile)
        Try
            ' Sender and recipient are each wrapped in MailAddress, which throws on empty or
            ' malformed text, such as a clinic with no email. Such a throw is logged as a failed
            ' send. StrPara must therefore hold a single address.
            Dim oMsg = New MailMessage(New MailAddress(StrDesde.Trim), New MailAddress(StrPara))
            oMsg.Subject = StrAsunto.Trim
            oMsg.Body = StrMensaje.Trim & vbNewLine
            oMsg.Priority = MailPriority.High
            If StrFile <> "" Then
                ' The attachment is opened by path, so the error file must exist when the message
                ' is built.
                Dim oAtt = New Attachment(StrFile)
                oMsg.Attachments.Add(oAtt)
                If Not (oAtt Is Nothing) Then oAtt = Nothing
            End If

            Dim oclieMail = New SmtpClient()

            ' The sender address doubles as the SMTP user name. The connection turns into TLS
            ' (STARTTLS) before the credentials go out.
            oclieMail.Credentials = New NetworkCredential(StrDesde, strPasss)
            oclieMail.Host = ServerSMTP
            ' The port text is converted to Integer on assignment. Non-numeric text throws and is
            ' logged as a failed send.
            oclieMail.Port = strPuerto
            oclieMail.EnableSsl = True
            oclieMail.Send(oMsg)

            If Not (oclieMail Is Nothing) Then oclieMail = Nothing
            ' Disposing the message and its attachment releases the attached error file.
            oMsg.Attachments.Dispose()
            oMsg.Dispose()
            If Not (oMsg Is Nothing) Then oMsg = Nothing

            Swlog.WriteLine("Estado de envio  : OK")
            Swlog.WriteLine("Errores al enviar: Ninguno.")

        Catch ex As Exception
            Swlog.WriteLine("Estado de envio  : NO SE PUDO ENVIAR")
            Swlog.WriteLine("Errores al enviar: " & ex.Message)
            Throw ex
        Finally
            If Not (Swlog Is Nothing) Then
                Swlog.Close()
                Swlog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the structure errors of a zip that failed the trama checks to Errores\&lt;zip
    ''' name&gt;\&lt;zip name&gt;_&lt;time&gt;.txt and mails that file to the clinic's address. It
    ''' then registers the zip with InsertaArchivosProcesados and the value 0. The tError parameter
    ''' hides the class field of the same name, so the field is left untouched. RUC, institution and
    ''' lot are cut from the zip name at the same positions Insert uses.
    ''' </summary>
    Private Sub setErrores(ByVal tError As DataTable, ByVal f As FileInfo, ByVal ruta As String, ByVal oInsertarDatos As Validador_TEDEF.InsertarDatos)
        Dim s_ruc As String = Mid(f.Name, 5, 11)
        Dim inst As String = Mid(f.Name, 17, 5)
        Dim lote As String = Mid(f.Name, 23, 7)
        Dim fecha As String = Mid(f.Name, 31, 8)

        Dim oLiquidaciones As Liquidaciones = Nothing
        Try
            If tError.Rows.Count > 0 Then
                Dim path As String = f.Name.Substring(0, (f.Name.Length - (f.Name.Length - f.Name.LastIndexOf("."))))

                Directory.CreateDirectory(ruta & "\Errores\" & path)

                Dim carpetaErrores As String = ruta & "\Errores\" & path & "\"

                Dim tiempo As String = oInsertarDatos.Tiempo()

                Dim objfile As Stream = System.IO.File.OpenWrite(carpetaErrores & path & "_" & tiempo & ".txt")
                Dim s_ruc_inst As String
                Dim objstream As New StreamWriter(objfile, System.Text.Encoding.UTF8)

                ' Each line holds the error id, the RUC and institution, today's date, ERR and the
                ' error's description.
                For Each dr As DataRow In tError.Rows
                    s_ruc_inst = s_ruc & " " & inst
                    objstream.WriteLine(dr("IDERROR") & "  " & s_ruc_inst & " " & Now.ToShortDateString & " " & "ERR" & " " & dr("DESCRIPCION"))
                Next

                objstream.Close()
                If Not (objstream Is Nothing) Then objstream = Nothing
                objfile.Close()
                If Not (objfile Is Nothing) Then objfile = Nothing

                Dim strSMTP As String
                Dim strDe As String
                Dim strPara As String
                Dim strPass As String
                Dim strPuerto As String
                Dim strAdjunto As String

                Dim strNombreClinica As String
                Dim strAsunto As String
                Dim strMensaje As String

                Dim EstCorreo As String

                Dim dtCliente As DataTable

                strSMTP = System.Configuration.ConfigurationManager.AppSettings("strSMTP").ToString()
                strDe = System.Configuration.ConfigurationManager.AppSettings("strDe").ToString()
                strPara = System.Configuration.ConfigurationManager.AppSettings("strPara").ToString()
                strPass = System.Configuration.ConfigurationManager.AppSettings("strPass").ToString()
                strPuerto = System.Configuration.ConfigurationManager.AppSettings("strPuerto").ToString()

                strAdjunto = carpetaErrores & path & "_" & tiempo & ".txt"

                strAsunto = System.Configuration.ConfigurationManager.AppSettings("asunto_respuesta_servidor").ToString()
                EstCorreo = System.Configuration.ConfigurationManager.AppSettings("estado_errores_validacion").ToString()

                If oLiquidaciones Is Nothing Then oLiquidaciones = New Liquidaciones

                dtCliente = oLiquidaciones.ListaDatos("select idclinica, nombreclinica, ruc, email from clinica where ruc='" & s_ruc.Replace("'", "''") & "'")
                strNombreClinica = dtCliente.Rows(0).Item("nombreclinica").ToString
                strPara = dtCliente.Rows(0).Item("email").ToString

                strMensaje = "Sres. " & strNombreClinica & " : " & vbCr & " Por intermedio de la presente se remite adjunto el lote " & lote & " del proceso de facturacion 837 " & vbCr & "Atentamente " & vbCr & vbCr & " Compañía Aseguradora Ejemplo."

                'ENVIA CORREOS DESDE EL SERVIDOR 

                If strPass.Length Then
                    ' The mail goes out only when the configured password is not empty, since a
                    ' length of 0 reads as False. Unlike Insert, no extra addresses from
                    ' clinica_correos are mailed here.
                    EnviarMail(strDe, strPara, strAsunto & "_" & path & "_" & tiempo & "_" & EstCorreo, strMensaje, strAdjunto, strSMTP, strPass, strPuerto)
                End If
            End If

            tError.Dispose()
            tError.Clear()

            ' Registration happens even when tError is empty, so every zip passed here is recorded
            ' with 0.
            oInsertarDatos.InsertaArchivosProcesados(f.Name, Now.ToShortDateString, 0)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (oLiquidaciones Is Nothing) Then oLiquidaciones = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Throws before any extraction if an entry's full path would land outside destino. Example:
    ''' with destino C:\lotes\Descomprimidos, an entry named ..\x.txt resolves to C:\lotes\x.txt,
    ''' which does not start with C:\lotes\Descomprimidos\ and is refused. The separator appended to
    ''' baseDir stops a sibling such as Descomprimidos2 from passing the prefix test, and the
    ''' comparison ignores case. The check itself writes no file.
    ''' </summary>
    Private Sub verificarEntradasZip(ByVal zip As ZipFile, ByVal destino As String)
        Dim baseDir As String = System.IO.Path.GetFullPath(destino).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        For Each entrada As ZipEntry In zip
            Dim destinoEntrada As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, entrada.FileName))
            If Not destinoEntrada.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("La entrada del archivo comprimido queda fuera de la carpeta de destino: " & entrada.FileName)
            End If
        Next
    End Sub

    'QUE RETORNA TRUE SI EXISTE Y FALSE SINO EXISTE
    Private Function existeArchivo(ByVal ruta As String, ByVal filtro As String) As Boolean
        ' Matches in every subfolder of ruta count, and one match is enough. The filter uses
        ' wildcard rules, so DFAC_*.txt matches any name starting with DFAC_ and ending in .txt. A
        ' missing folder makes GetFiles throw, and the error is passed on.
        Try
            Dim cont As Integer = 0
            For Each archivo As String In My.Computer.FileSystem.GetFiles(ruta, FileIO.SearchOption.SearchAllSubDirectories, filtro)
                cont += 1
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
    ''' Builds a dd/MM/yyyy HH:mm:ss stamp for the log files by padding each part taken from Now to
    ''' two digits, or four for the year. Hours come out as 0-23.
    ''' </summary>
    Function get_fecha_hora_actual_Str() As String
        Return Format(DatePart(DateInterval.Day, Now), "00") & "/" & Format(DatePart(DateInterval.Month, Now), "00") & "/" & Format(DatePart(DateInterval.Year, Now), "0000") & " " & Format(DatePart(DateInterval.Hour, Now), "00") & ":" & Format(DatePart(DateInterval.Minute, Now), "00") & ":" & Format(DatePart(DateInterval.Second, Now), "00")
    End Function

End Class
