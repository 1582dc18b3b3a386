''' <summary>
''' Validates the fixed-width lines of the DATE trama (detalle de atención: one line per care event
''' of an invoice). Valid lines go into TDetalleFactura and failures into TError. Both tables live
''' for the whole instance and grow with every file validated through it, as in the other tramas.
''' Every message written into ArrErr starts with "DATE ", the prefix ListaDetalleFactura uses to
''' pick this trama's corrections out of tDatosCorregidos.
'''
''' Line layout, 1-based columns. The authorization number (field 11) is 8 characters, or 9 when the
''' clinic works with the 9-digit trama (b_clinica_trabaja_con_trama_9); every later field then
''' starts one column further right. Dates are yyyyMMdd, the hour HHmmss, amounts 14 characters
''' with '.' third from the end (for example "       1234.50").
'''   Nº  Campo                              Ancho  8 dígitos  9 dígitos
'''    1  C_NRO_RUC_PRESTA_SERVI                11      1-11       1-11
'''    2  C_NRO_SEDE_PRESTA_SERVI                5     12-16      12-16
'''    3  C_NRO_TIP_DOCPAGO                      2     17-18      17-18
'''    4  C_NRO_DOC_PAGO                        11     19-29      19-29
'''    5  I_NRO_CORRELA_PRESTA                   5     30-34      30-34
'''    6  C_COD_ENTI_VINCU                       2     35-36      35-36
'''    7  C_COD_SEGURO_PACI                     20     37-56      37-56
'''    8  C_NRO_TIP_AFILIA                       2     57-58      57-58
'''    9  C_NRO_HISTO_CLINI                     10     59-68      59-68
'''   10  C_COD_DOC_AUTORI_PRESTA                2     69-70      69-70
'''   11  C_NRO_DOC_AUTORI_PRESTA              8/9     71-78      71-79
'''   12  C_COD_DOC_AUTORIPRESTA_SEGUN           2     79-80      80-81
'''   13  C_NRO_DOC_AUTORIPRESTA_SEGUN           9     81-89      82-90
'''   14  C_NRO_AUTOGENERA_AUTORI               15     90-104     91-105
'''   15  C_CODTIP_SERV_PRESTA                   2    105-106    106-107
'''   16  C_CODTIP_ORI_SERV_PRESTA               2    107-108    108-109
'''   17  C_NRO_CLASI_PRESTA                     2    109-110    110-111
'''   18  C_CODTIP_COBERTURA                     2    111-112    112-113
'''   19  C_COD_COBERTURA                        3    113-115    114-116
'''   20  C_FEC_INI_PRESTA                       8    116-123    117-124
'''   21  C_HORA_INI_PRESTA                      6    124-129    125-130
'''   22  C_COD_RESP_PRESTA                      2    130-131    131-132
'''   23  C_NRO_RESP_PRESTA                      6    132-137    133-138
'''   24  C_COD_ESPECIALIDAD                     3    138-140    139-141
'''   25  C_NRO_RUC_ENTI_REFE                   11    141-151    142-152
'''   26  C_FEC_TRANSFERENCIA                    8    152-159    153-160
'''   27  C_CODTIP_HOSPI                         2    160-161    161-162
'''   28  C_FEC_ING_HOSPI                        8    162-169    163-170
'''   29  C_FEC_EGRE_HOSPI                       8    170-177    171-178
'''   30  C_CODTIP_EGRE_HOSPI                    2    178-179    179-180
'''   31  I_NRO_DIAS_ESTANCIA                    5    180-184    181-185
'''   32  F_PAGO_FIJO                           14    185-198    186-199
'''   33  F_PAGO_VARIABLE                       14    199-212    200-213
'''   34  F_MONTOS_CUBIERTOS                    14    213-226    214-227
'''   35  C_NRO_RUC_PROVE                       11    227-237    228-238
'''   36  C_NRO_SEDE_PROVE                       5    238-242    239-243
'''   37  C_COD_PRESTA_ORIGEN                    2    243-244    244-245
'''   38  C_NRO_RUC_ORIGEN_PRESTA               11    245-255    246-256
'''   39  C_COD_SEDE_ORIGEN_PRESTA               5    256-260    257-261
'''   40  F_MONTO_PRE_PACTADO                   14    261-274    262-275
'''   41  C_APATERNO_PACI                       20    275-294    276-295
'''   42  C_AMATERNO_PACI                       20    295-314    296-315
'''   43  C_NOMBRES_PACI                        30    315-344    316-345
'''   44  C_NRO_ESTA_PACI                        2    345-346    346-347
'''   45  C_FEC_NACI_PACI                        8    347-354    348-355
'''   46  C_NRO_SEXO                             1    355        356
'''   47  C_COD_FILIACION                        2    356-357    357-358
'''   48  C_NRO_RECEPCION                       14    358-371    359-372
''' The field number is the iCampo of the error rows and of the corrections. Fields 1 to 5, 10, 20
''' and 22 are required; 11 too unless field 10 is "99", 23 unless field 22 is "NA", and 13 when
''' field 12 is "01" to "06". The other dates, the hour, the stay, the amounts and the other RUCs
''' and sedes must be well formed when given, and blank ones pass. Fields 6 to 9, 14 to 19, 24, 27,
''' 30, 37, 41 to 44 and 46 to 48 are stored as read, without a check.
''' </summary>
Public Class ValidarDetalleFactura
    ''' <summary>
    ''' The four lists grow together through AgregaError, so index i names the same error in all of
    ''' them. They are cleared after the error rows of a line are written.
    ''' </summary>
    Private ArrErr As New ArrayList
    Private ArrErrCampo As New ArrayList
    Private ArrErrDato As New ArrayList
    Private ArrErrDescripcion As New ArrayList
    ''' <summary>
    ''' Used only by bExisteClinica, to look the clinic up by RUC and sede.
    ''' </summary>
    Private oLiq As New Liquidaciones

    'Campos de la línea que se está validando
    Private nc_nro_ruc_presta_servi As String
    Private nc_nro_sede_presta_servi As String
    Private nc_nro_tip_docpago As String
    Private nc_nro_doc_pago As String
    Private ni_nro_correla_presta As String
    Private nc_cod_doc_autori_presta As String
    Private nc_nro_doc_autori_presta As String
    Private nc_cod_doc_autoripresta_segun As String
    Private nc_nro_doc_autoripresta_segun As String
    Private nc_fec_ini_presta As String
    Private nc_hora_ini_presta As String
    Private nc_cod_resp_presta As String
    Private nc_nro_resp_presta As String
    Private nc_nro_ruc_enti_refe As String
    Private nc_fec_transferencia As String
    Private nc_fec_ing_hospi As String
    Private nc_fec_egre_hospi As String
    Private ni_nro_dias_estancia As String
    Private nf_pago_fijo As String
    Private nf_pago_variable As String
    Private nf_montos_cubiertos As String
    Private nc_nro_ruc_prove As String
    Private nc_nro_sede_prove As String
    Private nc_nro_ruc_origen_presta As String
    Private nc_cod_sede_origen_presta As String
    Private nf_monto_pre_pactado As String
    Private nc_fec_naci_paci As String

    Private nValidaDetalleFactura As Integer

    ''' <summary>
    ''' Neither table is cleared here. TError gets its columns with its first row. TDetalleFactura
    ''' gets them when ListaDetalleFactura first runs, even for an empty file, because Inserta and
    ''' ValidaInserta sort it by C_NRO_TIP_DOCPAGO when the trama had no errors, and a table
    ''' without that column throws there.
    ''' </summary>
    Private TDetalleFactura As New DataTable
    Private TError As New DataTable

    ''' <summary>
    ''' 1 when every line of the last file passed (or the file was empty), 0 otherwise. The callers
    ''' also set it to 0 when their own authorization check fails.
    ''' </summary>
    Public Property PValidaDetalleFactura() As Integer
        Get
            Return nValidaDetalleFactura
        End Get
        Set(ByVal Value As Integer)
            nValidaDetalleFactura = Value
        End Set
    End Property

#Region "Validaciones"
    ''' <summary>
    ''' Queues one error of the current line: its description, its message (prefixed "DATE "), the
    ''' field number and the value that was checked.
    ''' </summary>
    Private Sub AgregaError(ByVal sDescripcion As String, ByVal sObservacion As String, ByVal iCampo As Integer, ByVal sDato As String)
        ArrErrDescripcion.Add("Detalle Factura = " & sDescripcion)
        ArrErr.Add("DATE  " & sObservacion)
        ArrErrCampo.Add(iCampo)
        ArrErrDato.Add(sDato)
    End Sub
    ''' <summary>
    ''' True when the value is not empty and every character is one of 0 to 9.
    ''' </summary>
    Private Function SoloDigitos(ByVal Valor As String) As Boolean
        If Len(Valor) = 0 Then Return False
        For Each Caracter As Char In Valor.ToCharArray
            If Caracter < "0"c Or Caracter > "9"c Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' An eight-digit yyyyMMdd value that is a real calendar date: "20240230" fails.
    ''' </summary>
    Private Function EsFecha(ByVal Valor As String) As Boolean
        Dim dFecha As Date
        If Len(Valor) <> 8 Or Not SoloDigitos(Valor) Then Return False
        Return Date.TryParseExact(Valor, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dFecha)
    End Function
    ''' <summary>
    ''' The amount format of the DFAR and DSER tramas: digits, '.' third from the end and two digits
    ''' after it, with leading or trailing spaces allowed ("       1234.50"). Such a value is what
    ''' Inserta hands to Double.Parse.
    ''' </summary>
    Private Function EsMonto(ByVal Valor As String) As Boolean
        Dim sMonto As String = Trim(Valor)
        If Len(sMonto) < 4 Then Return False
        If Mid(sMonto, Len(sMonto) - 2, 1) <> "." Then Return False
        Return SoloDigitos(Left(sMonto, Len(sMonto) - 3)) And SoloDigitos(Right(sMonto, 2))
    End Function

    Private Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        'Debe tener exactamente 11 caracteres numéricos
        nc_nro_ruc_presta_servi = Valor
        If Len(Valor) = 11 And SoloDigitos(Valor) Then Return True
        AgregaError("Número de Ruc No Valido", "Nº de Ruc No Valido: el valor consignado no pertenece al rango numerico [0-9] o su longitud es diferente de 11 caracteres", iCampo, Valor)
        Return False
    End Function
    Private Function SedeFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        'Debe tener exactamente 5 caracteres numéricos
        nc_nro_sede_presta_servi = Valor
        If Len(Valor) = 5 And SoloDigitos(Valor) Then Return True
        AgregaError("Sede del Facturador no Valido", "Sede del Facturador no Valido: el valor consignado no pertenece al rango numerico [0-9] o su longitud es diferente de 5 caracteres", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' Looks the clinic up with the RUC and sede after their corrections. A missing clinic is
    ''' recorded under field 1 with the RUC as its data, as in Diagnosticos.
    ''' </summary>
    Private Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)
        If Not bExisteClinica Then
            AgregaError("La Clínica no esta registrada en la Base de Datos", "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|", 1, cRuc)
        End If
    End Function
    Private Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_tip_docpago = Valor
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then Return True
        AgregaError("Tipo Documento de Pago no Valido", "Tipo Documento de pago es diferente a '01','02','03','04','05','06','07','08'", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' 11 characters, serie and número of digits joined by one '-'. On success the value is stored
    ''' without leading zeros, as ValidarFactura stores it ("001-0000123" becomes "1-123"), so the
    ''' idFactura of the detail rows matches the invoice's. The serie must fit Int16 and the número
    ''' Int32.
    ''' </summary>
    Private Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iGuion As Integer = InStr(Valor, "-")
        Dim nSerie As Short
        Dim nNumero As Integer
        nc_nro_doc_pago = Valor
        If Len(Valor) = 11 And iGuion > 1 Then
            If SoloDigitos(Mid(Valor, 1, iGuion - 1)) And SoloDigitos(Mid(Valor, iGuion + 1)) Then
                If Short.TryParse(Mid(Valor, 1, iGuion - 1), nSerie) And Integer.TryParse(Mid(Valor, iGuion + 1), nNumero) Then
                    nc_nro_doc_pago = CStr(nSerie) & "-" & CStr(nNumero)
                    Return True
                End If
            End If
        End If
        AgregaError("Número Documento de Pago No Valido", "Número Documento de Pago no corresponde al formato serie-número [0-9] de 11 caracteres separados por '-'", iCampo, Valor)
        Return False
    End Function
    Private Function CorrelativoPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ni_nro_correla_presta = Valor
        If SoloDigitos(Valor) Then Return True
        AgregaError("Número Correlativo de Prestación no Valido", "Número Correlativo de Prestación no corresponde al rango numerico [0-9] o esta en blanco", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' Types "01" to "06" and "99", the set of ProcedimientosServicios.
    ''' </summary>
    Private Function TipoDocumentoAutorizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_cod_doc_autori_presta = Valor
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "99" Then Return True
        AgregaError("Documento de Autorización No Valido", "Tipo de Documento de Autorización es diferente a ['01','02','03','04','05','06','99']", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' Required for types "01" to "06". Type "99" (no authorization document) takes any value,
    ''' blank included; Inserta and ValidaInserta treat "99" with a blank number as having no
    ''' authorization to look up.
    ''' </summary>
    Private Function NumeroDocumentoAutorizacion(ByVal Documento As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_doc_autori_presta = Valor
        If Documento = "99" Or Trim(Valor) <> "" Then Return True
        AgregaError("Número Documento de Autorización No Valido", "Número de Documento de Autorización esta en blanco", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' The second authorization is optional: a blank type passes, any other must be in the set of
    ''' field 10.
    ''' </summary>
    Private Function TipoDocumentoAutorizacionSegunda(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_cod_doc_autoripresta_segun = Valor
        If Trim(Valor) = "" Or Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "99" Then Return True
        AgregaError("Segundo Documento de Autorización No Valido", "Tipo del Segundo Documento de Autorización es diferente a ['01','02','03','04','05','06','99']", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' Required only when the second type is one of "01" to "06".
    ''' </summary>
    Private Function NumeroDocumentoAutorizacionSegunda(ByVal Documento As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_doc_autoripresta_segun = Valor
        If Trim(Documento) = "" Or Documento = "99" Or Trim(Valor) <> "" Then Return True
        AgregaError("Número del Segundo Documento de Autorización No Valido", "Número del Segundo Documento de Autorización esta en blanco", iCampo, Valor)
        Return False
    End Function
    Private Function FechaInicioPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_fec_ini_presta = Valor
        If EsFecha(Valor) Then Return True
        AgregaError("Fecha de Inicio de la Prestación No Valida", "La Fecha de Inicio de la Prestación no corresponde al Formato AAAAMMDD o no es una fecha valida", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' HHmmss, hours up to 23 and minutes and seconds up to 59. Blank passes.
    ''' </summary>
    Private Function HoraInicioPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_hora_ini_presta = Valor
        If Trim(Valor) = "" Then Return True
        If Len(Valor) = 6 And SoloDigitos(Valor) Then
            If CInt(Mid(Valor, 1, 2)) <= 23 And CInt(Mid(Valor, 3, 2)) <= 59 And CInt(Mid(Valor, 5, 2)) <= 59 Then Return True
        End If
        AgregaError("Hora de Inicio de la Prestación No Valida", "La Hora de Inicio de la Prestación no corresponde al Formato HHMMSS", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' The responsible professional types of ProcedimientosServicios.
    ''' </summary>
    Private Function TipoProfesionalResponsable(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_cod_resp_presta = Valor
        If Valor = "CM" Or Valor = "CO" Or Valor = "CB" Or Valor = "CP" Or Valor = "TM" Or Valor = "CE" Or Valor = "CN" Or Valor = "OT" Or Valor = "NA" Then Return True
        AgregaError("Tipo Profesional Responsable No Valido", "Tipo de Profesional Responsable es diferente a ['CM','CO','CB','CP','TM','CE','CN','OT','NA']", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' Required unless the professional type is "NA" (no aplica).
    ''' </summary>
    Private Function NumeroProfesionalResponsable(ByVal TipoProfe As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_resp_presta = Valor
        If TipoProfe = "NA" Or Trim(Valor) <> "" Then Return True
        AgregaError("Número Profesional Responsable no Valido", "Número de Profesional Responsable esta en blanco", iCampo, Valor)
        Return False
    End Function
    Private Function RucEntidadReferencia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_ruc_enti_refe = Valor
        If Trim(Valor) = "" Or (Len(Valor) = 11 And SoloDigitos(Valor)) Then Return True
        AgregaError("Ruc de la Entidad de Referencia No Valido", "Ruc de la Entidad de Referencia no pertenece al rango numerico [0-9] o su longitud es diferente de 11 caracteres", iCampo, Valor)
        Return False
    End Function
    Private Function FechaTransferencia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_fec_transferencia = Valor
        If Trim(Valor) = "" Or EsFecha(Valor) Then Return True
        AgregaError("Fecha de Transferencia No Valida", "La Fecha de Transferencia no corresponde al Formato AAAAMMDD o no es una fecha valida", iCampo, Valor)
        Return False
    End Function
    Private Function FechaIngresoHospitalizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_fec_ing_hospi = Valor
        If Trim(Valor) = "" Or EsFecha(Valor) Then Return True
        AgregaError("Fecha de Ingreso de Hospitalización No Valida", "La Fecha de Ingreso de Hospitalización no corresponde al Formato AAAAMMDD o no es una fecha valida", iCampo, Valor)
        Return False
    End Function
    Private Function FechaEgresoHospitalizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_fec_egre_hospi = Valor
        If Trim(Valor) = "" Or EsFecha(Valor) Then Return True
        AgregaError("Fecha de Egreso de Hospitalización No Valida", "La Fecha de Egreso de Hospitalización no corresponde al Formato AAAAMMDD o no es una fecha valida", iCampo, Valor)
        Return False
    End Function
    ''' <summary>
    ''' Blank passes (Inserta stores it as 0); otherwise digits, with surrounding spaces allowed.
    ''' </summary>
    Private Function DiasEstancia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ni_nro_dias_estancia = Valor
        If Trim(Valor) = "" Or SoloDigitos(Trim(Valor)) Then Return True
        AgregaError("Número de Días de Estancia No Valido", "Número de Días de Estancia no corresponde al rango numerico [0-9]", iCampo, Valor)
        Return False
    End Function
    Private Function PagoFijo(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nf_pago_fijo = Valor
        If Trim(Valor) = "" Or EsMonto(Valor) Then Return True
        AgregaError("Pago Fijo No Valido", "Pago Fijo no corresponde al rango numerico [0-9] o el antepenultimo caracter no es '.'. Monto=|" & Valor & "|", iCampo, Valor)
        Return False
    End Function
    Private Function PagoVariable(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nf_pago_variable = Valor
        If Trim(Valor) = "" Or EsMonto(Valor) Then Return True
        AgregaError("Pago Variable No Valido", "Pago Variable no corresponde al rango numerico [0-9] o el antepenultimo caracter no es '.'. Monto=|" & Valor & "|", iCampo, Valor)
        Return False
    End Function
    Private Function MontosCubiertos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nf_montos_cubiertos = Valor
        If Trim(Valor) = "" Or EsMonto(Valor) Then Return True
        AgregaError("Montos Cubiertos No Valido", "Montos Cubiertos no corresponde al rango numerico [0-9] o el antepenultimo caracter no es '.'. Monto=|" & Valor & "|", iCampo, Valor)
        Return False
    End Function
    Private Function RucProveedor(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_ruc_prove = Valor
        If Trim(Valor) = "" Or (Len(Valor) = 11 And SoloDigitos(Valor)) Then Return True
        AgregaError("Ruc del Proveedor No Valido", "Ruc del Proveedor no pertenece al rango numerico [0-9] o su longitud es diferente de 11 caracteres", iCampo, Valor)
        Return False
    End Function
    Private Function SedeProveedor(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_sede_prove = Valor
        If Trim(Valor) = "" Or (Len(Valor) = 5 And SoloDigitos(Valor)) Then Return True
        AgregaError("Sede del Proveedor No Valida", "Sede del Proveedor no pertenece al rango numerico [0-9] o su longitud es diferente de 5 caracteres", iCampo, Valor)
        Return False
    End Function
    Private Function RucOrigenPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_nro_ruc_origen_presta = Valor
        If Trim(Valor) = "" Or (Len(Valor) = 11 And SoloDigitos(Valor)) Then Return True
        AgregaError("Ruc del Prestador de Origen No Valido", "Ruc del Prestador de Origen no pertenece al rango numerico [0-9] o su longitud es diferente de 11 caracteres", iCampo, Valor)
        Return False
    End Function
    Private Function SedeOrigenPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_cod_sede_origen_presta = Valor
        If Trim(Valor) = "" Or (Len(Valor) = 5 And SoloDigitos(Valor)) Then Return True
        AgregaError("Sede del Prestador de Origen No Valida", "Sede del Prestador de Origen no pertenece al rango numerico [0-9] o su longitud es diferente de 5 caracteres", iCampo, Valor)
        Return False
    End Function
    Private Function MontoPrePactado(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nf_monto_pre_pactado = Valor
        If Trim(Valor) = "" Or EsMonto(Valor) Then Return True
        AgregaError("Monto Pre Pactado No Valido", "Monto Prepactado no corresponde al rango numerico [0-9] o el antepenultimo caracter no es '.'. Monto=|" & Valor & "|", iCampo, Valor)
        Return False
    End Function
    Private Function FechaNacimientoPaciente(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        nc_fec_naci_paci = Valor
        If Trim(Valor) = "" Or EsFecha(Valor) Then Return True
        AgregaError("Fecha de Nacimiento del Paciente No Valida", "La Fecha de Nacimiento del Paciente no corresponde al Formato AAAAMMDD o no es una fecha valida", iCampo, Valor)
        Return False
    End Function
#End Region

    ''' <summary>
    ''' The value of field iCampo: the sDato of the first correction row for that field, or the
    ''' value read from the line when there is none.
    ''' </summary>
    Private Function ValorCorregido(ByVal Valor As String, ByVal iCampo As Integer, ByVal dRows() As DataRow) As String
        If Not dRows Is Nothing Then
            For Each drwCorregir As DataRow In dRows
                If drwCorregir.Item("iCampo") = iCampo Then
                    Return drwCorregir.Item("sDato").ToString
                End If
            Next
        End If
        Return Valor
    End Function

    ''' <summary>
    ''' Validates one line with the layout of the class comment, applying the corrections in dRows
    ''' field by field before each check. Every check runs even after one fails, so a line can
    ''' queue several errors. A valid line becomes a TDetalleFactura row; a failing line becomes one
    ''' TError row per error. Returns True when the line is valid.
    ''' </summary>
    Private Function ValidarDetalle(ByVal linea As String, ByVal b_clinica_trabaja_con_trama_9 As Boolean, ByVal iFila As Integer, ByVal dRows() As DataRow) As Boolean
        Try
            Dim ContErrores As Integer = 0
            Dim Valor As String
            Dim bRucValido As Boolean
            Dim bSedeValida As Boolean
            Dim iCorrelativo As Integer
            'Si la Clinica trabaja con Tramas con 9 digitos, j=1, caso contrario j=0
            Dim j As Integer = CInt(IIf(b_clinica_trabaja_con_trama_9, 1, 0))

            'RUC del prestador (campo 1)
            Valor = ValorCorregido(Mid(linea, 1, 11), 1, dRows)
            bRucValido = RucEntidadFactura(Valor, 1)
            If Not bRucValido Then ContErrores += 1

            'Sede del prestador (campo 2)
            Valor = ValorCorregido(Mid(linea, 12, 5), 2, dRows)
            bSedeValida = SedeFactura(Valor, 2)
            If Not bSedeValida Then ContErrores += 1

            ' The clinic is looked up only with a well-formed RUC and sede (Liquidaciones parses the
            ' sede as a number), and with their corrected values, so correcting field 1 or 2 can
            ' clear this error.
            If bRucValido And bSedeValida Then
                If Not bExisteClinica(nc_nro_ruc_presta_servi, nc_nro_sede_presta_servi) Then ContErrores += 1
            End If

            'Tipo de documento de pago (campo 3)
            Valor = ValorCorregido(Mid(linea, 17, 2), 3, dRows)
            If Not TipoDocPago(Valor, 3) Then ContErrores += 1

            'Número de documento de pago (campo 4)
            Valor = ValorCorregido(Mid(linea, 19, 11), 4, dRows)
            If Not NumeroDocPago(Valor, 4) Then ContErrores += 1

            'Correlativo de la prestación (campo 5), sin espacios como en DSER
            Valor = Trim(ValorCorregido(Trim(Mid(linea, 30, 5)), 5, dRows))
            If Not CorrelativoPrestacion(Valor, 5) Then ContErrores += 1

            'Campos 6 a 9: se guardan como vienen
            Dim c_cod_enti_vincu As String = ValorCorregido(Mid(linea, 35, 2), 6, dRows)
            Dim c_cod_seguro_paci As String = ValorCorregido(Mid(linea, 37, 20), 7, dRows)
            Dim c_nro_tip_afilia As String = ValorCorregido(Mid(linea, 57, 2), 8, dRows)
            Dim c_nro_histo_clini As String = ValorCorregido(Mid(linea, 59, 10), 9, dRows)

            'Tipo de documento de autorización (campo 10)
            Dim sTipoAutorizacion As String = ValorCorregido(Mid(linea, 69, 2), 10, dRows)
            If Not TipoDocumentoAutorizacion(sTipoAutorizacion, 10) Then ContErrores += 1

            'Número de documento de autorización (campo 11): 8 caracteres, o 9 con la trama de 9 dígitos
            Valor = ValorCorregido(Mid(linea, 71, 8 + j), 11, dRows)
            If Not NumeroDocumentoAutorizacion(sTipoAutorizacion, Valor, 11) Then ContErrores += 1

            ' From here on every field starts j columns further right.
            'Segundo documento de autorización (campos 12 y 13)
            Dim sTipoAutorizacionSegunda As String = ValorCorregido(Mid(linea, 79 + j, 2), 12, dRows)
            If Not TipoDocumentoAutorizacionSegunda(sTipoAutorizacionSegunda, 12) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 81 + j, 9), 13, dRows)
            If Not NumeroDocumentoAutorizacionSegunda(sTipoAutorizacionSegunda, Valor, 13) Then ContErrores += 1

            'Campos 14 a 19: se guardan como vienen
            Dim c_nro_autogenera_autori As String = ValorCorregido(Mid(linea, 90 + j, 15), 14, dRows)
            Dim c_codtip_serv_presta As String = ValorCorregido(Mid(linea, 105 + j, 2), 15, dRows)
            Dim c_codtip_ori_serv_presta As String = ValorCorregido(Mid(linea, 107 + j, 2), 16, dRows)
            Dim c_nro_clasi_presta As String = ValorCorregido(Mid(linea, 109 + j, 2), 17, dRows)
            Dim c_codtip_cobertura As String = ValorCorregido(Mid(linea, 111 + j, 2), 18, dRows)
            Dim c_cod_cobertura As String = ValorCorregido(Mid(linea, 113 + j, 3), 19, dRows)

            'Fecha y hora de inicio de la prestación (campos 20 y 21)
            Valor = ValorCorregido(Mid(linea, 116 + j, 8), 20, dRows)
            If Not FechaInicioPrestacion(Valor, 20) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 124 + j, 6), 21, dRows)
            If Not HoraInicioPrestacion(Valor, 21) Then ContErrores += 1

            'Profesional responsable (campos 22 y 23)
            Dim sTipoProfesional As String = ValorCorregido(Mid(linea, 130 + j, 2), 22, dRows)
            If Not TipoProfesionalResponsable(sTipoProfesional, 22) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 132 + j, 6), 23, dRows)
            If Not NumeroProfesionalResponsable(sTipoProfesional, Valor, 23) Then ContErrores += 1

            'Especialidad (campo 24): se guarda como viene
            Dim c_cod_especialidad As String = ValorCorregido(Mid(linea, 138 + j, 3), 24, dRows)

            'RUC de la entidad de referencia y fecha de transferencia (campos 25 y 26)
            Valor = ValorCorregido(Mid(linea, 141 + j, 11), 25, dRows)
            If Not RucEntidadReferencia(Valor, 25) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 152 + j, 8), 26, dRows)
            If Not FechaTransferencia(Valor, 26) Then ContErrores += 1

            'Hospitalización (campos 27 a 31)
            Dim c_codtip_hospi As String = ValorCorregido(Mid(linea, 160 + j, 2), 27, dRows)
            Valor = ValorCorregido(Mid(linea, 162 + j, 8), 28, dRows)
            If Not FechaIngresoHospitalizacion(Valor, 28) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 170 + j, 8), 29, dRows)
            If Not FechaEgresoHospitalizacion(Valor, 29) Then ContErrores += 1
            Dim c_codtip_egre_hospi As String = ValorCorregido(Mid(linea, 178 + j, 2), 30, dRows)
            Valor = ValorCorregido(Mid(linea, 180 + j, 5), 31, dRows)
            If Not DiasEstancia(Valor, 31) Then ContErrores += 1

            'Montos (campos 32 a 34)
            Valor = ValorCorregido(Mid(linea, 185 + j, 14), 32, dRows)
            If Not PagoFijo(Valor, 32) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 199 + j, 14), 33, dRows)
            If Not PagoVariable(Valor, 33) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 213 + j, 14), 34, dRows)
            If Not MontosCubiertos(Valor, 34) Then ContErrores += 1

            'Proveedor (campos 35 y 36)
            Valor = ValorCorregido(Mid(linea, 227 + j, 11), 35, dRows)
            If Not RucProveedor(Valor, 35) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 238 + j, 5), 36, dRows)
            If Not SedeProveedor(Valor, 36) Then ContErrores += 1

            'Prestación de origen (campos 37 a 39)
            Dim c_cod_presta_origen As String = ValorCorregido(Mid(linea, 243 + j, 2), 37, dRows)
            Valor = ValorCorregido(Mid(linea, 245 + j, 11), 38, dRows)
            If Not RucOrigenPrestacion(Valor, 38) Then ContErrores += 1
            Valor = ValorCorregido(Mid(linea, 256 + j, 5), 39, dRows)
            If Not SedeOrigenPrestacion(Valor, 39) Then ContErrores += 1

            'Monto pre pactado (campo 40)
            Valor = ValorCorregido(Mid(linea, 261 + j, 14), 40, dRows)
            If Not MontoPrePactado(Valor, 40) Then ContErrores += 1

            'Datos del paciente (campos 41 a 47)
            Dim c_apaterno_paci As String = ValorCorregido(Mid(linea, 275 + j, 20), 41, dRows)
            Dim c_amaterno_paci As String = ValorCorregido(Mid(linea, 295 + j, 20), 42, dRows)
            Dim c_nombres_paci As String = ValorCorregido(Mid(linea, 315 + j, 30), 43, dRows)
            Dim c_nro_esta_paci As String = ValorCorregido(Mid(linea, 345 + j, 2), 44, dRows)
            Valor = ValorCorregido(Mid(linea, 347 + j, 8), 45, dRows)
            If Not FechaNacimientoPaciente(Valor, 45) Then ContErrores += 1
            Dim c_nro_sexo As String = ValorCorregido(Mid(linea, 355 + j, 1), 46, dRows)
            Dim c_cod_filiacion As String = ValorCorregido(Mid(linea, 356 + j, 2), 47, dRows)

            'Número de recepción (campo 48)
            Dim c_nro_recepcion As String = ValorCorregido(Mid(linea, 358 + j, 14), 48, dRows)

            If ContErrores = 0 Then
                ' idFactura is RUC, sede, payment document type and the normalized document
                ' number, as ValidarFactura builds it: "20100000001" & "00001" & "01" & "1-123".
                EstructuraDetalleFactura(nc_nro_ruc_presta_servi, nc_nro_sede_presta_servi, nc_nro_tip_docpago, nc_nro_doc_pago,
                                         ni_nro_correla_presta, c_cod_enti_vincu, c_cod_seguro_paci, c_nro_tip_afilia, c_nro_histo_clini,
                                         nc_cod_doc_autori_presta, nc_nro_doc_autori_presta, nc_cod_doc_autoripresta_segun,
                                         nc_nro_doc_autoripresta_segun, c_nro_autogenera_autori, c_codtip_serv_presta,
                                         c_codtip_ori_serv_presta, c_nro_clasi_presta, c_codtip_cobertura, c_cod_cobertura,
                                         nc_fec_ini_presta, nc_hora_ini_presta, nc_cod_resp_presta, nc_nro_resp_presta,
                                         c_cod_especialidad, nc_nro_ruc_enti_refe, nc_fec_transferencia, c_codtip_hospi,
                                         nc_fec_ing_hospi, nc_fec_egre_hospi, c_codtip_egre_hospi, ni_nro_dias_estancia,
                                         nf_pago_fijo, nf_pago_variable, nf_montos_cubiertos, nc_nro_ruc_prove, nc_nro_sede_prove,
                                         c_cod_presta_origen, nc_nro_ruc_origen_presta, nc_cod_sede_origen_presta,
                                         nf_monto_pre_pactado, c_apaterno_paci, c_amaterno_paci, c_nombres_paci, c_nro_esta_paci,
                                         nc_fec_naci_paci, c_nro_sexo, c_cod_filiacion, c_nro_recepcion,
                                         nc_nro_ruc_presta_servi & nc_nro_sede_presta_servi & nc_nro_tip_docpago & nc_nro_doc_pago)
                Return True
            End If

            ' One error row per queued error, IDERROR numbered from 1 within the line. The
            ' IDFACTURA column gets the payment document number, as in the other tramas; the
            ' correlativo goes in when it is a number, otherwise 0; j goes in as n9Digitos.
            If Not Integer.TryParse(ni_nro_correla_presta, iCorrelativo) Then iCorrelativo = 0
            For i As Integer = 0 To ArrErr.Count - 1
                EstructuraError((i + 1).ToString, nc_nro_ruc_presta_servi, nc_nro_sede_presta_servi, nc_nro_tip_docpago, nc_nro_doc_pago,
                                Format(Now, "dd/MM/yyyy HH:mm:ss"), ArrErrDescripcion(i).ToString, ArrErr(i).ToString, iCorrelativo, 0,
                                linea, j, iFila, CInt(ArrErrCampo(i)), ArrErrDato(i).ToString)
            Next
            ArrErr.Clear()
            ArrErrCampo.Clear()
            ArrErrDato.Clear()
            ArrErrDescripcion.Clear()
            Return False
        Catch ex As Exception
            ' The lists are emptied so the next line does not inherit this one's errors.
            ArrErr.Clear()
            ArrErrCampo.Clear()
            ArrErrDato.Clear()
            ArrErrDescripcion.Clear()
            Dim writer As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\ValidarDetalleFactura.txt", True)
            writer.WriteLine("ValidarDetalle - Error: " & ex.Message)
            writer.Close()
            writer = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the file at ruta line by line and validates each line, with the corrections of
    ''' tDatosCorregidos for that line (rows with its 1-based iFila whose OBSERVACIONES start with
    ''' "DATE "). Returns the valid-row table. PValidaDetalleFactura ends at 1 when every line passed
    ''' or the file is empty, and at 0 otherwise.
    ''' </summary>
    Public Function ListaDetalleFactura(ByVal ruta As String, ByVal b_clinica_trabaja_con_trama_9 As Boolean, Optional ByVal tDatosCorregidos As DataTable = Nothing) As DataTable
        Dim reader As System.IO.StreamReader = Nothing
        Dim iFila As Integer = 0
        Dim Valido As Boolean = True
        Dim dRows() As DataRow = Nothing
        Dim linea As String
        Try
            If TDetalleFactura.Columns.Count = 0 Then
                For Each sColumna As String In New String() {"C_NRO_RUC_PRESTA_SERVI", "C_NRO_SEDE_PRESTA_SERVI", "C_NRO_TIP_DOCPAGO", "C_NRO_DOC_PAGO",
                                                             "I_NRO_CORRELA_PRESTA", "C_COD_ENTI_VINCU", "C_COD_SEGURO_PACI", "C_NRO_TIP_AFILIA",
                                                             "C_NRO_HISTO_CLINI", "C_COD_DOC_AUTORI_PRESTA", "C_NRO_DOC_AUTORI_PRESTA",
                                                             "C_COD_DOC_AUTORIPRESTA_SEGUN", "C_NRO_DOC_AUTORIPRESTA_SEGUN", "C_NRO_AUTOGENERA_AUTORI",
                                                             "C_CODTIP_SERV_PRESTA", "C_CODTIP_ORI_SERV_PRESTA", "C_NRO_CLASI_PRESTA", "C_CODTIP_COBERTURA",
                                                             "C_COD_COBERTURA", "C_FEC_INI_PRESTA", "C_HORA_INI_PRESTA", "C_COD_RESP_PRESTA",
                                                             "C_NRO_RESP_PRESTA", "C_COD_ESPECIALIDAD", "C_NRO_RUC_ENTI_REFE", "C_FEC_TRANSFERENCIA",
                                                             "C_CODTIP_HOSPI", "C_FEC_ING_HOSPI", "C_FEC_EGRE_HOSPI", "C_CODTIP_EGRE_HOSPI",
                                                             "I_NRO_DIAS_ESTANCIA", "F_PAGO_FIJO", "F_PAGO_VARIABLE", "F_MONTOS_CUBIERTOS",
                                                             "C_NRO_RUC_PROVE", "C_NRO_SEDE_PROVE", "C_COD_PRESTA_ORIGEN", "C_NRO_RUC_ORIGEN_PRESTA",
                                                             "C_COD_SEDE_ORIGEN_PRESTA", "F_MONTO_PRE_PACTADO", "C_APATERNO_PACI", "C_AMATERNO_PACI",
                                                             "C_NOMBRES_PACI", "C_NRO_ESTA_PACI", "C_FEC_NACI_PACI", "C_NRO_SEXO", "C_COD_FILIACION",
                                                             "C_NRO_RECEPCION", "idFactura"}
                    TDetalleFactura.Columns.Add(sColumna, GetType(System.String))
                Next
            End If
            reader = System.IO.File.OpenText(ruta)
            linea = reader.ReadLine()
            While Not linea Is Nothing
                iFila += 1
                If Not tDatosCorregidos Is Nothing Then
                    dRows = tDatosCorregidos.Select("iFila='" & iFila.ToString & "' AND OBSERVACIONES LIKE 'DATE %'", "iCampo ASC")
                End If
                If Not ValidarDetalle(linea, b_clinica_trabaja_con_trama_9, iFila, dRows) Then Valido = False
                linea = reader.ReadLine()
            End While
            Me.PValidaDetalleFactura = IIf(Valido, 1, 0)
            Return TDetalleFactura
        Catch ex As Exception
            Me.PValidaDetalleFactura = 0
            Dim writer As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\ValidarDetalleFactura.txt", True)
            writer.WriteLine("ListaDetalleFactura - Error: " & ex.Message)
            writer.Close()
            writer = Nothing
            Throw
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the TError instance itself, not a copy, as the other tramas do.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Return TError
    End Function

#Region "Estructura Detalle Factura Validos y Erroneos"
    ''' <summary>
    ''' One row per valid line, every value as text, with the columns Inserta and ValidaInserta
    ''' read. The values go in by position, in the order of the columns ListaDetalleFactura creates.
    ''' </summary>
    Private Sub EstructuraDetalleFactura(ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String,
                                         ByVal C_NRO_DOC_PAGO As String, ByVal I_NRO_CORRELA_PRESTA As String, ByVal C_COD_ENTI_VINCU As String,
                                         ByVal C_COD_SEGURO_PACI As String, ByVal C_NRO_TIP_AFILIA As String, ByVal C_NRO_HISTO_CLINI As String,
                                         ByVal C_COD_DOC_AUTORI_PRESTA As String, ByVal C_NRO_DOC_AUTORI_PRESTA As String, ByVal C_COD_DOC_AUTORIPRESTA_SEGUN As String,
                                         ByVal C_NRO_DOC_AUTORIPRESTA_SEGUN As String, ByVal C_NRO_AUTOGENERA_AUTORI As String, ByVal C_CODTIP_SERV_PRESTA As String,
                                         ByVal C_CODTIP_ORI_SERV_PRESTA As String, ByVal C_NRO_CLASI_PRESTA As String, ByVal C_CODTIP_COBERTURA As String,
                                         ByVal C_COD_COBERTURA As String, ByVal C_FEC_INI_PRESTA As String, ByVal C_HORA_INI_PRESTA As String,
                                         ByVal C_COD_RESP_PRESTA As String, ByVal C_NRO_RESP_PRESTA As String, ByVal C_COD_ESPECIALIDAD As String,
                                         ByVal C_NRO_RUC_ENTI_REFE As String, ByVal C_FEC_TRANSFERENCIA As String, ByVal C_CODTIP_HOSPI As String,
                                         ByVal C_FEC_ING_HOSPI As String, ByVal C_FEC_EGRE_HOSPI As String, ByVal C_CODTIP_EGRE_HOSPI As String,
                                         ByVal I_NRO_DIAS_ESTANCIA As String, ByVal F_PAGO_FIJO As String, ByVal F_PAGO_VARIABLE As String,
                                         ByVal F_MONTOS_CUBIERTOS As String, ByVal C_NRO_RUC_PROVE As String, ByVal C_NRO_SEDE_PROVE As String,
                                         ByVal C_COD_PRESTA_ORIGEN As String, ByVal C_NRO_RUC_ORIGEN_PRESTA As String, ByVal C_COD_SEDE_ORIGEN_PRESTA As String,
                                         ByVal F_MONTO_PRE_PACTADO As String, ByVal C_APATERNO_PACI As String, ByVal C_AMATERNO_PACI As String,
                                         ByVal C_NOMBRES_PACI As String, ByVal C_NRO_ESTA_PACI As String, ByVal C_FEC_NACI_PACI As String,
                                         ByVal C_NRO_SEXO As String, ByVal C_COD_FILIACION As String, ByVal C_NRO_RECEPCION As String, ByVal idFactura As String)
        Dim aValores() As String = {C_NRO_RUC_PRESTA_SERVI, C_NRO_SEDE_PRESTA_SERVI, C_NRO_TIP_DOCPAGO, C_NRO_DOC_PAGO, I_NRO_CORRELA_PRESTA,
                                    C_COD_ENTI_VINCU, C_COD_SEGURO_PACI, C_NRO_TIP_AFILIA, C_NRO_HISTO_CLINI, C_COD_DOC_AUTORI_PRESTA,
                                    C_NRO_DOC_AUTORI_PRESTA, C_COD_DOC_AUTORIPRESTA_SEGUN, C_NRO_DOC_AUTORIPRESTA_SEGUN, C_NRO_AUTOGENERA_AUTORI,
                                    C_CODTIP_SERV_PRESTA, C_CODTIP_ORI_SERV_PRESTA, C_NRO_CLASI_PRESTA, C_CODTIP_COBERTURA, C_COD_COBERTURA,
                                    C_FEC_INI_PRESTA, C_HORA_INI_PRESTA, C_COD_RESP_PRESTA, C_NRO_RESP_PRESTA, C_COD_ESPECIALIDAD,
                                    C_NRO_RUC_ENTI_REFE, C_FEC_TRANSFERENCIA, C_CODTIP_HOSPI, C_FEC_ING_HOSPI, C_FEC_EGRE_HOSPI,
                                    C_CODTIP_EGRE_HOSPI, I_NRO_DIAS_ESTANCIA, F_PAGO_FIJO, F_PAGO_VARIABLE, F_MONTOS_CUBIERTOS,
                                    C_NRO_RUC_PROVE, C_NRO_SEDE_PROVE, C_COD_PRESTA_ORIGEN, C_NRO_RUC_ORIGEN_PRESTA, C_COD_SEDE_ORIGEN_PRESTA,
                                    F_MONTO_PRE_PACTADO, C_APATERNO_PACI, C_AMATERNO_PACI, C_NOMBRES_PACI, C_NRO_ESTA_PACI,
                                    C_FEC_NACI_PACI, C_NRO_SEXO, C_COD_FILIACION, C_NRO_RECEPCION, idFactura}
        Dim drFila As DataRow = TDetalleFactura.NewRow()
        For i As Integer = 0 To aValores.Length - 1
            drFila.Item(i) = aValores(i)
        Next
        TDetalleFactura.Rows.Add(drFila)
    End Sub
    ''' <summary>
    ''' The error row of the other tramas. Inserta and ValidaInserta also call it for their
    ''' authorization check, with iFila -1 and iCampo 11.
    ''' </summary>
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String,
                               ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer,
                               ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
        If TError.Columns.Count = 0 Then
            TError.Columns.Add("FECHAREGISTRO", GetType(System.String))
            TError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", GetType(System.String))
            TError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", GetType(System.String))
            TError.Columns.Add("C_NRO_TIP_DOCPAGO", GetType(System.String))
            TError.Columns.Add("IDFACTURA", GetType(System.String))
            TError.Columns.Add("C_NRO_CORRE_PRESTA", GetType(System.Int32))
            TError.Columns.Add("C_NRO_CORRE_ATE", GetType(System.Int32))
            TError.Columns.Add("IDERROR", GetType(System.String))
            TError.Columns.Add("DESCRIPCION", GetType(System.String))
            TError.Columns.Add("OBSERVACIONES", GetType(System.String))
            TError.Columns.Add("LINEA_DE_DATOS", GetType(System.String))
            TError.Columns.Add("n9Digitos", GetType(System.Int32))
            TError.Columns.Add("iFila", GetType(System.Int32))
            TError.Columns.Add("iCampo", GetType(System.Int32))
            TError.Columns.Add("sDato", GetType(System.String))
        End If
        Dim drFila As DataRow = TError.NewRow()
        drFila.Item("IDERROR") = IDERROR.ToString
        drFila.Item("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
        drFila.Item("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
        drFila.Item("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
        drFila.Item("IDFACTURA") = IDFACTURA.ToString
        drFila.Item("FECHAREGISTRO") = FECHAREGISTRO.ToString
        drFila.Item("DESCRIPCION") = DESCRIPCION.ToString
        drFila.Item("OBSERVACIONES") = OBSERVACIONES.ToString
        drFila.Item("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA
        drFila.Item("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE
        drFila.Item("LINEA_DE_DATOS") = sLinea
        drFila.Item("n9Digitos") = n9Digitos
        drFila.Item("iFila") = iFila
        drFila.Item("iCampo") = iCampo
        drFila.Item("sDato") = sDato
        TError.Rows.Add(drFila)
    End Sub
#End Region

End Class
