' Validates the fixed-width invoice header lines of a text file field by field, and collects valid
' lines and error rows in two DataTables. ListaFactura opens the file and hands each line, with
' any correction rows for that line number, to ValidarLineaFactura. That method cuts the 22 fields
' by position, lets a correction row replace a field's text, and calls one validator per field.
' The validators share state through the instance: each stores its field in a property and, on
' failure, adds to the three parallel ArrayLists and overwrites pDESCRIPCION. After the last
' field, a line with no failures becomes a TFactura row through EstructuraTabla; a failing line
' becomes one TError row per recorded error, and then the lists are cleared. A separate method
' writes a payment mechanism to Oracle through the Enterprise Library database built in the
' constructor.
Imports System.IO
Imports Ionic.Utils.Zip
Imports System.Data.OracleClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Configuration

''' <summary>
''' Validates fixed-width invoice header lines of 149 characters. Each validator stores its field in
''' the matching property whether or not it passes. On failure it sets pDESCRIPCION and
''' pOBSERVACIONES and usually appends to ArrErr, ArrErrCampo and ArrErrDato (message, field number,
''' data). ValidarLineaFactura turns those lists into TError rows, and valid lines go to TFactura.
''' </summary>
Public Class ValidarFactura
    Private objDralaRia As New ValidaDRALARIA
    ''' <summary>
    ''' The three lists stay index-aligned: entry i of each describes the same error, and
    ''' ValidarLineaFactura reads them together by that index when it builds the TError rows.
    ''' </summary>
    Private ArrErr As New ArrayList
    Private ArrErrCampo As New ArrayList
    Private ArrErrDato As New ArrayList
    ''' <summary>
    ''' Holds the clinic lookup that bExisteClinica delegates to; its Boolean answer decides whether
    ''' a line's RUC and site pair is accepted.
    ''' </summary>
    Private oLiq As New Liquidaciones
    ''' <summary>
    ''' Created by the constructor from the connection string named Oracle. It stays Nothing when
    ''' that fails, and insertaMecanismoPagoFactura then throws at its first use of it.
    ''' </summary>
    Public db As Database = Nothing
    ''' <summary>
    ''' Gathers one row per valid line across every ListaFactura call on this instance.
    ''' EstructuraTabla adds its columns on first use, so the table has no schema until some line
    ''' passes.
    ''' </summary>
    Dim TFactura As New DataTable
    ''' <summary>
    ''' Gathers one row per recorded error over the life of the instance. It is public, so callers
    ''' read it directly or through ListaErrores. Its columns come from whichever of EstructuraError
    ''' or ErrorFac runs first on the empty table.
    ''' </summary>
    Public TError As New DataTable
    Private nd_fec_envio As String
    Private nd_hora_envio As String
    Private nc_nro_tipo_lote As String
    Private nc_nro_lote As String
    Private nc_nro_entidad_financia As String
    Private nc_nro_ruc_presta_servi As String
    Private nc_nro_sede_presta_servi As String
    Private nc_nro_tip_docpago As String
    Private nc_nro_doc_pago As String
    Private nc_tip_entida_factura As String
    Private nc_fec_emision As String
    Private nc_nro_mecapago As String
    Private ni_cant_servi_presta As String
    Private nc_fec_ini_peri_pacta As String
    Private nf_monto_prepactado As String
    Private nc_nro_tipomoneda As String
    Private nf_monto_neto As String
    Private nf_igv_monto As String
    Private nf_monto_total As String
    Private nc_nro_tipdoc_ref As String
    Private nc_nro_docref As String
    Private nc_ind_glob_docfac As String
    Private nc_fec_recep_transa As String
    Private nd_fec_recep_doc As String
    Private nc_cod_seps_enti_prestaservi As String
    Private nc_nro_recep_eps As String
    Private nValidaFactura As Integer
    Private nIDFACTURA As String
    Private nFECHAREGISTRO As String
    Private nIDERROR As String
    Private nDESCRIPCION As String
    Private nOBSERVACIONES As String
    ''' <summary>
    ''' Reads the connection string named Oracle from the running program's configuration file and
    ''' builds an OracleDatabase from it. Any failure, such as a missing entry, shows a message box
    ''' instead of throwing. The object is therefore still created, with db left as Nothing; of the
    ''' shown code only insertaMecanismoPagoFactura depends on it.
    ''' </summary>
    Public Sub New()
        Dim c As System.Configuration.Configuration = Nothing
        Try
            ' OpenExeConfiguration with the executable path loads the .config file that belongs to
            ' the running program, not a file chosen by the caller.
            c = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Windows.Forms.Application.ExecutablePath)
            db = New Microsoft.Practices.EnterpriseLibrary.Data.Oracle.OracleDatabase(c.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString)
        Catch oErr As Exception
            MsgBox("Surgieron errores al intentar conectarse a la Base de Datos <ValidarFactura.Oracle>." & vbNewLine & oErr.Message, vbCritical, "Validador TEDEF")
        Finally
            If Not c Is Nothing Then c = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' EsFecha writes here for every date it checks, not only the send date. For that reason
    ''' FechaInicioPeriodo saves this value and restores it around its own EsFecha call.
    ''' </summary>
    Public Property Pd_fec_envio() As String
        Get
            Return nd_fec_envio
        End Get
        Set(ByVal valor As String)
            nd_fec_envio = valor
        End Set
    End Property
    Public Property Pd_hora_envio() As String
        Get
            Return nd_hora_envio
        End Get
        Set(ByVal valor As String)
            nd_hora_envio = valor
        End Set
    End Property
    Public Property Pc_nro_tipo_lote() As String
        Get
            Return nc_nro_tipo_lote
        End Get
        Set(ByVal valor As String)
            nc_nro_tipo_lote = valor
        End Set
    End Property
    Public Property Pc_nro_lote() As String
        Get
            Return nc_nro_lote
        End Get
        Set(ByVal valor As String)
            nc_nro_lote = valor
        End Set
    End Property
    Public Property Pc_nro_entidad_financia() As String
        Get
            Return nc_nro_entidad_financia
        End Get
        Set(ByVal valor As String)
            nc_nro_entidad_financia = valor
        End Set
    End Property
    Public Property Pc_nro_ruc_presta_servi() As String
        Get
            Return nc_nro_ruc_presta_servi
        End Get
        Set(ByVal valor As String)
            nc_nro_ruc_presta_servi = valor
        End Set
    End Property
    Public Property Pc_nro_sede_presta_servi() As String
        Get
            Return nc_nro_sede_presta_servi
        End Get
        Set(ByVal valor As String)
            nc_nro_sede_presta_servi = valor
        End Set
    End Property
    Public Property Pc_nro_tip_docpago() As String
        Get
            Return nc_nro_tip_docpago
        End Get
        Set(ByVal valor As String)
            nc_nro_tip_docpago = valor
        End Set
    End Property
    Public Property Pc_nro_doc_pago() As String
        Get
            Return nc_nro_doc_pago
        End Get
        Set(ByVal valor As String)
            nc_nro_doc_pago = valor
        End Set
    End Property
    Public Property Pc_tip_entida_factura() As String
        Get
            Return nc_tip_entida_factura
        End Get
        Set(ByVal valor As String)
            nc_tip_entida_factura = valor
        End Set
    End Property
    Public Property Pc_fec_emision() As String
        Get
            Return nc_fec_emision
        End Get
        Set(ByVal valor As String)
            nc_fec_emision = valor
        End Set
    End Property
    Public Property Pc_nro_mecapago() As String
        Get
            Return nc_nro_mecapago
        End Get
        Set(ByVal valor As String)
            nc_nro_mecapago = valor
        End Set
    End Property
    Public Property Pi_cant_servi_presta() As String
        Get
            Return ni_cant_servi_presta
        End Get
        Set(ByVal valor As String)
            ni_cant_servi_presta = valor
        End Set
    End Property
    Public Property Pc_fec_ini_peri_pacta() As String
        Get
            Return nc_fec_ini_peri_pacta
        End Get
        Set(ByVal valor As String)
            nc_fec_ini_peri_pacta = valor
        End Set
    End Property
    Public Property Pf_monto_prepactado() As String
        Get
            Return nf_monto_prepactado
        End Get
        Set(ByVal valor As String)
            nf_monto_prepactado = valor
        End Set
    End Property
    Public Property Pc_nro_tipomoneda() As String
        Get
            Return nc_nro_tipomoneda
        End Get
        Set(ByVal valor As String)
            nc_nro_tipomoneda = valor
        End Set
    End Property
    Public Property Pf_monto_neto() As String
        Get
            Return nf_monto_neto
        End Get
        Set(ByVal valor As String)
            nf_monto_neto = valor
        End Set
    End Property
    Public Property Pf_igv_monto() As String
        Get
            Return nf_igv_monto
        End Get
        Set(ByVal valor As String)
            nf_igv_monto = valor
        End Set
    End Property
    Public Property Pf_monto_total() As String
        Get
            Return nf_monto_total
        End Get
        Set(ByVal valor As String)
            nf_monto_total = valor
        End Set
    End Property
    Public Property Pc_nro_tipdoc_ref() As String
        Get
            Return nc_nro_tipdoc_ref
        End Get
        Set(ByVal valor As String)
            nc_nro_tipdoc_ref = valor
        End Set
    End Property
    Public Property Pc_nro_docref() As String
        Get
            Return nc_nro_docref
        End Get
        Set(ByVal valor As String)
            nc_nro_docref = valor
        End Set
    End Property
    Public Property Pc_ind_glob_docfac() As String
        Get
            Return nc_ind_glob_docfac
        End Get
        Set(ByVal valor As String)
            nc_ind_glob_docfac = valor
        End Set
    End Property
    Public Property Pc_fec_recep_transa() As String
        Get
            Return nc_fec_recep_transa
        End Get
        Set(ByVal valor As String)
            nc_fec_recep_transa = valor
        End Set
    End Property
    Public Property Pd_fec_recep_doc() As String
        Get
            Return nd_fec_recep_doc
        End Get
        Set(ByVal valor As String)
            nd_fec_recep_doc = valor
        End Set
    End Property
    Public Property Pc_cod_seps_enti_prestaservi() As String
        Get
            Return nc_cod_seps_enti_prestaservi
        End Get
        Set(ByVal valor As String)
            nc_cod_seps_enti_prestaservi = valor
        End Set
    End Property
    Public Property Pc_nro_recep_eps() As String
        Get
            Return nc_nro_recep_eps
        End Get
        Set(ByVal valor As String)
            nc_nro_recep_eps = valor
        End Set
    End Property
    ''' <summary>
    ''' ValidarLineaFactura sets this to 1 when a line passes and to 0 when it fails. ListaFactura
    ''' reads it after each line and forces 0 at the end if any line of the file failed.
    ''' </summary>
    Public Property PValidaFactura() As Integer
        Get
            Return nValidaFactura
        End Get
        Set(value As Integer)
            nValidaFactura = value
        End Set
    End Property
    '____________________ Para los Errores __________________
    Public Property pIdFactura() As String
        Get
            Return nIDFACTURA
        End Get
        Set(value As String)
            nIDFACTURA = value
        End Set
    End Property
    Public Property pFECHAREGISTRO() As String
        Get
            Return nFECHAREGISTRO
        End Get
        Set(value As String)
            nFECHAREGISTRO = value
        End Set
    End Property
    Public Property pIDERROR() As String
        Get
            Return nIDERROR
        End Get
        Set(value As String)
            nIDERROR = value
        End Set
    End Property
    ''' <summary>
    ''' Every failing validator overwrites this, so it holds the description of the most recent
    ''' failure. ValidarLineaFactura copies that single value into all TError rows of a line, so it
    ''' comes from the last failing check of that line.
    ''' </summary>
    Public Property pDESCRIPCION() As String
        Get
            Return nDESCRIPCION
        End Get
        Set(value As String)
            nDESCRIPCION = value
        End Set
    End Property
    ''' <summary>
    ''' Set alongside pDESCRIPCION on failure. The TError OBSERVACIONES column is filled from the
    ''' ArrErr entries instead, one message per row.
    ''' </summary>
    Public Property pOBSERVACIONES() As String
        Get
            Return nOBSERVACIONES
        End Get
        Set(value As String)
            nOBSERVACIONES = value
        End Set
    End Property
    ''' <summary>
    ''' Callers read the outcome from PValidaFactura and the two tables. For each field, the method
    ''' cuts the text with Mid at a fixed 1-based position and replaces it with the sDato of the
    ''' first correction row for that field number, if there is one. A failed check adds one to
    ''' Contador. The order of the fields matters: the payment mechanism from field 12 drives the
    ''' checks of fields 14, 15, 17 and 19, and the reference type of field 20 decides whether the
    ''' IGV is checked.
    ''' </summary>
    Public Function ValidarLineaFactura(ByVal Linea As String, ByVal iFila As Integer, Optional ByVal dRows() As DataRow = Nothing) As Boolean
        Try
            ' Counts failed checks, not recorded errors. One check can add several entries to
            ' ArrErr, as MontoTotalFactura does on a mismatch, and still count once here.
            Dim Contador As Integer = 0
            Dim i As Integer = 0
            Dim sRucLinea As String = ""
            Dim sSedeLinea As String = ""
            Dim sdRow As DataRow = Nothing
            Dim Valor As String = ""
            Dim iMecaPago As String = ""
            Dim iTipoDocRefe As String = ""
            Dim sMontoPrePactado As String = ""
            Dim sMontoIgv As String = ""
            Dim iMontoNeto As String = ""
            Dim iTipoDocRef As String = ""

            'Fecha de Envío
            Valor = Mid(Linea, 1, 8)
            ' Mid never throws on a short line; past the end of the text it returns a shorter or
            ' empty string, so a truncated line reaches the validators with short fields. The
            ' correction rows come sorted by iCampo, and Exit For keeps the first row for a field.
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 1 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' A failing check does not stop the line. Every field is still read and checked, so
            ' one line can produce errors for many fields at once.
            If Not EsFecha(Valor, 1) Then Contador += 1

            'Hora de Envío
            Valor = Mid(Linea, 9, 6)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 2 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' EsHora throws on a value shorter than two characters. That happens when the line has
            ' fewer than ten characters and no correction replaces the field; the Catch below logs
            ' the exception and rethrows it.
            If Not EsHora(Valor, 2) Then Contador += 1

            'Tipo de Lote 
            Valor = Mid(Linea, 15, 2)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 3 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValTipoLote(Valor, 3) Then Contador += 1

            'Nº de Lote
            Valor = Mid(Linea, 17, 7)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 4 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValNumeroLote(Valor, 4) Then Contador += 1

            'Cod. de la Entidad Financiadora
            Valor = Mid(Linea, 24, 2)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows

                        If sdRow("iCampo") = 5 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValCodFinanciador(Valor, 5) Then Contador += 1

            'Nº de Documento Único (RUC)
            Valor = Mid(Linea, 26, 11)
            ' sRucLinea and sSedeLinea keep the RUC and site as read from the line, before any correction
            ' row is applied. bExisteClinica looks the clinic up with the values as checked, after
            ' any correction.
            sRucLinea = Valor
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 6 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValRucFacturador(Valor, 6) Then Contador += 1

            'Sede del Prestador (Facturador)
            Valor = Mid(Linea, 37, 5)
            sSedeLinea = Valor
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 7 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' ValSedeFacturador checks only the length, so any five characters, five spaces
            ' included, pass here and go on to the clinic lookup.
            If Not ValSedeFacturador(Valor, 7) Then Contador += 1

            ' Runs after fields 6 and 7 so that the properties hold the values just checked,
            ' corrected or not, even when those values failed their own checks. A failure here is
            ' recorded against field 6 and counts as one more failure of the line.
            If Not bExisteClinica(Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi) Then Contador += 1

            ' Fields 8 and 9, together with the RUC and the site, form the idFactura key of a
            ' stored row and the identifying columns of each error row.
            Valor = Mid(Linea, 42, 2)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 8 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValTipoDocPago(Valor, 8) Then Contador += 1

            'Nº Documento de Pago 
            Valor = Mid(Linea, 44, 11)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 9 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' When it passes, ValNumeroDocPago stores the document number without leading zeros.
            ' That form, not the text from the line, reaches TFactura and the IDFACTURA column of
            ' the error rows.
            If Not ValNumeroDocPago(Valor, 9) Then Contador += 1

            'Tipo de Entidad Facturadora
            Valor = Mid(Linea, 55, 1)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 10 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValTipoEntidaFactura(Valor, 10) Then Contador += 1

            'Fecha de Emisión
            Valor = Mid(Linea, 56, 8)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 11 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' FechaEmision writes its own backing field, so unlike EsFecha it leaves Pd_fec_envio
            ' as it is.
            If Not FechaEmision(Valor, 11) Then Contador += 1

            'Mecanismo de Pago
            Valor = Mid(Linea, 64, 2)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 12 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' The mechanism is kept as read, valid or not, because fields 14, 15, 17 and 19 are
            ' checked against it. An invalid code here makes fields 14 and 15 follow the rules for
            ' mechanisms other than 02 and 05, which require blanks.
            iMecaPago = Valor
            If Not ValMecanismoPago(Valor, 12) Then Contador += 1

            'Cantidad de Prestaciones
            Valor = Mid(Linea, 66, 5)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 13 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not CantidadPrestaciones(Valor, 13) Then Contador += 1

            'Fecha de Inicio del Periodo
            Valor = Mid(Linea, 71, 8)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 14 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Field 1 has already been stored at this point. FechaInicioPeriodo puts Pd_fec_envio
            ' back after its EsFecha call, so the send date that reaches TFactura stays the one
            ' from field 1.
            If Not FechaInicioPeriodo(Valor, iMecaPago, 14) Then Contador += 1

            'Prepactado
            Valor = Mid(Linea, 79, 14)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 15 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Kept as text for the total check of field 19, which reads it with Val when the
            ' mechanism is 02 or 05.
            sMontoPrePactado = Valor
            If Not MontoPrePactado(iMecaPago, Valor, 15) Then Contador += 1

            'Tipo de Moneda
            Valor = Mid(Linea, 93, 2)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 16 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not TipoMoneda(Valor, 16) Then Contador += 1

            'Monto Neto 
            Valor = Mid(Linea, 95, 14)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 17 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Kept as text for the total check of field 19 when the mechanism is neither 02 nor
            ' 05; in that case the total must equal this net amount plus the IGV.
            iMontoNeto = Valor
            If Not ValMontoNeto(iMecaPago, Valor, 17) Then Contador += 1

            'Igv
            Valor = Mid(Linea, 109, 14)
            ' The reference document type is read from position 137 before field 20 itself is
            ' checked, because the IGV rule depends on it. When the type is E, the IGV text is not
            ' checked at all.
            iTipoDocRefe = Mid(Linea, 137, 1)
            ' This loop has no Exit For because it looks for two field numbers in one pass. When a
            ' field number appears in several rows, the last matching row wins, unlike for the
            ' other fields.
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 18 Then
                            Valor = sdRow("sDato")
                        End If
                        If sdRow("iCampo") = 20 Then
                            iTipoDocRefe = sdRow("sDato")
                        End If
                    Next
                End If
            End If
            ' MontoTotalFactura takes the IGV text as its MIgv argument.
            sMontoIgv = Valor
            If Not ValMontoIgv(iTipoDocRefe, Valor, 18) Then Contador += 1

            'Monto Total 
            Valor = Mid(Linea, 123, 14)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 19 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' The numbers 15, 18 and 17 are the field numbers of the prepaid, IGV and net amounts.
            ' A mismatch can then be reported against each summand's field as well as against
            ' field 19.
            If Not MontoTotalFactura(iMecaPago, sMontoPrePactado, 15, sMontoIgv, 18, iMontoNeto, 17, Valor, 19) Then Contador += 1

            'Tipo de Doc. de Referencia 
            Valor = Mid(Linea, 137, 1)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 20 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Field 21 is checked against this type even when the type failed its own check. An
            ' unknown type makes field 21 fail too, so it gives two failures.
            iTipoDocRef = Valor
            If Not ValTipoDocFacturadorReferencia(Valor, 20) Then Contador += 1

            'Nº de Doc. de Referencia 
            Valor = Mid(Linea, 138, 11)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 21 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValNumeroPagoReferencia(iTipoDocRef, Valor, 21) Then Contador += 1

            'Indicador Global de Documentos salvo el ultimo 
            Valor = Mid(Linea, 149, 1)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each sdRow In dRows
                        If sdRow("iCampo") = 22 Then
                            Valor = sdRow("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValIndicadorGlobalDocFacturador(Valor, 22) Then Contador += 1
            ' The receipt dates, the SEPS code and the EPS receipt number are not taken from the
            ' line. Every line gets these same fixed values here, and they are what
            ' EstructuraTabla stores.
            Pc_fec_recep_transa = ""
            Pd_fec_recep_doc = ""
            Pc_cod_seps_enti_prestaservi = "99-9999-9"
            Pc_nro_recep_eps = "837"
            If Contador = 0 Then 'Guarda en tabla 
                ' The last argument is the idFactura key, built by joining the RUC, site, document
                ' type and normalized document number. With site 00001, type 01 and document
                ' 001-0000123, the key is the RUC followed by 00001011-123.
                EstructuraTabla(Pd_fec_envio, Pd_hora_envio, Pc_nro_tipo_lote, Pc_nro_lote, Pc_nro_entidad_financia, Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago, Pc_tip_entida_factura, Pc_fec_emision, Pc_nro_mecapago, Pi_cant_servi_presta, Pc_fec_ini_peri_pacta, Pf_monto_prepactado, Pc_nro_tipomoneda, Pf_monto_neto, Pf_igv_monto, Pf_monto_total, Pc_nro_tipdoc_ref, Pc_nro_docref, Pc_ind_glob_docfac, Pc_fec_recep_transa, Pd_fec_recep_doc, Pc_cod_seps_enti_prestaservi, Pc_nro_recep_eps, Pc_nro_ruc_presta_servi & Pc_nro_sede_presta_servi & Pc_nro_tip_docpago & Pc_nro_doc_pago)
                PValidaFactura = 1
            Else 'Hay Error
                ' Writes one TError row per ArrErr entry. IDERROR numbers them from 1 within the
                ' line, OBSERVACIONES takes the entry's message, and iCampo and sDato come from
                ' the aligned lists. The IDFACTURA column receives the document number, and
                ' DESCRIPCION is the same for all rows of the line. iFila and the full line text
                ' let a caller match corrections back to this line.
                For i = 0 To ArrErr.Count - 1
                    EstructuraError(i + 1, Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago, Format(Now, "dd/MM/yyyy HH:mm:ss"), pDESCRIPCION, ArrErr(i).ToString(), 1, 0, Linea, 0, iFila, ArrErrCampo(i), ArrErrDato(i))
                Next
                PValidaFactura = 0
                ' The lists are cleared so the next line starts empty. The field properties are
                ' not reset, because each validator overwrites its own property on every call.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If

        Catch excError As Exception
            ' Appends the message to ValidarFactura.txt in the application folder, then rethrows.
            ' When the call comes from ListaFactura, that method logs the same failure again under
            ' its own name.
            Dim strr As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\ValidarFactura.txt", True)
            strr.WriteLine("ValidarFactura - Error: " & excError.Message)
            strr.Close()
            strr = Nothing
            Throw excError
        End Try
    End Function
    ''' <summary>
    ''' Calls the stored procedure insertaMecanismoPagoFactura with five string input parameters:
    ''' the provider's RUC and site, the payment document type and number, and the mechanism. It
    ''' returns, as text, the count that ExecuteNonQuery reports.
    ''' </summary>
    Public Function insertaMecanismoPagoFactura(ByVal pRucFacturador As String, ByVal pSedeFacturador As String, ByVal pTipoDocPago As String, ByVal pNumeroDocPago As String, ByVal pMecanismoPago As String) As String
        Try
            ' If the constructor failed, db is Nothing and this line throws; the Catch logs and
            ' rethrows the exception.
            Dim oCmd As OracleCommand = db.GetStoredProcCommand("insertaMecanismoPagoFactura")
            db.AddInParameter(oCmd, "pC_NRO_RUC_PRESTA_SERVI", DbType.String, pRucFacturador)
            db.AddInParameter(oCmd, "pC_NRO_SEDE_PRESTA_SERVI", DbType.String, pSedeFacturador)
            db.AddInParameter(oCmd, "pC_NRO_TIP_DOCPAGO", DbType.String, pTipoDocPago)
            db.AddInParameter(oCmd, "pC_NRO_DOC_PAGO", DbType.String, pNumeroDocPago)
            db.AddInParameter(oCmd, "pC_NRO_MECAPAGO", DbType.String, pMecanismoPago)
            Return CStr(db.ExecuteNonQuery(oCmd))
        Catch excError As Exception
            Dim strr As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\ValidarFactura.txt", True)
            strr.WriteLine("insertaMecanismoPagoFactura - Error: " & excError.Message)
            strr.Close()
            strr = Nothing
            Throw excError
        End Try
    End Function
    ''' <summary>
    ''' Returns the TError object itself, not a copy. Later validation on this instance keeps adding
    ''' rows to the table the caller already holds.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Try
            Return TError
        Catch excError As Exception
            Throw excError
        End Try
    End Function
    ''' <summary>
    ''' Validates every line of the file at ruta through ValidarLineaFactura and returns TFactura with the valid
    ''' lines. TFactura and TError are instance fields, so a second call on the same object adds to
    ''' the rows of the first. On any exception PValidaFactura is set to 0 and the error is logged
    ''' and rethrown. The Finally closes the file in every case.
    ''' </summary>
    Public Function ListaFactura(ByVal ruta As String, Optional ByVal tDatosCorregidos As DataTable = Nothing) As DataTable
        ' Stays False once any line fails, so one bad line marks the whole file as failed even if
        ' every later line passes.
        Dim Consistente As Boolean = True
        Dim reader As StreamReader = Nothing
        Dim iFila As Integer = 0
        Dim dRows() As DataRow = Nothing
        Try
            Dim Linea As String = ""
            ' File.OpenText reads with UTF-8 encoding. A missing or locked file throws here, and
            ' the Catch logs the exception and rethrows it.
            reader = System.IO.File.OpenText(ruta)
            ' The loop actually ends when ReadLine returns Nothing at the end of the file; the
            ' check below turns that into Exit While.
            While reader.Peek - 1
                Linea = reader.ReadLine 'Lee la linea 
                If Not Linea Is Nothing Then
                    ' iFila counts lines from 1, blank lines included. It is the same number that
                    ' appears in the iFila column of the correction rows and of the TError rows.
                    iFila += 1
                    If Not tDatosCorregidos Is Nothing Then
                        ' Selects the correction rows for this line whose OBSERVACIONES starts
                        ' with DFAC followed by a space. Every message this class records begins
                        ' with that prefix, so rows taken from TError, with sDato edited, can be
                        ' passed back in. Sorting by iCampo makes the first row for each field the
                        ' one that ValidarLineaFactura uses.
                        dRows = tDatosCorregidos.Select("iFila='" & CStr(iFila).Trim & "' AND OBSERVACIONES LIKE 'DFAC %'", "iCampo ASC")
                    End If
                    ' The return value is ignored here; the line's result is read from
                    ' PValidaFactura on the next line.
                    ValidarLineaFactura(Linea, iFila, dRows)
                    If PValidaFactura = 0 Then Consistente = False
                Else
                    Exit While
                End If
            End While
            ' Without this step, PValidaFactura after the loop would reflect only the last line
            ' read.
            If Not Consistente Then
                PValidaFactura = 0
            End If
            ' If no line ever passed, TFactura has no columns, and the caller gets an empty table
            ' without a schema.
            Return TFactura
        Catch oExc As Exception
            PValidaFactura = 0
            Dim strr As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\ValidarFactura.txt", True)
            strr.WriteLine("ListaFactura - Error: " & oExc.Message)
            strr.Close()
            strr = Nothing
            Throw oExc
        Finally
            If Not reader Is Nothing Then reader.Close() 'Cerramos el archivo 
        End Try
    End Function
    ''' <summary>
    ''' The columns are created on the first call only, all as strings. The arguments must come in
    ''' column order, which is the order ValidarLineaFactura passes them.
    ''' </summary>
    Public Sub EstructuraTabla(ByVal d_fec_envio As String, ByVal d_hora_envio As String, ByVal c_nro_tipo_lote As String, ByVal c_nro_lote As String, ByVal c_nro_entidad_financia As String, ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, ByVal c_tip_entida_factura As String, ByVal c_fec_emision As String, ByVal c_nro_mecapago As String, ByVal i_cant_servi_presta As String, ByVal c_fec_ini_peri_pacta As String, ByVal f_monto_prepactado As String, ByVal c_nro_tipomoneda As String, ByVal f_monto_neto As String, ByVal f_igv_monto As String, ByVal f_monto_total As String, ByVal c_nro_tipdoc_ref As String, ByVal c_nro_docref As String, ByVal c_ind_glob_docfac As String, ByVal c_fec_recep_transa As String, ByVal d_fec_recep_doc As String, ByVal c_cod_seps_enti_prestaservi As String, ByVal c_nro_recep_eps As String, ByVal idFactura As String)
        Try
            If TFactura.Columns.Count = 0 Then
                TFactura.Columns.Add("d_fec_envio", System.Type.GetType("System.String"))
                TFactura.Columns.Add("d_hora_envio", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_tipo_lote", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_lote", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_entidad_financia", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_ruc_presta_servi", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_sede_presta_servi", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_tip_docpago", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_doc_pago", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_tip_entida_factura", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_fec_emision", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_mecapago", System.Type.GetType("System.String"))
                TFactura.Columns.Add("i_cant_servi_presta", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_fec_ini_peri_pacta", System.Type.GetType("System.String"))
                TFactura.Columns.Add("f_monto_prepactado", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_tipomoneda", System.Type.GetType("System.String"))
                TFactura.Columns.Add("f_monto_neto", System.Type.GetType("System.String"))
                TFactura.Columns.Add("f_igv_monto", System.Type.GetType("System.String"))
                TFactura.Columns.Add("f_monto_total", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_tipdoc_ref", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_docref", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_ind_glob_docfac", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_fec_recep_transa", System.Type.GetType("System.String"))
                TFactura.Columns.Add("d_fec_recep_doc", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_cod_seps_enti_prestaservi", System.Type.GetType("System.String"))
                TFactura.Columns.Add("c_nro_recep_eps", System.Type.GetType("System.String"))
                TFactura.Columns.Add("idFactura", System.Type.GetType("System.String"))
            End If
            ' Values are assigned by column name. Each parameter therefore only has to match its
            ' column; the positional order matters only at the call site.
            Dim nFilaFactura As DataRow = TFactura.NewRow()
            nFilaFactura.Item("d_fec_envio") = d_fec_envio.ToString
            nFilaFactura.Item("d_hora_envio") = d_hora_envio.ToString
            nFilaFactura.Item("c_nro_tipo_lote") = c_nro_tipo_lote.ToString
            nFilaFactura.Item("c_nro_lote") = c_nro_lote.ToString
            nFilaFactura.Item("c_nro_entidad_financia") = c_nro_entidad_financia
            nFilaFactura.Item("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            nFilaFactura.Item("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            nFilaFactura.Item("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            nFilaFactura.Item("c_nro_doc_pago") = c_nro_doc_pago.ToString
            nFilaFactura.Item("c_tip_entida_factura") = c_tip_entida_factura.ToString
            nFilaFactura.Item("c_fec_emision") = c_fec_emision.ToString
            nFilaFactura.Item("c_nro_mecapago") = c_nro_mecapago.ToString
            nFilaFactura.Item("i_cant_servi_presta") = i_cant_servi_presta.ToString
            nFilaFactura.Item("c_fec_ini_peri_pacta") = c_fec_ini_peri_pacta.ToString
            nFilaFactura.Item("f_monto_prepactado") = f_monto_prepactado
            nFilaFactura.Item("c_nro_tipomoneda") = c_nro_tipomoneda.ToString
            nFilaFactura.Item("f_monto_neto") = f_monto_neto.ToString
            nFilaFactura.Item("f_igv_monto") = f_igv_monto.ToString
            nFilaFactura.Item("f_monto_total") = f_monto_total.ToString
            nFilaFactura.Item("c_nro_tipdoc_ref") = c_nro_tipdoc_ref.ToString
            nFilaFactura.Item("c_nro_docref") = c_nro_docref.ToString
            nFilaFactura.Item("c_ind_glob_docfac") = c_ind_glob_docfac.ToString
            nFilaFactura.Item("c_fec_recep_transa") = c_fec_recep_transa.ToString
            nFilaFactura.Item("d_fec_recep_doc") = d_fec_recep_doc
            nFilaFactura.Item("c_cod_seps_enti_prestaservi") = c_cod_seps_enti_prestaservi.ToString
            nFilaFactura.Item("c_nro_recep_eps") = c_nro_recep_eps.ToString
            nFilaFactura.Item("idFactura") = idFactura.ToString
            ' Rows are added with no duplicate check, so the same idFactura can appear on several
            ' rows when a file repeats a document.
            TFactura.Rows.Add(nFilaFactura)
        Catch oExc As Exception
            Throw oExc
        End Try
    End Sub
    ''' <summary>
    ''' Adds one error row. The columns are created on the first call, in an order that differs from
    ''' the argument order, and values are set by column name. C_NRO_CORRE_PRESTA and
    ''' C_NRO_CORRE_ATE are Int32 columns that receive text, which the DataRow converts back to
    ''' numbers. ValidarLineaFactura passes 1 and 0 for these two, and 0 for n9Digitos.
    ''' </summary>
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
        Try
            If TError.Columns.Count = 0 Then
                TError.Columns.Add("FECHAREGISTRO", System.Type.GetType("System.String"))
                TError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", System.Type.GetType("System.String"))
                TError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", System.Type.GetType("System.String"))
                TError.Columns.Add("C_NRO_TIP_DOCPAGO", System.Type.GetType("System.String"))
                TError.Columns.Add("IDFACTURA", System.Type.GetType("System.String"))
                TError.Columns.Add("C_NRO_CORRE_PRESTA", System.Type.GetType("System.Int32"))
                TError.Columns.Add("C_NRO_CORRE_ATE", System.Type.GetType("System.Int32"))
                TError.Columns.Add("IDERROR", System.Type.GetType("System.String"))
                TError.Columns.Add("DESCRIPCION", System.Type.GetType("System.String"))
                TError.Columns.Add("OBSERVACIONES", System.Type.GetType("System.String"))
                TError.Columns.Add("LINEA_DE_DATOS", System.Type.GetType("System.String"))
                TError.Columns.Add("n9Digitos", System.Type.GetType("System.Int32"))
                TError.Columns.Add("iFila", System.Type.GetType("System.Int32"))
                TError.Columns.Add("iCampo", System.Type.GetType("System.Int32"))
                TError.Columns.Add("sDato", System.Type.GetType("System.String"))
            End If
            Dim nFilaError As DataRow = TError.NewRow()
            nFilaError.Item("IDERROR") = IDERROR.ToString
            nFilaError.Item("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            nFilaError.Item("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            nFilaError.Item("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            nFilaError.Item("IDFACTURA") = IDFACTURA.ToString
            nFilaError.Item("FECHAREGISTRO") = FECHAREGISTRO.ToString
            nFilaError.Item("DESCRIPCION") = DESCRIPCION.ToString
            nFilaError.Item("OBSERVACIONES") = OBSERVACIONES.ToString
            nFilaError.Item("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            nFilaError.Item("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            nFilaError.Item("LINEA_DE_DATOS") = sLinea
            nFilaError.Item("n9Digitos") = n9Digitos
            nFilaError.Item("iFila") = iFila
            nFilaError.Item("iCampo") = iCampo
            nFilaError.Item("sDato") = sDato

            TError.Rows.Add(nFilaError)
        Catch oExc As Exception
            Throw oExc
        End Try
    End Sub
    ''' <summary>
    ''' Adds a row holding only the error id, RUC and site. On an empty TError it creates just those
    ''' three columns. On a table already shaped by EstructuraError, the other columns of this row
    ''' stay null.
    ''' </summary>
    Public Sub ErrorFac(ByVal IDERROR As Integer, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String)
        Try
            If TError.Columns.Count = 0 Then
                TError.Columns.Add("IDERROR", System.Type.GetType("System.String"))
                TError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", System.Type.GetType("System.String"))
                TError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", System.Type.GetType("System.String"))
            End If
            Dim nFilaError As DataRow = TError.NewRow()
            nFilaError.Item("IDERROR") = IDERROR.ToString
            nFilaError.Item("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            nFilaError.Item("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            TError.Rows.Add(nFilaError)
        Catch oExc As Exception
            Throw oExc
        End Try
    End Sub
    ''' <summary>
    ''' Expects eight characters in the form AAAAMMDD. With length 8, Substring(4, Length - 6) and
    ''' Substring(6, Length - 6) each take two characters, the month and the day. The parts are
    ''' joined as "year/month/day" and IsDate decides, so month 13 or day 32 fails. A value shorter
    ''' than four characters throws. The value is stored in Pd_fec_envio whether or not it is a
    ''' valid date, and any failure, a non-numeric part included, is recorded for its field.
    ''' </summary>
    Public Function EsFecha(ByVal fecha As String, ByVal iCampo As Integer) As Boolean
        Dim anno, el_mes, dia As Object
        Dim fech As String
        EsFecha = False
        ' A Nothing value skips every check and falls to the failure branch, which records Nothing
        ' as the data.
        If Not fecha Is Nothing Then
            If IsNumeric(Trim(fecha.Substring(0, 4))) Then
                anno = Integer.Parse(Trim(fecha.Substring(0, 4)))
                ' The counts depend on the length. For eight characters both counts are 2; for
                ' seven both are 1; a six-character value gives an empty month, which IsNumeric
                ' rejects.
                If IsNumeric(Trim(fecha.Substring(4, fecha.Length - 6))) Then
                    el_mes = Integer.Parse(Trim(fecha.Substring(4, fecha.Length - 6)))
                    If IsNumeric(Trim(fecha.Substring(6, fecha.Length - 6))) Then
                        dia = Integer.Parse(Trim(fecha.Substring(6, fecha.Length - 6)))
                        ' Integer.Parse drops leading zeros, so a month of 05 becomes 5 before the
                        ' parts are joined for IsDate.
                        fech = anno & "/" & el_mes & "/" & dia
                        If IsDate(fech) Then
                            EsFecha = True
                            Pd_fec_envio = fecha
                        End If

                    End If
                End If

            End If


        End If
        If Not EsFecha Then
            Pd_fec_envio = fecha
            pDESCRIPCION = "Factura = Fecha no Válida"
            ArrErr.Add("DFAC  La Fecha Registrada no Corresponde la Formato AAAAMMDD")
            pOBSERVACIONES = "Factura = La Fecha Registrada no Corresponde la Formato AAAAMMDD"
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(fecha)
        End If
    End Function
    ''' <summary>
    ''' Expects HHMMSS. With six characters each Substring takes two. Hours above 23, minutes or
    ''' seconds above 59 and non-numeric parts give False and are recorded for the field.
    ''' </summary>
    Public Function EsHora(ByVal hora As String, ByVal iCampo As Integer) As Boolean
        EsHora = False 'si no se ha indicao lo contrario, ponemos que no es una hora
        ' Unlike EsFecha there is no Nothing check, so a Nothing value throws at this first
        ' Substring.
        If IsNumeric(Trim(hora.Substring(0, 2))) Then 'si no es un número entonces no es una hora o de hecho 10:a:00
            ' AndAlso keeps Integer.Parse from running on a part that IsNumeric has just rejected.
            If Not Integer.Parse(Trim(hora.Substring(0, 2))) > 23 AndAlso IsNumeric(Trim(hora.Substring(2, hora.Length - 4))) Then
                If Not Integer.Parse(Trim(hora.Substring(2, hora.Length - 4))) > 59 AndAlso IsNumeric(Trim(hora.Substring(4, hora.Length - 4))) Then
                    If Not Integer.Parse(Trim(hora.Substring(4, hora.Length - 4))) > 59 Then
                        EsHora = True
                        Pd_hora_envio = hora
                    End If
                End If
            End If
        End If
        If Not EsHora Then
            Pd_hora_envio = hora
            pDESCRIPCION = "Hora no Válida"
            pOBSERVACIONES = "La Hora Registrada no Corresponde la Formato HHMMSS"
            ArrErr.Add("DFAC  La Hora Registrada no Corresponde la Formato HHMMSS")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(hora)
        End If
    End Function
    ''' <summary>
    ''' Accepts only the exact texts 01 and 02. A padded value such as " 1" or "1 " fails.
    ''' </summary>
    Public Function ValTipoLote(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValTipoLote = False
        If Valor = "01" Or Valor = "02" Then
            ValTipoLote = True
            Pc_nro_tipo_lote = Valor
        Else
            ValTipoLote = False
            Pc_nro_tipo_lote = Valor
            pDESCRIPCION = "Tipo de Lote no Valido"
            pOBSERVACIONES = "Tipo de lote Registrado es diferente a '01','02'"
            ArrErr.Add("DFAC  Tipo de lote Registrado es diferente a '01','02'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' IsNumeric accepts more than bare digits, for example surrounding spaces or a sign. Such
    ''' values pass as lot numbers and are stored exactly as read.
    ''' </summary>
    Public Function ValNumeroLote(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValNumeroLote = False
        If IsNumeric(Valor) Then
            ValNumeroLote = True
            Pc_nro_lote = Valor
        Else
            ValNumeroLote = False
            Pc_nro_lote = Valor
            pDESCRIPCION = "Número de Lote no Valido"
            pOBSERVACIONES = "Número de Lote no corresponde al rango Númerico del [0-9]"
            ArrErr.Add("DFAC  Número de Lote no corresponde al rango Númerico del [0-9]")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Accepts the exact texts LP and 99; anything else is recorded against the field.
    ''' </summary>
    Public Function ValCodFinanciador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValCodFinanciador = False
        If Valor = "LP" Or Valor = "99" Then
            ValCodFinanciador = True
            Pc_nro_entidad_financia = Valor
        Else
            ValCodFinanciador = False
            Pc_nro_entidad_financia = Valor
            pDESCRIPCION = "Codigo Financiador  No Valido"
            pOBSERVACIONES = "Codigo de Financiador es Diferente a 'LP'"
            ArrErr.Add("DFAC  Codigo de Financiador es Diferente a 'LP'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Passes only an 11-character value made entirely of characters that Char.IsNumber accepts.
    ''' Each non-numeric character adds to j, and the length check below adds one more when the
    ''' value is not 11 characters long.
    ''' </summary>
    Public Function ValRucFacturador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim j As Integer = 0
        Dim str As String = ""
        ValRucFacturador = False
        Try
            If Not Valor Is Nothing Or Not Valor = "" Then
                If Len(Valor) = 11 Then
                    ' Char.IsNumber also accepts Unicode number characters beyond 0 to 9.
                    For Each letra As Char In Valor.ToCharArray
                        str = letra
                        If Not Char.IsNumber(str) Then
                            j = j + 1

                        End If
                    Next
                End If
            End If
            ' A blank value or one of any other length is not a RUC either.
            If Len(Valor) <> 11 Then j = j + 1

            If j = 0 Then
                ValRucFacturador = True
                Pc_nro_ruc_presta_servi = Valor
            Else
                ValRucFacturador = False
                Pc_nro_ruc_presta_servi = Valor
                pDESCRIPCION = "Número de Ruc No Valido"
                pOBSERVACIONES = "Nº de Ruc No Valido o el Nº está en blanco"
                ArrErr.Add("DFAC  Nº de Ruc No Valido o el Nº está en blanco")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        Catch ErrAny As Exception
            Throw ErrAny
        End Try

    End Function
    ''' <summary>
    ''' Only the length is checked. Exactly five characters of any kind pass, so a site of five
    ''' spaces is accepted and then passed to bExisteClinica.
    ''' </summary>
    Public Function ValSedeFacturador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValSedeFacturador = False
        If Len(Valor) = 5 Then
            ValSedeFacturador = True
            Pc_nro_sede_presta_servi = Valor
        Else
            ValSedeFacturador = False
            Pc_nro_sede_presta_servi = Valor
            pDESCRIPCION = "Codigo de Sede no Valido"
            pOBSERVACIONES = "Codigo de Sede no Valido"
            ArrErr.Add("DFAC  Codigo de Sede no Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Accepts exactly the two-character codes 01 through 08.
    ''' </summary>
    Public Function ValTipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValTipoDocPago = False
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            ValTipoDocPago = True
            Pc_nro_tip_docpago = Valor
        Else
            ValTipoDocPago = False
            Pc_nro_tip_docpago = Valor
            pDESCRIPCION = "Tipo Documento de Pago no Valido"
            pOBSERVACIONES = "Tipo Documento de pago es diferente a '01','02','03','04','05','06','07','08'"
            ArrErr.Add("DFAC  Tipo Documento de pago es diferente a '01','02','03','04','05','06','07','08'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Counts characters other than digits and '-' in an 11-character value; whatever the length,
    ''' the value must also split at its first '-' into a serie that fits Int16 and a number that
    ''' fits Int32. On success the stored value is normalized; on failure the raw text is kept.
    ''' </summary>
    Public Function ValNumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim i As Integer
        Dim Caracter As String
        ValNumeroDocPago = False
        Dim j As Integer = 0
        ' The character scan runs only for an 11-character value. For other lengths, only the
        ' split below decides.
        If Len(Valor) = 11 Then
            For Each letra As Char In Valor.ToCharArray
                Caracter = letra
                If Caracter <> "-" Then
                    If Not Char.IsNumber(Caracter) Then
                        j = j + 1
                    End If
                End If
            Next
        End If
        ' InStr is 1-based and returns 0 when there is no '-'; the test i < 2 also rejects a value
        ' that starts with '-'. NumberStyles.None allows only digits, so a space, a sign or a
        ' second '-' makes TryParse fail. A serie above 32767 fails the Int16 parse. For
        ' 001-0000123, i is 4, and 001 and 0000123 both parse.
        i = InStr(Valor, "-")
        If i < 2 OrElse Not Int16.TryParse(Mid(Valor, 1, i - 1), Globalization.NumberStyles.None, Nothing, Nothing) OrElse Not Int32.TryParse(Mid(Valor, i + 1), Globalization.NumberStyles.None, Nothing, Nothing) Then j = j + 1

        If j > 0 Then
            ValNumeroDocPago = False
            Pc_nro_doc_pago = Valor
            pDESCRIPCION = "Factura = Número Documento de Pago No Valido"
            pOBSERVACIONES = "Factura = Número Documento de no corresponde al rango Númerico del [0-9] o el cuarto caracter es diferente a [ '-' ]"
            ArrErr.Add("DFAC  Número Documento de no corresponde al rango Númerico del [0-9] o el cuarto caracter es diferente a [ '-' ]")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            ValNumeroDocPago = True
            i = InStr(Valor, "-")
            ' This drops the leading zeros on each side of the first '-', so "001-0000123" becomes
            ' "1-123". This normalized text is what goes into idFactura.
            Dim nSerie As String = Int16.Parse(Mid(Valor, 1, i - 1))
            Dim nNumero As String = Int32.Parse(Mid(Valor, i + 1))
            Pc_nro_doc_pago = nSerie & "-" & nNumero
        End If

    End Function
    ''' <summary>
    ''' Accepts the single letters T and S.
    ''' </summary>
    Public Function ValTipoEntidaFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValTipoEntidaFactura = False
        If Valor = "T" Or Valor = "S" Then
            ValTipoEntidaFactura = True
            Pc_tip_entida_factura = Valor
        Else
            ValTipoEntidaFactura = False
            Pc_tip_entida_factura = Valor
            pDESCRIPCION = "Tipo Entidad no Valido"
            pOBSERVACIONES = "El Tipo de Entidad es Diferente de ['T','S']"
            ArrErr.Add("DFAC  El Tipo de Entidad es Diferente de ['T','S']")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Same AAAAMMDD parsing and error recording as EsFecha, but the value is stored in
    ''' nc_fec_emision.
    ''' </summary>
    Public Function FechaEmision(ByVal fecha As String, ByVal iCampo As Integer) As Boolean
        Dim anno, el_mes, dia As Object
        Dim fech As String
        FechaEmision = False
        If Not fecha Is Nothing Then
            If IsNumeric(Trim(fecha.Substring(0, 4))) Then
                anno = Integer.Parse(Trim(fecha.Substring(0, 4)))
                If IsNumeric(Trim(fecha.Substring(4, fecha.Length - 6))) Then
                    el_mes = Integer.Parse(Trim(fecha.Substring(4, fecha.Length - 6)))
                    If IsNumeric(Trim(fecha.Substring(6, fecha.Length - 6))) Then
                        dia = Integer.Parse(Trim(fecha.Substring(6, fecha.Length - 6)))
                        fech = anno & "/" & el_mes & "/" & dia
                        If IsDate(fech) Then
                            FechaEmision = True
                            nc_fec_emision = fecha
                        End If
                    End If
                End If
            End If
        End If
        If Not FechaEmision Then
            nc_fec_emision = fecha
            pDESCRIPCION = "Fecha de Emisión No Valida"
            pOBSERVACIONES = "La Fecha de Emisión no corresponde al Formato AAAAMMDD"
            ArrErr.Add("DFAC  La Fecha de Emisión no corresponde al Formato AAAAMMDD")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(fecha)
        End If
    End Function
    ''' <summary>
    ''' Accepts 01, 02, 05, 06, 07 and 08; 03 and 04 fail like any other code.
    ''' </summary>
    Public Function ValMecanismoPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValMecanismoPago = False
        If Valor = "01" Or Valor = "02" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            ValMecanismoPago = True
            Pc_nro_mecapago = Valor
        Else
            ValMecanismoPago = False
            Pc_nro_mecapago = Valor
            pDESCRIPCION = "Codigo mecanismo de pago no Valido"
            pOBSERVACIONES = "Codigo Mecanismo de Pago es Diferente de '01','02','05','06','07','08'"
            ArrErr.Add("DFAC  Codigo Mecanismo de Pago es Diferente de '01','02','05','06','07','08'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Passes when every character is a digit or a space. An all-blank count, empty text, or a
    ''' count with spaces between digits all pass. Nothing is parsed into a number; the text is
    ''' stored as read.
    ''' </summary>
    Public Function CantidadPrestaciones(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Caracter As String
        CantidadPrestaciones = False
        Dim j As Integer = 0
        Caracter = ""
        For Each letra As Char In Valor.ToCharArray
            Caracter = letra
            If Caracter <> " " Then
                If Not Char.IsNumber(Caracter) Then
                    j = j + 1

                End If
            End If
        Next
        If j > 0 Then
            CantidadPrestaciones = False
            Pi_cant_servi_presta = Valor
            pDESCRIPCION = "Cantidad de Prestaciones No Valida"
            pOBSERVACIONES = "Cantidad de Prestaciones no corresponde al rango Númerico del [0-9]"
            ArrErr.Add("DFAC  Cantidad de Prestaciones no corresponde al rango Númerico del [0-9]")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            CantidadPrestaciones = True
            Pi_cant_servi_presta = Valor
        End If
    End Function
    ''' <summary>
    ''' For mechanisms "02" and "05" the start date must be a valid AAAAMMDD date. For any other
    ''' mechanism the field must be exactly eight spaces. When EsFecha has already recorded a
    ''' failure, this adds a second entry for the same field. EsFecha stores what it checks as the
    ''' send date, so the send date is put back after it.
    ''' </summary>
    Public Function FechaInicioPeriodo(ByVal Valor As String, ByVal MecaPago As String, ByVal iCampo As Integer) As Boolean
        FechaInicioPeriodo = False
        Dim sFecEnvio As String = Pd_fec_envio
        If MecaPago = "02" Or MecaPago = "05" Then
            If EsFecha(Valor, iCampo) = True Then
                FechaInicioPeriodo = True
                Pc_fec_ini_peri_pacta = Valor
            Else
                FechaInicioPeriodo = False
                Pc_fec_ini_peri_pacta = Valor
                pDESCRIPCION = "Fecha No Valida"
                pOBSERVACIONES = "Fecha de Inicio del Periodo no corresponde al Formato AAAAMMDD"
                ArrErr.Add("DFAC  Fecha de Inicio del Periodo no corresponde al Formato AAAAMMDD")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        Else
            ' Exactly eight spaces. Empty text or a shorter run of spaces fails.
            If Valor = "        " Then
                FechaInicioPeriodo = True
                Pc_fec_ini_peri_pacta = Valor
            Else
                FechaInicioPeriodo = False
                Pc_fec_ini_peri_pacta = Valor
                pDESCRIPCION = "Fecha No Valida"
                pOBSERVACIONES = "Fecha de Inicio del Periodo debe estar en blanco"
                ArrErr.Add("DFAC  Fecha de Inicio del Periodo debe estar en blanco")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        End If
        Pd_fec_envio = sFecEnvio
    End Function
    ''' <summary>
    ''' For mechanisms "02" and "05" the amount may hold only digits, spaces and '.', with '.' third
    ''' from the end and two digits after it. In 14 characters, "       1234.50" passes and "
    ''' 123450" does not. Any other mechanism requires exactly 14 spaces. A value shorter than three
    ''' characters makes Substring throw, and ValidarLineaFactura logs and rethrows it.
    ''' </summary>
    Public Function MontoPrePactado(ByVal MecaPago As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Caracter As String
        Dim sMontoDecimal As String
        Try
            MontoPrePactado = False
            Dim j As Integer = 0
            Caracter = ""
            If MecaPago = "02" Or MecaPago = "05" Then
                ' Spaces may sit anywhere, even between digits, because this scan skips them as
                ' well as '.'. Val later reads " 1 2.50" as 12.5 in the total check.
                For Each letra As Char In Valor.ToCharArray
                    Caracter = letra
                    If Caracter <> "." Then
                        If Caracter <> " " Then
                            If Not Char.IsNumber(Caracter) Then
                                j = j + 1

                            End If
                        End If
                    End If
                Next
                ' Substring counts from 0, so Len - 3 is the third character from the end; for a
                ' 14-character value that is index 11.
                If Valor.Substring(Len(Valor) - 3, 1) <> "." Then
                    j = j + 1
                End If
                sMontoDecimal = Valor.Substring(Len(Valor) - 2, 2)
                For Each letra As Char In sMontoDecimal
                    Caracter = letra
                    If Caracter <> "." Then
                        If Not Char.IsNumber(Caracter) Then
                            j = j + 1
                        End If
                    End If
                Next
                If j > 0 Then
                    MontoPrePactado = False
                    Pf_monto_prepactado = Valor
                    pDESCRIPCION = "Monto Pre Pactado No Valido"
                    pOBSERVACIONES = "Monto Prepactado no corresponde al Rango Númerico [0-9]"
                    ArrErr.Add("DFAC  Monto Prepactado no corresponde al Rango Númerico [0-9]")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                Else
                    MontoPrePactado = True
                    Pf_monto_prepactado = Valor
                End If
            Else
                ' Exactly fourteen spaces are required. Anything else, a zero amount such as 0.00
                ' included, fails for these mechanisms.
                If Valor = "              " Then
                    MontoPrePactado = True
                    Pf_monto_prepactado = Valor
                Else
                    MontoPrePactado = False
                    Pf_monto_prepactado = Valor
                    pDESCRIPCION = "Monto Pre Pactado No Valido"
                    pOBSERVACIONES = "Monto Prepactado debe estar en blanco"
                    ArrErr.Add("DFAC  Monto Prepactado debe estar en blanco")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Accepts the exact codes 01 and 02.
    ''' </summary>
    Public Function TipoMoneda(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        TipoMoneda = False
        If Valor = "01" Or Valor = "02" Then
            TipoMoneda = True
            Pc_nro_tipomoneda = Valor
        Else
            TipoMoneda = False
            Pc_nro_tipomoneda = Valor
            pDESCRIPCION = "Tipo Moneda No Valido"
            pOBSERVACIONES = "Tipo de moneda es Diferente de '01','02'"
            ArrErr.Add("DFAC  Tipo de moneda es Diferente de '01','02'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Applies the same format rules as the 02 and 05 branch of MontoPrePactado, but for every
    ''' mechanism. A blank net amount therefore fails, because its third character from the end is a
    ''' space. A value shorter than three characters makes Substring throw.
    ''' </summary>
    Public Function ValMontoNeto(ByVal MecaPago As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Caracter As String
        Dim sMontoDecimal As String
        Try
            ValMontoNeto = False
            Dim j As Integer = 0
            Caracter = ""
            For Each letra As Char In Valor.ToCharArray
                Caracter = letra
                If Caracter <> "." Then
                    If Caracter <> " " Then
                        If Not Char.IsNumber(Caracter) Then
                            j = j + 1

                        End If
                    End If
                End If
            Next
            If Valor.Substring(Len(Valor) - 3, 1) <> "." Then
                j = j + 1
            End If
            sMontoDecimal = Valor.Substring(Len(Valor) - 2, 2)
            For Each letra As Char In sMontoDecimal
                Caracter = letra
                If Caracter <> "." Then
                    If Not Char.IsNumber(Caracter) Then
                        j = j + 1
                    End If
                End If
            Next
            If j > 0 Then
                ValMontoNeto = False
                Pf_monto_neto = Valor
                pDESCRIPCION = "Monto Neto  No Valido"
                pOBSERVACIONES = "El Monto neto no corresponde al rango Númerico [0-9]"
                ArrErr.Add("DFAC  El Monto neto no corresponde al rango Númerico [0-9]")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                If MecaPago <> "07" Then
                    ValMontoNeto = True
                    Pf_monto_neto = Valor
                Else
                    ValMontoNeto = True
                    Pf_monto_neto = Valor
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' When the reference type is E, the text is not examined and the stored IGV becomes 0.00.
    ''' MontoTotalFactura still receives the raw IGV text from ValidarLineaFactura. Any other type
    ''' gets the same digit, space and decimal-point rules as the other amounts.
    ''' </summary>
    Public Function ValMontoIgv(ByVal DocuRefe As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Caracter As String
        Dim sMontoDecimal As String

        Try
            ValMontoIgv = False
            Dim j As Integer = 0
            Caracter = ""
            If DocuRefe <> "E" Then
                For Each letra As Char In Valor.ToCharArray
                    Caracter = letra
                    If Caracter <> "." Then
                        If Caracter <> " " Then
                            If Not Char.IsNumber(Caracter) Then
                                j = j + 1

                            End If
                        End If
                    End If
                Next
                If Valor.Substring(Len(Valor) - 3, 1) <> "." Then
                    j = j + 1
                End If
                sMontoDecimal = Valor.Substring(Len(Valor) - 2, 2)
                For Each letra As Char In sMontoDecimal
                    Caracter = letra
                    If Caracter <> "." Then
                        If Not Char.IsNumber(Caracter) Then
                            j = j + 1
                        End If
                    End If
                Next
                If j > 0 Then
                    ValMontoIgv = False
                    Pf_igv_monto = Valor
                    pDESCRIPCION = "Monto Igv  No Valido"
                    pOBSERVACIONES = "El Monto IGV no corresponde al rango Númerico [0-9]"
                    ArrErr.Add("DFAC  El Monto IGV no corresponde al rango Númerico [0-9]")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                Else
                    ValMontoIgv = True
                    Pf_igv_monto = Valor
                End If
            Else
                If DocuRefe = "E" Then
                    ValMontoIgv = True
                    Pf_igv_monto = "0.00"
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks the total's format first and its value only if the format passes. For mechanisms 02
    ''' and 05 the total must equal prepaid plus IGV; for the others, net plus IGV. A mismatch
    ''' records three entries, one each for the two summands' fields and for the total's field, each
    ''' carrying that field's text. Contador still counts the mismatch as one failure.
    ''' </summary>
    Public Function MontoTotalFactura(ByVal MecaPago As String, ByVal MPrepactado As String, ByVal iCampoMontoPrepactado As Integer, ByVal MIgv As String, ByVal iCampoIGV As Integer, ByVal MontoNeto As String, ByVal iCampoMontoNeto As Integer, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Caracter As String
        Dim sMontoDecimal As String
        Try
            MontoTotalFactura = False
            Dim j As Integer = 0
            Caracter = ""

            For Each letra As Char In Valor.ToCharArray
                Caracter = letra
                If Caracter <> "." Then
                    If Caracter <> " " Then
                        If Not Char.IsNumber(Caracter) Then
                            j = j + 1

                        End If
                    End If
                End If
            Next
            If Valor.Substring(Len(Valor) - 3, 1) <> "." Then
                j = j + 1
            End If
            sMontoDecimal = Valor.Substring(Len(Valor) - 2, 2)
            For Each letra As Char In sMontoDecimal
                Caracter = letra
                If Caracter <> "." Then
                    If Not Char.IsNumber(Caracter) Then
                        j = j + 1
                    End If
                End If
            Next
            If j > 0 Then
                MontoTotalFactura = False
                Pf_monto_total = Valor
                pDESCRIPCION = "Monto Total No Valido"
                pOBSERVACIONES = "El Monto Total no corresponde al rango Númerico [0-9]"
                ArrErr.Add("DFAC  El Monto Total no corresponde al rango Númerico [0-9]")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                If MecaPago = "02" Or MecaPago = "05" Then
                    ' Val reads a blank or malformed amount, already reported by its own check, as
                    ' 0. The sum is rounded to two places before it is compared, as below.
                    Dim MPREIGV As Double = Val(MPrepactado) + Val(MIgv)
                    ' CDbl parses the text with the current culture. With a prepaid amount of
                    ' 1000.00 and an IGV of 180.00, the rounded sum 1180 equals a total of
                    ' 1180.00.
                    If Math.Round(MPREIGV, 2) = CDbl(Valor) Then
                        MontoTotalFactura = True
                        Pf_monto_total = Valor
                    Else
                        MontoTotalFactura = False
                        Pf_monto_total = Valor
                        pDESCRIPCION = "Monto Total No Valido"
                        pOBSERVACIONES = "El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto"
                        ArrErr.Add("DFAC  El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto (a)")
                        ArrErrCampo.Add(iCampoMontoPrepactado)
                        ArrErrDato.Add(MPrepactado)
                        ArrErr.Add("DFAC  El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto (a)")
                        ArrErrCampo.Add(iCampoIGV)
                        ArrErrDato.Add(MIgv)
                        ArrErr.Add("DFAC  El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto (a)")
                        ArrErrCampo.Add(iCampo)
                        ArrErrDato.Add(Valor)
                    End If
                Else
                    ' Val ignores spaces, so trimming only affects the formatted comparison. With
                    ' a net amount of 100.00 and an IGV of 18.00 the sum is 118.
                    Dim MNETOIGV As Double = Val(MontoNeto.Trim()) + Val(MIgv.Trim())
                    ' The format #0.00 always writes two decimals, so a sum of 118 becomes 118.00
                    ' and matches a trimmed total of 118.00 text for text.
                    If Format(Math.Round(MNETOIGV, 2), "#0.00") = Valor.Trim() Then
                        MontoTotalFactura = True
                        Pf_monto_total = Valor
                    Else
                        ' This second comparison is numeric and unrounded. It accepts a total
                        ' whose text differs from the formatted sum but whose value is equal, such
                        ' as 0118.00 against a sum of 118.
                        If MNETOIGV = CDbl(Valor.Trim()) Then
                            MontoTotalFactura = True
                            Pf_monto_total = Valor
                        Else
                            MontoTotalFactura = False
                            Pf_monto_total = Valor
                            pDESCRIPCION = "Monto Total No Valido"
                            pOBSERVACIONES = "El Monto Total no es igual a la sumatoria del Monto Neto mas el IGV del Monto Neto"
                            ArrErr.Add("DFAC  El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto (a)")
                            ArrErrCampo.Add(iCampoMontoNeto)
                            ArrErrDato.Add(MontoNeto)
                            ArrErr.Add("DFAC  El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto (a)")
                            ArrErrCampo.Add(iCampoIGV)
                            ArrErrDato.Add(MIgv)
                            ArrErr.Add("DFAC  El Monto Total no es igual a la sumatoria del Monto Neto mas el IGV del Monto Neto (b)")
                            ArrErrCampo.Add(iCampo)
                            ArrErrDato.Add(Valor)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Accepts one of the single letters F, N, C, D, R, P, E and O; the accepted letter then drives
    ''' the check of field 21.
    ''' </summary>
    Public Function ValTipoDocFacturadorReferencia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValTipoDocFacturadorReferencia = False
        If Valor = "F" Or Valor = "N" Or Valor = "C" Or Valor = "D" Or Valor = "R" Or Valor = "P" Or Valor = "E" Or Valor = "O" Then 'Tipo del Documento del prestador que generó la factura actual
            ValTipoDocFacturadorReferencia = True
            Pc_nro_tipdoc_ref = Valor
        Else
            ValTipoDocFacturadorReferencia = False
            Pc_nro_tipdoc_ref = Valor
            pDESCRIPCION = "Documento de Referencia no Valido"
            pOBSERVACIONES = "Documento de Referencia Diferente a ['F','N','C','D','R','P','E','O']"
            ArrErr.Add("DFAC  Documento de Referencia Diferente a ['F','N','C','D','R','P','E','O']")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' For types F, C, D, R, P, E and O, the number may hold digits, spaces and '-', and its fourth
    ''' character must be '-'. So 001-0000123 passes and 0010-000123 fails, and a value shorter than
    ''' four characters throws at Substring. For N the value must be exactly eleven spaces. Any
    ''' other type fails this field as well.
    ''' </summary>
    Public Function ValNumeroPagoReferencia(ByVal TipoDocRefe As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Caracter As String
        Dim j As Integer = 0
        ValNumeroPagoReferencia = False
        If TipoDocRefe = "F" Or TipoDocRefe = "C" Or TipoDocRefe = "D" Or TipoDocRefe = "R" Or TipoDocRefe = "P" Or TipoDocRefe = "E" Or TipoDocRefe = "O" Then
            For Each letra As Char In Valor.ToCharArray
                Caracter = letra
                If Caracter <> "-" Then
                    If Caracter <> " " Then
                        If Not Char.IsNumber(Caracter) Then
                            j = j + 1
                        End If
                    End If
                End If
            Next
            If Valor.Substring(3, 1) <> "-" Then
                j = j + 1
            End If
            If j > 0 Then
                ValNumeroPagoReferencia = False
                Pc_nro_docref = Valor
                pDESCRIPCION = "Nº Documento Referencia No valido"
                pOBSERVACIONES = "Nº Documento Referencia no corresponde al rango númerico [0-9]"
                ArrErr.Add("DFAC  Nº Documento Referencia no corresponde al rango númerico [0-9]")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                ValNumeroPagoReferencia = True
                Pc_nro_docref = Valor
            End If
        ElseIf TipoDocRefe = "N" Then

            If Valor = "           " Then
                ValNumeroPagoReferencia = True
                Pc_nro_docref = Valor
            Else
                ValNumeroPagoReferencia = False
                Pc_nro_docref = Valor
                pDESCRIPCION = "Nº Documento Referencia No valido"
                pOBSERVACIONES = "Nº Documento Referencia debe ser Nulo o Vacio"
                ArrErr.Add("DFAC  Nº Documento Referencia debe ser Nulo o Vacio")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        Else
            ValNumeroPagoReferencia = False
            Pc_nro_docref = Valor
            pDESCRIPCION = "Nº Documento Referencia No valido"
            pOBSERVACIONES = "Nº Documento Referencia debe ser Nulo o Vacio"
            ArrErr.Add("DFAC  Nº Documento Referencia debe ser Nulo o Vacio")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Accepts the single letters S and N.
    ''' </summary>
    Public Function ValIndicadorGlobalDocFacturador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ValIndicadorGlobalDocFacturador = False
        If Valor = "S" Or Valor = "N" Then 'Indicador de que la factura incluye todos los documentos del prestador para la eps, salvo el ultimo 
            ValIndicadorGlobalDocFacturador = True
            Pc_ind_glob_docfac = Valor
        Else
            ValIndicadorGlobalDocFacturador = False
            Pc_ind_glob_docfac = Valor
            pDESCRIPCION = "Indicador Global No Valido"
            pOBSERVACIONES = "Indicador Global es diferente a 'S','N'"
            ArrErr.Add("DFAC  Indicador Global es diferente a 'S','N'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Builds year, month, day, hour, minute and second into one text and stores it in
    ''' Pc_fec_recep_transa. The result is 14 characters for a four-digit year, and a year below
    ''' 1000 gives a shorter text and the failure branch.
    ''' </summary>
    Public Function FechaRecepcionTransaccion(ByVal fecha As Date) As Boolean
        Try
            Dim sValor As String
            Dim dYear As String
            Dim dMonth As String
            Dim dDay As String
            Dim dHour As String
            Dim dMinutes As String
            Dim dSeconds As String
            FechaRecepcionTransaccion = False
            ' The parts come back as numbers and become unpadded text on assignment. The checks
            ' below add a leading zero to single digits, so month 3 becomes 03 and second 7
            ' becomes 07.
            dYear = Year(fecha)
            dMonth = fecha.Month
            dDay = fecha.Day
            dHour = fecha.Hour
            dMinutes = fecha.Minute
            dSeconds = fecha.Second
            If dMonth.Length = 1 Then
                dMonth = "0" & dMonth
            End If
            If dDay.Length = 1 Then
                dDay = "0" & dDay
            End If
            If dHour.Length = 1 Then
                dHour = "0" & dHour
            End If
            If dMinutes.Length = 1 Then
                dMinutes = "0" & dMinutes
            End If
            If dSeconds.Length = 1 Then
                dSeconds = "0" & dSeconds
            End If

            sValor = dYear & dMonth & dDay & dHour & dMinutes & dSeconds
            If Len(sValor) = 14 Then
                FechaRecepcionTransaccion = True
                Pc_fec_recep_transa = sValor
            Else
                FechaRecepcionTransaccion = False
                Pc_fec_recep_transa = sValor
                pDESCRIPCION = "Fecha de Transacción No Valida"
                pOBSERVACIONES = "Fecha de Transacción No Valida"
                ' Only ArrErr receives an entry here; ArrErrCampo and ArrErrDato are left as they
                ' are.
                ArrErr.Add("DFAC  Fecha de Transacción No Valida")
            End If
        Catch excError As Exception
            Dim strr As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\ValidarFactura.txt", True)
            strr.WriteLine("FechaRecepcionTransaccion - Error: " & excError.Message)
            strr.Close()
            strr = Nothing
            Throw excError
        End Try
    End Function
    ''' <summary>
    ''' Same formatting and length check as FechaRecepcionTransaccion, stored in Pd_fec_recep_doc.
    ''' On failure the property receives the error text instead of a date.
    ''' </summary>
    Public Function FechaRecepcionDocumento(ByVal fecha As Date) As Boolean
        Try
            Dim sValor As String
            Dim dYear As String
            Dim dMonth As String
            Dim dDay As String
            Dim dHour As String
            Dim dMinutes As String
            Dim dSeconds As String
            FechaRecepcionDocumento = False
            dYear = Year(fecha)
            dMonth = fecha.Month
            dDay = fecha.Day
            dHour = fecha.Hour
            dMinutes = fecha.Minute
            dSeconds = fecha.Second
            If dMonth.Length = 1 Then
                dMonth = "0" & dMonth
            End If
            If dDay.Length = 1 Then
                dDay = "0" & dDay
            End If
            If dHour.Length = 1 Then
                dHour = "0" & dHour
            End If
            If dMinutes.Length = 1 Then
                dMinutes = "0" & dMinutes
            End If
            If dSeconds.Length = 1 Then
                dSeconds = "0" & dSeconds
            End If
            sValor = dYear & dMonth & dDay & dHour & dMinutes & dSeconds
            If Len(sValor) = 14 Then
                FechaRecepcionDocumento = True
                Pd_fec_recep_doc = sValor
            Else
                FechaRecepcionDocumento = False
                Pd_fec_recep_doc = "Fecha de Recpcion No Valida"
                pDESCRIPCION = "Fecha de Recpcion No Valida"
                pOBSERVACIONES = "Fecha de Recpcion No Valida"
                ArrErr.Add("DFAC  Fecha de Recpcion No Valida")
            End If
        Catch excError As Exception
            Dim strr As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\ValidarFactura.txt", True)
            strr.WriteLine("FechaRecepcionDocumento - Error: " & excError.Message)
            strr.Close()
            strr = Nothing
            Throw excError
        End Try
    End Function
    ''' <summary>
    ''' Sets the SEPS code from the payment modality text. Credito and Reembolso each give a fixed
    ''' code and return True. Any other text returns False and leaves the property unchanged.
    ''' </summary>
    Public Function CodigoSeps(ByVal ModalidaPago As String, ByVal Valor As String) As Boolean
        CodigoSeps = False
        If ModalidaPago = "Credito" Then
            CodigoSeps = True
            Pc_cod_seps_enti_prestaservi = "XX-XXXX-C"
        ElseIf ModalidaPago = "Reembolso" Then
            CodigoSeps = True
            Pc_cod_seps_enti_prestaservi = "99-9999-9"
        End If


    End Function
    ''' <summary>
    ''' Empty text or Nothing, which the = operator treats as equal to empty text, clears the
    ''' receipt number. Any other value sets it to 837. Both paths return True.
    ''' </summary>
    Public Function NumeroRecepcionEPS(ByVal Valor As String) As Boolean
        NumeroRecepcionEPS = False
        If IsDBNull(Valor) = True Or Valor = "" Then
            NumeroRecepcionEPS = True
            Pc_nro_recep_eps = ""
        Else
            NumeroRecepcionEPS = True
            Pc_nro_recep_eps = "837"
        End If
    End Function

    ''' <summary>
    ''' Asks oLiq whether the RUC and site pair exists and returns that answer. On False, it records
    ''' a message that puts both values between bars, showing where each begins and ends, spaces
    ''' included. The error is recorded against field 6, with the RUC as the data.
    ''' </summary>
    Public Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)
        If Not bExisteClinica Then
            pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("DFAC  La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
            ArrErrCampo.Add(6)
            ArrErrDato.Add(cRuc)
        End If
    End Function
End Class
