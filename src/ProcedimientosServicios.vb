' Validates the records of a fixed-width text file of procedures and services one line at a time,
' and sorts the results into two DataTables: TProcedimiento gets one row for each line that
' passes, and TError gets one row for each problem found. ListaProcedimientos reads the file and
' passes each line to ValidarProcedimientosServicios, together with its 1-based number and any
' correction rows. That method slices the line into 27 fields and runs one validator per field.
' Each validator stores the value it judged in an instance property. On failure it also sets
' pDESCRIPCION and pOBSERVACIONES and appends to three parallel lists: the message, the field
' number and the data. The expense classification (field 7) sets flags that the rubro check (field
' 26) reads later on the same line, and both query Oracle stored procedures through db, so one
' line must be fully validated before the next one starts.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.OracleClient

''' <summary>
''' One instance carries the state of the current line in its fields, and the tables it builds up
''' across every line it has read. Nothing in this class empties TProcedimiento or TError, so
''' calling ListaProcedimientos twice on the same instance appends the second run's rows after the
''' first run's rows.
''' </summary>
Public Class ProcedimientosServicios
    ''' <summary>
    ''' Messages queued for the current line. Every validator that ValidarProcedimientosServicios
    ''' calls appends to ArrErr, ArrErrCampo and ArrErrDato together, so index i in all three
    ''' describes the same problem: the text, which always begins with "DSER", then the field
    ''' number, then the value judged. After a failing line, one TError row is written per index and
    ''' the three lists are cleared.
    ''' </summary>
    Private ArrErr As New ArrayList
    ''' <summary>
    ''' Field numbers from 1 to 27, matched to ArrErr by index. EstructuraError stores them in the
    ''' iCampo column, which is the key that correction rows are selected and matched by.
    ''' </summary>
    Private ArrErrCampo As New ArrayList
    ''' <summary>
    ''' Value judged by each failing check, matched to ArrErr by index; it ends up in TError's sDato
    ''' column.
    ''' </summary>
    Private ArrErrDato As New ArrayList
    ''' <summary>
    ''' Used only by bExisteClinica, which hands the clinic lookup to it.
    ''' </summary>
    Private oLiq As New Liquidaciones

    ''' <summary>
    ''' The field initializer builds this from the "Oracle" entry through DatabaseFactory before the
    ''' constructor body runs; the constructor then tries to replace it. Every stored procedure call
    ''' in this class goes through this field.
    ''' </summary>
    Public db As Database = DatabaseFactory.CreateDatabase("Oracle")

    'Campos
    Dim nc_nro_ruc_presta_servi As String
    Dim nc_nro_sede_presta_servi As String
    Dim nc_nro_tip_docpago As String
    Dim nc_nro_doc_pago As String
    Dim nc_nro_correla_presta As String
    Dim nc_nro_correla_serviproc As String
    Dim nc_nro_clasi_gastos As String
    Dim nc_cod_clasi_gastos As String
    Dim nc_cod_resp_presta As String
    Dim nc_nro_resp_presta As String
    Dim nc_fec_proce_comple As String
    Dim nc_cod_doc_autori_presta As String
    Dim nc_nro_autoriza As String
    Dim ni_nro_veces_servpresta As String
    Dim nf_monto_unitario As String
    Dim nf_pago_serv_comple As String
    Dim nf_monto_cubre_servproc_comple As String
    Dim nf_monto_nocubre_serv_comple As String
    Dim nc_cod_cata_esta_proce As String
    Dim nc_cod_diagnostico As String
    Dim nc_cod_doc_sustenta_comple As String
    Dim nc_nro_doc_sustenta_comple As String
    Dim nc_nro_ruc_presta_serv_comple As String
    Dim nf_nro_cancela1 As String
    Dim nf_nro_cancela2 As String
    Dim nc_nro_rubro_servi As String
    Dim nc_cod_cacenla3 As String
    Dim nc_nro_recep_eps As String

    ''' <summary>
    ''' Outcome flag: 1 after a line passes, 0 after a line fails. ListaProcedimientos forces it to
    ''' 0 when any line of the file failed or when the run throws.
    ''' </summary>
    Dim nValidaProcedimientos As Int32
    ''' <summary>
    ''' Flags for the current line, set by TipoClasificacionGastos and read by CodigoRubro. The
    ''' TEDEF and CLINICA flags tell which path field 7 took, and the two _OK flags tell whether
    ''' that path's lookup succeeded.
    ''' </summary>
    Dim bTipoClasifGastoTEDEF As Boolean
    Dim bTipoClasifGastoCLINICA As Boolean
    Dim bTipoClasifGastoTEDEF_OK As Boolean
    Dim bTipoClasifGastoCLINICA_OK As Boolean

    ''' <summary>
    ''' Set to True only inside the exception handler of ValidaExisteProc_EV;
    ''' TipoClasificacionGastos resets it to False each time it starts.
    ''' </summary>
    Dim bErrores As Boolean

    ''' <summary>
    ''' Report values. In this class only pDESCRIPCION and pOBSERVACIONES are written, and they hold
    ''' the text of the most recent failure, so each later failure on the same line overwrites them.
    ''' </summary>
    Dim nIDFACTURA As String
    Dim nFECHAREGISTRO As String
    Dim nIDERROR As String
    Dim nDESCRIPCION As String
    Dim nOBSERVACIONES As String

    ''' <summary>
    ''' Both tables start without columns; EstructuraProcedimientos and EstructuraError add the
    ''' columns the first time each adds a row.
    ''' </summary>
    Dim TProcedimiento As New DataTable
    Dim TError As New DataTable

    ''' <summary>
    ''' If opening the executable's configuration fails, or if it has no connection string named
    ''' "Oracle", the exception is caught and a message box reports it. In that case db keeps the
    ''' instance the field initializer created, and the object is still usable. If the step
    ''' succeeds, every later stored procedure call uses the OracleDatabase built from that
    ''' connection string.
    ''' </summary>
    Public Sub New()
        Dim ExeConfig As System.Configuration.Configuration = Nothing
        Try
            ExeConfig = System.Configuration.ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            db = New Microsoft.Practices.EnterpriseLibrary.Data.Oracle.OracleDatabase(ExeConfig.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString)
        Catch oEx As Exception
            MsgBox("Surgieron errores al intentar conectarse a la Base de Datos <ProcedimientosServicios.Oracle>." & vbNewLine & oEx.Message, MsgBoxStyle.Critical, "Validador TEDEF")
        Finally
            If (Not ExeConfig Is Nothing) Then
                ExeConfig = Nothing
            End If
        End Try
    End Sub
    Public Property propBErrores() As Boolean
        Get
            Return bErrores
        End Get
        Set(ByVal Valor As Boolean)
            bErrores = Valor
        End Set
    End Property
    Public Property propBTipoClasifGastoTEDEF() As Boolean
        Get
            Return bTipoClasifGastoTEDEF
        End Get
        Set(ByVal Valor As Boolean)
            bTipoClasifGastoTEDEF = Valor
        End Set
    End Property
    Public Property propBTipoClasifGastoCLINICA() As Boolean
        Get
            Return bTipoClasifGastoCLINICA
        End Get
        Set(ByVal Valor As Boolean)
            bTipoClasifGastoCLINICA = Valor
        End Set
    End Property
    Public Property propBTipoClasifGastoTEDEF_OK() As Boolean
        Get
            Return bTipoClasifGastoTEDEF_OK
        End Get
        Set(ByVal Valor As Boolean)
            bTipoClasifGastoTEDEF_OK = Valor
        End Set
    End Property
    Public Property propBTipoClasifGastoCLINICA_OK() As Boolean
        Get
            Return bTipoClasifGastoCLINICA_OK
        End Get
        Set(ByVal Valor As Boolean)
            bTipoClasifGastoCLINICA_OK = Valor
        End Set
    End Property
    ''' <summary>
    ''' Each field's property holds the value last judged for that field. Validators write it
    ''' whether the check passes or fails, so after a failing line these properties hold that line's
    ''' raw values until the next line overwrites them.
    ''' </summary>
    Public Property Pc_nro_ruc_presta_servi() As String
        Get
            Return nc_nro_ruc_presta_servi
        End Get
        Set(ByVal Valor As String)
            nc_nro_ruc_presta_servi = Valor
        End Set
    End Property
    Public Property Pc_nro_sede_presta_servi() As String
        Get
            Return nc_nro_sede_presta_servi
        End Get
        Set(ByVal Valor As String)
            nc_nro_sede_presta_servi = Valor
        End Set
    End Property
    Public Property Pc_nro_tip_docpago() As String
        Get
            Return nc_nro_tip_docpago
        End Get
        Set(ByVal Valor As String)
            nc_nro_tip_docpago = Valor
        End Set
    End Property
    Public Property Pc_nro_doc_pago() As String
        Get
            Return nc_nro_doc_pago
        End Get
        Set(ByVal Valor As String)
            nc_nro_doc_pago = Valor
        End Set
    End Property
    Public Property Pc_nro_correla_presta() As String
        Get
            Return nc_nro_correla_presta
        End Get
        Set(ByVal Valor As String)
            nc_nro_correla_presta = Valor
        End Set
    End Property
    Public Property Pc_nro_correla_serviproc() As String
        Get
            Return nc_nro_correla_serviproc
        End Get
        Set(ByVal Valor As String)
            nc_nro_correla_serviproc = Valor
        End Set
    End Property
    Public Property Pc_nro_clasi_gastos() As String
        Get
            Return nc_nro_clasi_gastos
        End Get
        Set(ByVal Valor As String)
            nc_nro_clasi_gastos = Valor
        End Set
    End Property
    Public Property Pc_cod_clasi_gastos() As String
        Get
            Return nc_cod_clasi_gastos
        End Get
        Set(ByVal Valor As String)
            nc_cod_clasi_gastos = Valor
        End Set
    End Property
    Public Property Pc_cod_resp_presta() As String
        Get
            Return nc_cod_resp_presta
        End Get
        Set(ByVal Valor As String)
            nc_cod_resp_presta = Valor
        End Set
    End Property
    Public Property Pc_nro_resp_presta() As String
        Get
            Return nc_nro_resp_presta
        End Get
        Set(ByVal Valor As String)
            nc_nro_resp_presta = Valor
        End Set
    End Property
    Public Property Pc_fec_proce_comple() As String
        Get
            Return nc_fec_proce_comple
        End Get
        Set(ByVal Valor As String)
            nc_fec_proce_comple = Valor
        End Set
    End Property
    Public Property Pc_cod_doc_autori_presta() As String
        Get
            Return nc_cod_doc_autori_presta
        End Get
        Set(ByVal Valor As String)
            nc_cod_doc_autori_presta = Valor
        End Set
    End Property
    Public Property Pc_nro_autoriza() As String
        Get
            Return nc_nro_autoriza
        End Get
        Set(ByVal Valor As String)
            nc_nro_autoriza = Valor
        End Set
    End Property
    Public Property Pi_nro_veces_servpresta() As String
        Get
            Return ni_nro_veces_servpresta
        End Get
        Set(ByVal Valor As String)
            ni_nro_veces_servpresta = Valor
        End Set
    End Property
    Public Property Pf_monto_unitario() As String
        Get
            Return nf_monto_unitario
        End Get
        Set(ByVal Valor As String)
            nf_monto_unitario = Valor
        End Set
    End Property
    Public Property Pf_pago_serv_comple() As String
        Get
            Return nf_pago_serv_comple
        End Get
        Set(ByVal Valor As String)
            nf_pago_serv_comple = Valor
        End Set
    End Property
    Public Property Pf_monto_cubre_servproc_comple() As String
        Get
            Return nf_monto_cubre_servproc_comple
        End Get
        Set(ByVal Valor As String)
            nf_monto_cubre_servproc_comple = Valor
        End Set
    End Property
    Public Property Pf_monto_nocubre_serv_comple() As String
        Get
            Return nf_monto_nocubre_serv_comple
        End Get
        Set(ByVal Valor As String)
            nf_monto_nocubre_serv_comple = Valor
        End Set
    End Property
    Public Property Pc_cod_cata_esta_proce() As String
        Get
            Return nc_cod_cata_esta_proce
        End Get
        Set(ByVal Valor As String)
            nc_cod_cata_esta_proce = Valor
        End Set
    End Property
    Public Property Pc_cod_diagnostico() As String
        Get
            Return nc_cod_diagnostico
        End Get
        Set(ByVal Valor As String)
            nc_cod_diagnostico = Valor
        End Set
    End Property
    Public Property Pc_cod_doc_sustenta_comple() As String
        Get
            Return nc_cod_doc_sustenta_comple
        End Get
        Set(ByVal Valor As String)
            nc_cod_doc_sustenta_comple = Valor
        End Set
    End Property
    Public Property Pc_nro_doc_sustenta_comple() As String
        Get
            Return nc_nro_doc_sustenta_comple
        End Get
        Set(ByVal Valor As String)
            nc_nro_doc_sustenta_comple = Valor
        End Set
    End Property
    Public Property Pc_nro_ruc_presta_serv_comple() As String
        Get
            Return nc_nro_ruc_presta_serv_comple
        End Get
        Set(ByVal Valor As String)
            nc_nro_ruc_presta_serv_comple = Valor
        End Set
    End Property
    Public Property Pf_nro_cancela1() As String
        Get
            Return nf_nro_cancela1
        End Get
        Set(ByVal Valor As String)
            nf_nro_cancela1 = Valor
        End Set
    End Property
    Public Property Pf_nro_cancela2() As String
        Get
            Return nf_nro_cancela2
        End Get
        Set(ByVal Valor As String)
            nf_nro_cancela2 = Valor
        End Set
    End Property
    Public Property Pc_nro_rubro_servi() As String
        Get
            Return nc_nro_rubro_servi
        End Get
        Set(ByVal Valor As String)
            nc_nro_rubro_servi = Valor
        End Set
    End Property
    Public Property Pc_cod_cacenla3() As String
        Get
            Return nc_cod_cacenla3
        End Get
        Set(ByVal Valor As String)
            nc_cod_cacenla3 = Valor
        End Set
    End Property
    Public Property Pc_nro_recep_eps() As String
        Get
            Return nc_nro_recep_eps
        End Get
        Set(ByVal Valor As String)
            nc_nro_recep_eps = Valor
        End Set
    End Property
    ''' <summary>
    ''' The per-line result that ListaProcedimientos reads after each call to
    ''' ValidarProcedimientosServicios; the function's own return value is not used there.
    ''' </summary>
    Public Property PValidaProcedimientos() As Int32
        Get
            Return nValidaProcedimientos
        End Get
        Set(ByVal Valor As Int32)
            nValidaProcedimientos = Valor
        End Set
    End Property
    Public Property pIdFactura() As String
        Get
            Return nIDFACTURA
        End Get
        Set(ByVal Valor As String)
            nIDFACTURA = Valor
        End Set
    End Property
    Public Property pFECHAREGISTRO() As String
        Get
            Return nFECHAREGISTRO
        End Get
        Set(ByVal Valor As String)
            nFECHAREGISTRO = Valor
        End Set
    End Property
    Public Property pIDERROR() As String
        Get
            Return nIDERROR
        End Get
        Set(ByVal Valor As String)
            nIDERROR = Valor
        End Set
    End Property
    Public Property pDESCRIPCION() As String
        Get
            Return nDESCRIPCION
        End Get
        Set(ByVal Valor As String)
            nDESCRIPCION = Valor
        End Set
    End Property
    Public Property pOBSERVACIONES() As String
        Get
            Return nOBSERVACIONES
        End Get
        Set(ByVal Valor As String)
            nOBSERVACIONES = Valor
        End Set
    End Property

    '************************** Validaciones  *****************************

    Public Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ' Checks field 1, the RUC of the entity responsible for the invoice: it must be exactly 11
        ' characters, all numeric. The counter i records problems: each non-numeric character adds
        ' 1, and any length other than 11 adds 1. Len of Nothing is 0, so a missing value fails as
        ' well. For example, "12345678901" leaves i at 0 and passes, while a 10-digit value adds 1
        ' and fails. The value is stored either way, and bExisteClinica later reads it from
        ' Pc_nro_ruc_presta_servi.
        Dim i As Integer = 0
        Dim letra As String = ""
        Dim b As Boolean = False
        Try
            '-Verifica que el RUC de la Entidad Responsable de la Factura sea diferente de nulo o Espacio en Blanco (conjunto Vacio), que la Longgitud de la cadena a evaluar sea 11 Digitos
            If Not Valor Is Nothing Or Not Valor = "" Then
                If Len(Valor) = 11 Then
                    Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator 'Convierte la cadena a evaluar (Valor) en un arrego de Caracteres
                    While enum1.MoveNext
                        letra = enum1.Current
                        If Not Char.IsNumber(letra) Then    'Verifica que los carateres de la cadena esten dentro del rango Númerico [0-9]
                            i += 1
                        End If
                    End While
                End If
            End If
            '-Un RUC en blanco o de otra longitud tampoco es valido
            If Len(Valor) <> 11 Then i += 1
            '-Valida que los caracteres evaluados sean solo Numéricos
            If i = 0 Then
                b = True
                Me.Pc_nro_ruc_presta_servi = Valor
            Else
                b = False
                Me.Pc_nro_ruc_presta_servi = Valor
                Me.pDESCRIPCION = "Nº Ruc No Valido"
                Me.pOBSERVACIONES = "Nº Ruc No Valido"
                ArrErr.Add("DSER  Nº Ruc No Valido")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The sede must be 5 characters, and only then is each character checked for being numeric;
    ''' any other length fails.
    ''' </summary>
    Public Function SedeFActura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim i As Integer
        Dim b As Boolean = False

        '-Verifica que la Longitud de la Sede este compuesta de 5 caracteres
        If Len(Valor) = 5 Then
            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
            While enum1.MoveNext
                letra = enum1.Current
                If Not Char.IsNumber(letra) Then    'Verifica que los caracteres de la cadena evaluada esten dentro del rango Númerico [0-9]
                    i += 1
                End If
            End While
        End If
        If Len(Valor) <> 5 Then i += 1

        ' The value is stored in both branches. bExisteClinica reads Pc_nro_sede_presta_servi
        ' right after this call, so the clinic lookup runs on this sede even when it failed here.
        If i > 0 Then
            b = False
            Me.Pc_nro_sede_presta_servi = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Sede No Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Sede No Valido"
            ArrErr.Add("DSER  Nº de Sede No Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pc_nro_sede_presta_servi = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Checks field 3 by exact string match against the codes "01" to "08", so "1" or " 1" fail.
    ''' The value is stored either way, and on a clean line it becomes part of the idFactura key
    ''' built in ValidarProcedimientosServicios.
    ''' </summary>
    Public Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim b As Boolean = False

        '-Verifica que el tipo de documemto este contenido en el rango ['01'-'08']
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            b = True
            Me.Pc_nro_tip_docpago = Valor
        Else
            b = False
            Me.Pc_nro_tip_docpago = Valor
            '-Asigna el mensaje de error a Propiedades que serviran de parametros, cada vez que se genere un error para ingresar el Reporte de Error en la Base de Datos TEDEF
            Me.pDESCRIPCION = "Procedimientos y Servicios = Documento Pago No Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Documento Pago No Valido"
            '-Ingrea mensaje de Error en la Coleccion 'ArrErr', esta coleccion guarda los mensajes de error que deben almacenarse para ser insertados en la Base de Datos TEDEF
            ArrErr.Add("DSER  Documento Pago No Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If

        Return b
    End Function
    ''' <summary>
    ''' Checks field 4, the payment document, written as a serie and a number joined by "-". On
    ''' success it rewrites the value without leading zeros.
    ''' </summary>
    Public Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim p As Integer

        Dim serie As String
        Dim numero As String

        Dim b As Boolean = False
        Dim i As Integer = 0

        '-Verifica que la longitud de la serie y el numero de documento sea igual a 11 caracteres
        If Len(Valor) = 11 Then
            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator 'Convierte la cadena 'valor' a un arreglo de caracteres para poder evaluar cada caracteres
            While enum1.MoveNext    'Siguiente Caracter
                letra = enum1.Current   'Asigna el valor del siguiente elemento en la Coleccion variable 'letra' 
                '-Verifica que el carcater sea diferente de '-',  valor que divide los digitos de la Serie y Numero del documento de pago
                If letra <> "-" Then
                    '-Valida que los carateres evaluados sean solo Numéricos
                    If Not Char.IsNumber(letra) Then
                        i += 1
                    End If
                End If
            End While
        End If
        '-Verifica que haya un '-' despues de la serie, que la serie quepa en Int16 y el numero en Int32
        p = InStr(Valor, "-")
        ' This test applies whatever the length. InStr gives the 1-based position of the first
        ' "-", or 0 if there is none, so p < 2 rejects a missing dash or a dash in first place.
        ' NumberStyles.None admits bare digits only, with no sign or spaces, and a second "-"
        ' leaves the number part unparsable. A value of a length other than 11 skips the character
        ' scan above, but still passes if this split parses.
        If p < 2 OrElse Not Int16.TryParse(Mid(Valor, 1, p - 1), Globalization.NumberStyles.None, Nothing, Nothing) OrElse Not Int32.TryParse(Mid(Valor, p + 1), Globalization.NumberStyles.None, Nothing, Nothing) Then i += 1
        '-Valida que los caracteres evaluados sean solo Numéricos
        If i > 0 Then
            b = False
            Me.Pc_nro_doc_pago = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Número Documento Pago No Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Número Documento Pago No Valido"
            ArrErr.Add("DSER  Número Documento Pago No Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            p = InStr(Valor, "-") 'busca [-] en la cadena
            ' Parsing drops leading zeros. For example, "0001-000123" (11 characters) gives serie
            ' 1 and numero 123, and is stored as "1-123". This normalized form is what
            ' EstructuraProcedimientos receives and what the invoice key is built from. A failing
            ' value is stored raw.
            serie = Int16.Parse(Mid(Valor, 1, p - 1))
            numero = Int32.Parse(Mid(Valor, p + 1))
            Me.Pc_nro_doc_pago = serie + "-" + numero
        End If

        Return b
    End Function
    ''' <summary>
    ''' Checks field 5. Every character must be numeric and no length is required, so an empty value
    ''' passes because the loop never runs. The caller trims the 5-character slice first, so an
    ''' all-blank field arrives empty and passes as well.
    ''' </summary>
    Public Function CorrelativoPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim b As Boolean
        Dim p As Integer = 0
        b = False

        Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator 'Convierte la cadena 'valor' a un arreglo de caracteres para poder evaluar cada caracteres
        While enum1.MoveNext 'Siguiente Caracter
            letra = enum1.Current
            '-Valida que los carateres evaluados sean solo Numéricos
            If Not Char.IsNumber(letra) Then
                p += 1
            End If
        End While

        If p > 0 Then
            b = False
            Me.Pc_nro_correla_presta = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Número Correlativo de Prestacion no Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Número Correlativo de Prestacion no Valido"
            ArrErr.Add("DSER  Número Correlativo de Prestacion no Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pc_nro_correla_presta = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Applies the same rule as CorrelativoPrestacion to field 6: only numeric characters, and an
    ''' empty value passes.
    ''' </summary>
    Public Function CorrelativoServiciosProc(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim b As Boolean = False
        Dim i As Int32 = 0

        Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
        While enum1.MoveNext
            letra = enum1.Current
            '-Valida que la cadena sea Numérica
            If Not Char.IsNumber(letra) Then
                i += 1
            End If
        End While

        '-Valida que los caracteres evaluados sean solo Numéricos
        If i > 0 Then
            b = False
            Me.Pc_nro_correla_serviproc = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Número Correlativo de Prestación no Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Número Correlativo de Prestación no Valido"
            ArrErr.Add("DSER  Número Correlativo de Prestación no Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pc_nro_correla_serviproc = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Checks field 7 and picks the lookup path for the line, recording the choice in the four
    ''' flags that CodigoRubro reads for field 26 later on the same line. All flags and propBErrores
    ''' are cleared first, so nothing carries over from the previous line. "01" asks
    ''' VEXISTE_Procedimento_Medico whether the procedure code exists, "02" asks
    ''' VEXISTE_EN_Proced_EV with the clinic RUC and the code, and any other value fails. Only a
    ''' return of 1 counts as a hit. An exception from either lookup is rethrown and ends the line's
    ''' validation.
    ''' </summary>
    Public Function TipoClasificacionGastos(ByVal Valor As String, ruc_cli As String, cod_proc As String, ByVal iCampo As Integer) As Boolean
        Me.propBTipoClasifGastoCLINICA = False
        Me.propBTipoClasifGastoTEDEF = False
        Me.propBTipoClasifGastoCLINICA_OK = False
        Me.propBTipoClasifGastoTEDEF_OK = False
        Me.propBErrores = False

        Dim xTEDEF As String
        Dim b As Boolean
        Try
            b = False

            If Valor = "01" Then
                'verifica existencia en tabla Procedimientos_Médicos
                xTEDEF = Trim(cod_proc)
                Me.propBTipoClasifGastoTEDEF = True
                'Consultar en Oracle existencia en la tabla Procedimientos_Médicos
                If ValidaExisteProcedimentos_Medicos(xTEDEF, 0) = 1 Then
                    Me.propBTipoClasifGastoTEDEF_OK = True
                    b = True
                    Me.Pc_nro_clasi_gastos = Valor
                Else
                    b = False
                    Me.Pc_nro_clasi_gastos = Valor
                    Me.pDESCRIPCION = "Procedimientos y Servicios = No existe equivalencia de Clasific. de Gastos en Procedimientos_Médicos - LP"
                    Me.pOBSERVACIONES = "Procedimientos y Servicios = No existe equivalencia de Clasific. de Gastos en Procedimientos_Médicos - LP"
                    ArrErr.Add("DSER  No existe equivalencia de Clasific. de Gastos en Procedimientos_Médicos - LP. Se usaron los datos de busqueda Procedimiento Médico TEDEF=|" + Trim(cod_proc) + "|")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                End If
            ElseIf Valor = "02" Then
                Me.propBTipoClasifGastoCLINICA = True
                'Consultar en oracle existencia en Proc_Medico_Clinica_LP y correlacion con Procedimientos_Médicos
                If ValidaExisteProc_EV(Trim(ruc_cli), Trim(cod_proc), 0) = 1 Then
                    Me.propBTipoClasifGastoCLINICA_OK = True
                    b = True
                    Me.Pc_nro_clasi_gastos = Valor
                Else
                    ' A clinic miss does not fail the line. The flags switch to the TEDEF path and
                    ' TEDEF_OK is set without querying Procedimientos_Medicos, so CodigoRubro
                    ' later translates the rubro just as it would for type "01".
                    If Me.propBErrores = False Then
                        'no se encontro el codigo de Clasificacion de Gastos en tabla Proced_EV, por tanto se continuara la busqueda en Procedimientos_Medicos - LP
                        Me.propBTipoClasifGastoCLINICA = False
                        Me.propBTipoClasifGastoTEDEF = True
                        Me.propBTipoClasifGastoTEDEF_OK = True
                        b = True
                        Me.Pc_nro_clasi_gastos = Valor
                    Else
                        b = False
                        Me.Pc_nro_clasi_gastos = Valor
                        Me.pDESCRIPCION = "Procedimientos y Servicios = Problemas al verificar la equivalencia de Clasific. de Gastos en Proced_EV - LP."
                        Me.pOBSERVACIONES = "Procedimientos y Servicios = Problemas al verificar la equivalencia de Clasific. de Gastos en Proced_EV - LP."
                        ArrErr.Add("DSER  Problemas al verificar la equivalencia de Clasific. de Gastos en Proced_EV - LP. Se usaron los datos de busqueda Clínica - RUC=|" + Trim(ruc_cli) + "|, Proced. Méd.=|" + Trim(cod_proc) + "|")
                        ArrErrCampo.Add(iCampo)
                        ArrErrDato.Add(Valor)
                    End If
                End If
            Else    'diferente de 01 y 02
                b = False
                Me.Pc_nro_clasi_gastos = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Clasificación de Gastos No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = Clasificación de Gastos es diferente de los valores '01', '02'"
                ArrErr.Add("DSER  Clasificación de Gastos es diferente de los valores '01', '02'")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 8 for length only: any non-empty value passes. The caller passes the untrimmed
    ''' 10-character slice, so a field of spaces has length 10 and passes. The lookup against the
    ''' procedure tables happens in TipoClasificacionGastos, not here.
    ''' </summary>
    Public Function CodigoClasificacionGastos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Len(Valor) > 0 Then
                b = True
                Me.Pc_cod_clasi_gastos = Valor
            Else
                b = False
                Me.Pc_cod_clasi_gastos = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Código Clasificacion de Gastos No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = El Valor consignado no se encuentra registrado en el clasificador de gastos"
                ArrErr.Add("DSER  El Valor consignado no se encuentra registrado en el clasificador de gastos")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 9 by exact match against a closed list of two-letter codes. "NA" is accepted
    ''' here, and NumeroProfesionalResponsable then waives field 10 for it.
    ''' </summary>
    Public Function TipoProfesionalResponsable(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Valor = "CM" Or Valor = "CO" Or Valor = "CB" Or Valor = "CP" Or Valor = "TM" Or Valor = "CE" Or Valor = "CN" Or Valor = "OT" Or Valor = "NA" Then
                b = True
                Me.Pc_cod_resp_presta = Valor
            Else
                b = False
                Me.Pc_cod_resp_presta = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Tipo Profesional Responsable No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = El Valor consignado es diferente a ['CM','CO','CB','CP','TM','CE','CN','OT','NA']"
                ArrErr.Add("DSER  El Valor consignado es diferente a ['CM','CO','CB','CP','TM','CE','CN','OT','NA']")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 10 against the type from field 9. For "NA", any value passes and an empty
    ''' string is stored instead, so a stored row never carries a number for that type. For every
    ''' other type, including one that failed field 9, only emptiness is tested. The 6-character
    ''' slice is not trimmed, so a field of blanks passes.
    ''' </summary>
    Public Function NumeroProfesionalResponsable(ByVal TipoProfe As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Not TipoProfe = "NA" Then 'Esta en 'NA' No aplicable
                If Len(Valor) > 0 Then
                    b = True
                    Me.Pc_nro_resp_presta = Valor
                Else
                    b = False
                    Me.Pc_nro_resp_presta = Valor
                    Me.pDESCRIPCION = "Procedimientos y Servicios = Número Prefesional Responsable no Valido"
                    Me.pOBSERVACIONES = "Procedimientos y Servicios = El Valor consignado es nulo o esta en blanco"
                    ArrErr.Add("DSER  El Valor consignado es nulo o esta en blanco")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                End If
            Else
                b = True
                'No se sigue la regla, dado que el Profesional Responsable esta = 'NA' y el Nº responsable Debe estar nulo o vacio para continuar
                Me.Pc_nro_resp_presta = ""  'Asigne Nulo, para que no se genere un Error 
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The input is expected as an 8-character yyyyMMdd value. The slices (0,4), (4,2) and (6,2)
    ''' hold only when Length is 8. A value shorter than 6 characters makes Substring throw. Any
    ''' failure, a slice that is not numeric included, queues the message for the field.
    ''' </summary>
    Public Function FechaProeceServiComplementario(ByVal FechaInicioAtencion As String, ByVal Fecha As String, ByVal iCampo As Integer) As Boolean
        Dim b As Boolean = False
        Dim FechaOK As String
        Try
            If IsNumeric(Trim(Fecha.Substring(0, 4))) Then
                Dim Año As Integer = Int32.Parse(Trim(Fecha.Substring(0, 4)))
                If IsNumeric(Trim(Fecha.Substring(4, Fecha.Length - 6))) Then
                    Dim Mes As Integer = Int32.Parse(Trim(Fecha.Substring(4, Fecha.Length - 6)))
                    If IsNumeric(Trim(Fecha.Substring(6, Fecha.Length - 6))) Then
                        Dim Dia As Integer = Int32.Parse(Trim(Fecha.Substring(6, Fecha.Length - 6)))

                        ' Joining the parsed numbers drops leading zeros, so a month slice of "03"
                        ' becomes 3. IsDate then rejects impossible combinations, such as month 13
                        ' or day 31 in a 30-day month.
                        FechaOK = Año & "/" & Mes & "/" & Dia
                        If IsDate(FechaOK) Then
                            ' Compares the raw texts as strings. This orders dates correctly only
                            ' while both are 8-character yyyyMMdd values.
                            If Fecha >= FechaInicioAtencion Then
                                b = True
                                Me.Pc_fec_proce_comple = Fecha
                            End If
                        End If
                    End If
                End If
            End If
            ' Every failure, whether of format or of order, queues the same text about the date
            ' being earlier than the start of care.
            If Not b Then
                Me.Pc_fec_proce_comple = Fecha
                Me.pDESCRIPCION = "Procedimientos y Servicios = Fecha no Valida"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = Fecha del procedimiento es Menor a la Fecha Inicio Atención"
                ArrErr.Add("DSER  Fecha del procedimiento es Menor a la Fecha Inicio Atención")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Fecha)
            End If
            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 12 by exact match against "01" to "06" and "99". The same set decides how
    ''' NumeroDocumentoAutorizacion treats field 13.
    ''' </summary>
    Public Function TipoDocumentoAutorizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "99" Then
                b = True
                Me.Pc_cod_doc_autori_presta = Valor
            Else
                b = False
                Me.Pc_cod_doc_autori_presta = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Documento de Autorización No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = El valor ingresado es diferente a ['01','02','03',04','05','06','99'] "
                ArrErr.Add("DSER  El valor ingresado es diferente a ['01','02','03',04','05','06','99']")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 13 against the type in Documento. Type "99" always passes and stores an empty
    ''' string, whatever Valor holds. Types "01" to "06" accept any non-empty Valor. Any other type
    ''' fails here too, so an invalid field 12 produces two error rows. Valor is not trimmed, so a
    ''' padded blank field counts as non-empty.
    ''' </summary>
    Public Function NumeroDocumentoAutorizacion(ByVal Documento As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim b As Boolean = False
        Try
            '-Valida la regla, si el Documento de Autorizacion es igual a '99'
            If Documento = "99" Then
                b = True
                Me.Pc_nro_autoriza = ""
            Else    'Sino es '99'
                If Documento = "01" Or Documento = "02" Or Documento = "03" Or Documento = "04" Or Documento = "05" Or Documento = "06" Then
                    If Not Valor = "" Then
                        b = True
                        Me.Pc_nro_autoriza = Valor
                    Else
                        b = False
                        Me.Pc_nro_autoriza = Valor
                        Me.pDESCRIPCION = "Número Documento de Autorización No Valido"
                        Me.pOBSERVACIONES = "Número Documento de Autorización No Valido"
                        ArrErr.Add("DSER  Número Documento de Autorización No Valido")
                        ArrErrCampo.Add(iCampo)
                        ArrErrDato.Add(Valor)
                    End If
                Else
                    b = False
                    Me.Pc_nro_autoriza = Valor
                    Me.pDESCRIPCION = "Número Documento de Autorización No Valido"
                    Me.pOBSERVACIONES = "Número Documento de Autorización No Valido"
                    ArrErr.Add("DSER  Número Documento de Autorización No Valido")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                End If
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 14. Characters other than "." and " " must be numeric, and there is no length
    ''' or decimal-point rule. So "0000001", " 12.5" and an empty string all pass, while "1,5" or
    ''' "-1" fail.
    ''' </summary>
    Public Function NumeroVecesServicioPresta(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim i As Integer = 0
        Dim b As Boolean = False

        Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
        While enum1.MoveNext
            letra = enum1.Current
            If Not letra = "." And Not letra = " " Then
                '-Valida que los carateres evaluados sean solo Numéricos
                If Not Char.IsNumber(letra) Then
                    i += 1
                End If
            End If
        End While

        If i > 0 Then
            b = False
            Me.Pi_nro_veces_servpresta = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Número de Veces que se brindo servicio complementario no valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Número de Veces que se brindo servicio complementario no valido"
            ArrErr.Add("DSER  Número de Veces que se brindo servicio complementario no valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pi_nro_veces_servpresta = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Checks field 15 as a 14-character amount with two decimals. It passes only when the length
    ''' is 14, the character at index 11 (Len - 3) is ".", the last two characters are digits, and
    ''' every other character is a digit, ".", " " or "-". For example, "00000000123.45" passes,
    ''' "00000000123.4 " fails because of the space among the decimals, and "123.45" fails on
    ''' length.
    ''' </summary>
    Public Function MontoUnitarioSinImpuestos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim i As Int32 = 0
        Dim b As Boolean = False


        If Len(Valor) = 14 Then
            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
            While enum1.MoveNext
                letra = enum1.Current
                If Not letra = "." Then
                    If Not letra = " " Then
                        If Not letra = "-" Then
                            '-Valida que los carateres evaluados sean solo Numéricos
                            If Not Char.IsNumber(letra) Then
                                i += 1
                            End If
                        End If
                    End If
                End If
            End While


            'Valida que el antepenultimo caracter sea un '.'
            If Not (Valor.Substring(Len(Valor) - 3, 1)) = "." Then
                i += 1
            End If


            Dim x As Integer = 0
            ' This loop adds what the scan above lets through: a " " or "-" among the two decimals
            ' counts as a problem here.
            Dim sDato As String = Valor.Substring(Len(Valor) - 2, 2)
            Dim sCaracter As String
            For x = 0 To sDato.Length - 1
                sCaracter = sDato(x)
                If Not (sCaracter) = "." Then
                    If Not Char.IsNumber(sCaracter) Then
                        i += 1
                    End If
                End If
            Next
        End If
        If Len(Valor) <> 14 Then i += 1

        '-Valida que los caracteres evaluados sean solo Numéricos
        If i > 0 Then
            b = False
            Me.Pf_monto_unitario = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Monto Unitario sin Impuestos no Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Monto Unitario sin Impuestos, no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.'"
            ArrErr.Add("DSER  Monto Unitario sin Impuestos, no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pf_monto_unitario = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Uses the layout of MontoUnitarioSinImpuestos for field 16, except that "-" is not excluded
    ''' from the scan. So "-0000000123.45" fails here, while the same text passes in fields 15, 17
    ''' and 18.
    ''' </summary>
    Public Function PagoServiciosProcedimientos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim i As Int32 = 0
        Dim b As Boolean = False


        If Len(Valor) = 14 Then
            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
            While enum1.MoveNext
                letra = enum1.Current
                '-Valida que los carateres evaluados sean solo Numéricos
                If Not letra = "." Then
                    If Not letra = " " Then
                        If Not Char.IsNumber(letra) Then
                            i += 1
                        End If
                    End If
                End If
            End While


            'Valida que el antepenultimo caracter sea un '.'
            If Not (Valor.Substring(Len(Valor) - 3, 1)) = "." Then
                i += 1
            End If


            Dim x As Integer = 0
            Dim sDato As String = Valor.Substring(Len(Valor) - 2, 2)
            Dim sCaracter As String
            For x = 0 To sDato.Length - 1
                sCaracter = sDato(x)
                If Not (sCaracter) = "." Then
                    If Not Char.IsNumber(sCaracter) Then
                        i += 1
                    End If
                End If
            Next
        End If
        If Len(Valor) <> 14 Then i += 1

        '-Valida que los caracteres evaluados sean solo Numéricos
        If i > 0 Then
            b = False
            Me.Pf_pago_serv_comple = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Pago Por Procedimientos y Servicios Complementarios No Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Pago Por Procedimientos y Servicios Complementarios, no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.'"
            ArrErr.Add("DSER  Pago Por Procedimientos y Servicios Complementarios, no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pf_pago_serv_comple = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Applies exactly the MontoUnitarioSinImpuestos rules to field 17, including the "-"
    ''' exclusion: length 14, "." at index 11, and digits in the last two places.
    ''' </summary>
    Public Function MontoCubiertoServicosProceComplementarios(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim i As Int32 = 0
        Dim b As Boolean = False


        If Len(Valor) = 14 Then
            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
            While enum1.MoveNext
                letra = enum1.Current
                If Not letra = "." Then
                    If Not letra = " " Then
                        If Not letra = "-" Then
                            '-Valida que los carateres evaluados sean solo Numéricos
                            If Not Char.IsNumber(letra) Then
                                i += 1
                            End If
                        End If
                    End If
                End If
            End While


            'Valida que el antepenultimo caracter sea un '.'
            If Not (Valor.Substring(Len(Valor) - 3, 1)) = "." Then
                i += 1
            End If


            Dim x As Integer = 0
            Dim sDato As String = Valor.Substring(Len(Valor) - 2, 2)
            Dim sCaracter As String
            For x = 0 To sDato.Length - 1
                sCaracter = sDato(x)
                If Not (sCaracter) = "." Then
                    If Not Char.IsNumber(sCaracter) Then
                        i += 1
                    End If
                End If
            Next
        End If
        If Len(Valor) <> 14 Then i += 1

        '-Valida que los caracteres evaluados sean solo Numéricos
        If i > 0 Then
            b = False
            Me.Pf_monto_cubre_servproc_comple = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Monto Cubierto Procedimientos y Servicios Complementarios No Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Monto Cubierto Procedimientos y Servicios Complementarios , no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.'"
            ArrErr.Add("DSER  Monto Cubierto Procedimientos y Servicios Complementarios , no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.'")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pf_monto_cubre_servproc_comple = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Applies the same rules as MontoUnitarioSinImpuestos to field 18. Only the messages differ:
    ''' all three texts quote the value between bars.
    ''' </summary>
    Public Function MontoNoCubiertoServicosProceComplementarios(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim i As Int32 = 0
        Dim b As Boolean = False


        If Len(Valor) = 14 Then
            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
            While enum1.MoveNext
                letra = enum1.Current
                If Not letra = "." Then
                    If Not letra = " " Then
                        If Not letra = "-" Then
                            '-Valida que los carateres evaluados sean solo Numéricos
                            If Not Char.IsNumber(letra) Then
                                i += 1
                            End If
                        End If
                    End If
                End If
            End While


            'Valida que el antepenultimo caracter sea un '.'
            If Not (Valor.Substring(Len(Valor) - 3, 1)) = "." Then
                i += 1
            End If


            Dim x As Integer = 0
            Dim sDato As String = Valor.Substring(Len(Valor) - 2, 2)
            Dim sCaracter As String
            For x = 0 To sDato.Length - 1
                sCaracter = sDato(x)
                If Not (sCaracter) = "." Then
                    If Not Char.IsNumber(sCaracter) Then
                        i += 1
                    End If
                End If
            Next
        End If
        If Len(Valor) <> 14 Then i += 1

        '-Valida que los caracteres evaluados sean solo Numéricos
        If i > 0 Then
            b = False
            Me.Pf_monto_nocubre_serv_comple = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Monto No Cubierto Procedimientos y Servicios Complementarios No Valido. Monto=|" & Valor & "|"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Monto No Cubierto Procedimientos y Servicios Complementarios  , no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.' (punto decimal). Monto=|" & Valor & "|"
            ArrErr.Add("DSER  Monto No Cubierto Procedimientos y Servicios Complementarios  , no corresponde al rango Númerico [0-9] o el Antepenultimo caracter no es '.' (punto decimal). Monto=|" & Valor & "|")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pf_monto_nocubre_serv_comple = Valor
        End If

        Return b
    End Function
    ''' <summary>
    ''' Checks field 19 for emptiness only. ValidarProcedimientosServicios does not read this field
    ''' from the line and passes a fixed text unless a correction row supplies another, so in
    ''' practice it fails only on an empty correction.
    ''' </summary>
    Public Function CodigoCatalogoEstandar(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Len(Valor) > 0 Then
                b = True
                Me.Pc_cod_cata_esta_proce = Valor
            Else
                b = False
                Me.Pc_cod_cata_esta_proce = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Catalogo Estandar  No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = Codigo catalogo estandar No valido"
                ArrErr.Add("DSER  Procedimientos y Servicios = Codigo catalogo estandar No valido")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 20 for emptiness only; this method makes no lookup. The caller passes the
    ''' untrimmed 7-character slice, so a field of blanks passes, and only a line that ends before
    ''' that position yields an empty value.
    ''' </summary>
    Public Function DiagnosticoAsociado(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Len(Valor) > 0 Then
                b = True
                Me.Pc_cod_diagnostico = Valor
            Else
                b = False
                Me.Pc_cod_diagnostico = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Diagnostico Asociado No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = Diagnostico consignado no se encuentra registrado en la tabla de Diagnosticos"
                ArrErr.Add("DSER Diagnostico consignado no se encuentra registrado en la tabla de Diagnosticos")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 21 by exact match against "01" to "05" and "99". The value goes on to the
    ''' checks of fields 22 to 25 unchanged, whether or not it passed here. When it is "99", fields
    ''' 22 and 23 skip their own checks and store empty strings.
    ''' </summary>
    Public Function TipoDocumentoSustentatorio(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "99" Then
                b = True
                Me.Pc_cod_doc_sustenta_comple = Valor
            Else
                b = False
                Me.Pc_cod_doc_sustenta_comple = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Documento Sustentatorio No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = El Valor consignado es diferente a ['01','02','03','04','05','99']"
                ArrErr.Add("DSER  El Valor consignado es diferente a ['01','02','03','04','05','99']")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 22. With type "99" the value is ignored and an empty string is stored.
    ''' Otherwise every character except "-" must be numeric, spaces included, so the 11-character
    ''' slice must be filled: "00012345678" passes, while "12345678   " fails on its padding. An
    ''' empty value passes, because the scan finds nothing.
    ''' </summary>
    Public Function NumeroDocumentoSustentatorio(ByVal TipoDocSustenta As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim b As Boolean = False
        Dim i As Integer = 0

        '-Valida que el tipo de documento sustentatorio no sea = 99
        If TipoDocSustenta = "99" Then
            b = True
            Me.Pc_nro_doc_sustenta_comple = ""
        Else
            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
            While enum1.MoveNext
                letra = enum1.Current
                If Not letra = "-" Then
                    '-Valida que los carateres evaluados sean solo Numéricos
                    If Not Char.IsNumber(letra) Then
                        i += 1
                    End If
                End If
            End While
        End If

        If i > 0 Then
            b = False
            Me.Pc_nro_doc_sustenta_comple = Valor
            Me.pDESCRIPCION = "Procedimientos y Servicios = Número Documento Pago Sustentatorio No Valido"
            Me.pOBSERVACIONES = "Procedimientos y Servicios = Número Documento Pago Sustentatorio no pertenece al rango numerico [0-9]"
            ArrErr.Add("DSER  Número Documento Pago Sustentatorio no pertenece al rango numerico [0-9]")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            b = True
            Me.Pc_nro_doc_sustenta_comple = Valor

        End If

        Return b
    End Function
    ''' <summary>
    ''' Checks field 23, the RUC of the external provider, with the same 11-digit rule as
    ''' RucEntidadFactura. When the supporting document type is "99", the value passes without any
    ''' check and an empty string is stored. Both handlers only rethrow.
    ''' </summary>
    Public Function RucPrestadorServicoProc(ByVal TipoDocumento As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim i As Int32 = 0
            Dim letra As String = ""
            Dim b As Boolean = False
            Try
                If TipoDocumento = "99" Then
                    If TipoDocumento = "99" Then
                        b = True
                        Me.Pc_nro_ruc_presta_serv_comple = ""
                    End If
                Else
                    If Not Valor Is Nothing Or Not Valor = "" Then
                        If Len(Valor) = 11 Then
                            Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
                            While enum1.MoveNext
                                letra = enum1.Current
                                '-Valida que los carateres evaluados sean solo Numéricos
                                If Not Char.IsNumber(letra) Then
                                    i += 1
                                End If
                            End While
                        End If
                    End If
                    If Len(Valor) <> 11 Then i += 1

                    If i = 0 Then
                        b = True
                        Me.Pc_nro_ruc_presta_serv_comple = Valor
                    Else
                        b = False
                        Me.Pc_nro_ruc_presta_serv_comple = Valor
                        Me.pDESCRIPCION = "Procedimientos y Servicios = Número de Ruc del Prestador del Servicio No Valido"
                        Me.pOBSERVACIONES = "Procedimientos y Servicios = El valor consignado no pertenece al rango numerico [0-9], o la longitud del valor es menor a 11 caracteres"
                        ArrErr.Add("DSER El valor consignado no pertenece al rango numerico [0-9], o la longitud del valor es menor a 11 caracteres")
                        ArrErrCampo.Add(iCampo)
                        ArrErrDato.Add(Valor)
                    End If
                End If

                Return b
            Catch ex As Exception
                Throw ex
            End Try
        Catch exc As Exception
            Throw exc
        End Try
    End Function
    ''' <summary>
    ''' Checks field 24 only when the supporting document type is "07". The value then needs "." as
    ''' its third character from the end, two digits after it, and only digits, "." or " "
    ''' elsewhere, with no fixed length. A value shorter than 3 characters makes Substring throw,
    ''' and the exception leaves the method. Every other type, "99" included, passes and stores an
    ''' empty string, discarding Valor.
    ''' </summary>
    Public Function Cancelado1(ByVal TipoDocSustenta As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim b As Boolean = False
        Dim i As Integer = 0

        Try
            If TipoDocSustenta = "07" Then  'Boleta de Venta
                Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
                While enum1.MoveNext
                    letra = enum1.Current
                    '-Valida que los carateres evaluados sean solo Numéricos
                    If letra = "." Or letra = " " Then
                        '-Excluye el caraceter '.'
                    Else
                        If Not Char.IsNumber(letra) Then
                            i += 1
                        End If
                    End If
                End While
                If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                    i += 1
                End If

                'Desde este punto se verifica que el valor tenga numeros excepto el punto
                Dim x As Int32 = 0
                Dim sDato As String = Valor.Substring(Len(Valor) - 2, 2)
                Dim sCaracter As String
                For x = 0 To sDato.Length - 1
                    sCaracter = sDato(x)
                    If Not (sCaracter) = "." Then
                        If Not Char.IsNumber(sCaracter) Then
                            i += 1
                        End If
                    End If
                Next

                If i > 0 Then
                    b = False
                    Me.Pf_nro_cancela1 = Valor
                    Me.pDESCRIPCION = "Procedimientos y Servicios = Monto Cancelado 1 No Valido"
                    Me.pOBSERVACIONES = "Procedimientos y Servicios = El valor consignado no pertenece al rango numerico [0-9], o el antepenultimo caracter  es diferente a '.'"
                    ArrErr.Add("DSER  El valor consignado no pertenece al rango numerico [0-9], o el antepenultimo caracter  es diferente a '.'")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                Else
                    b = True
                    Me.Pf_nro_cancela1 = Valor

                End If
            Else
                If TipoDocSustenta = "99" Then
                    b = True
                    Me.Pf_nro_cancela1 = ""
                Else
                    b = True
                    Me.Pf_nro_cancela1 = ""
                End If
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Applies the same rules as Cancelado1 to field 25. It writes the backing field
    ''' nf_nro_cancela2 directly, which has the same effect as going through Pf_nro_cancela2.
    ''' </summary>
    Public Function Cancelado2(ByVal TipoDocSustenta As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim letra As String
        Dim b As Boolean = False
        Dim i As Integer = 0

        Try
            If TipoDocSustenta = "07" Then  'Boleta de Venta
                Dim enum1 As System.Collections.IEnumerator = Valor.ToCharArray.GetEnumerator
                While enum1.MoveNext
                    letra = enum1.Current
                    '-Valida que los carateres evaluados sean solo Numéricos
                    If letra = "." Or letra = " " Then
                        '-Excluye el caraceter '.'
                    Else
                        If Not Char.IsNumber(letra) Then
                            i += 1
                        End If
                    End If
                End While
                If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                    i += 1
                End If

                'Desde este punto se verifica que el valor tenga numeros excepto el punto
                Dim x As Int32 = 0
                Dim sDato As String = Valor.Substring(Len(Valor) - 2, 2)
                Dim sCaracter As String
                For x = 0 To sDato.Length - 1
                    sCaracter = sDato(x)
                    If Not (sCaracter) = "." Then
                        If Not Char.IsNumber(sCaracter) Then
                            i += 1
                        End If
                    End If
                Next

                If i > 0 Then
                    b = False
                    Me.nf_nro_cancela2 = Valor
                    Me.pDESCRIPCION = "Procedimientos y Servicios = Monto Cancelado 2 No Valido"
                    Me.pOBSERVACIONES = "Procedimientos y Servicios = El valor consignado no pertenece al rango numerico [0-9], o el antepenultimo caracter  es diferente a '.'"
                    ArrErr.Add("DSER  El valor consignado no pertenece al rango numerico [0-9], o el antepenultimo caracter  es diferente a '.'")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                Else
                    b = True
                    Me.nf_nro_cancela2 = Valor
                End If
            Else
                If TipoDocSustenta = "99" Then
                    b = True
                    Me.nf_nro_cancela2 = ""
                Else
                    b = True
                    Me.nf_nro_cancela2 = ""
                End If
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 26 and translates it. It relies on the flags TipoClasificacionGastos set for
    ''' the same line, so it must run after field 7. When the chosen path's lookup succeeded, the
    ''' rubro is mapped to a payment concept, and the mapped code, not the input, is stored for the
    ''' output row. When field 7 took neither path, both flags are False, and the method returns
    ''' False without queuing a message or storing anything; that line has already queued field 7's
    ''' own message.
    ''' </summary>
    Public Function CodigoRubro(ByVal Valor As String, ruc_cli As String, cod_proc As String, ByVal iCampo As Integer) As Boolean
        Dim b As Boolean = False
        Dim xres As String

        Try
            If Len(Valor) > 0 Then
                If Me.propBTipoClasifGastoTEDEF = True Then
                    If Me.propBTipoClasifGastoTEDEF_OK = True Then
                        ' getConceptoPagoLP answers "0|" followed by the code, or "0| " when the
                        ' procedure returns null. Mid from position 3 strips the prefix, so "0|12"
                        ' gives "12", while "0| " gives a blank that fails below.
                        xres = Me.getConceptoPagoLP(Valor)
                        If Mid(xres, 1, 1) = "0" Then
                            xres = Mid(xres, 3)
                            If Trim(xres) <> "" Then
                                b = True
                                Me.nc_nro_rubro_servi = xres
                            Else
                                b = False
                                Me.nc_nro_rubro_servi = Valor
                                Me.pDESCRIPCION = "Procedimientos y Servicios = Codigo de Rubro No existe en tabla de equivalencia TEDEF - LP."
                                Me.pOBSERVACIONES = "Procedimientos y Servicios = Codigo de Rubro No existe en tabla de equivalencia TEDEF - LP."
                                ArrErr.Add("DSER  Codigo de Rubro No existe en tabla de equivalencia TEDEF - LP. Rubro TEDEF=|" + Trim(Valor) + "|. O hay un error al consultar las equivalencias de Rubros.")
                                ArrErrCampo.Add(iCampo)
                                ArrErrDato.Add(Valor)
                            End If
                        Else
                            b = False
                            Me.nc_nro_rubro_servi = Valor
                            Me.pDESCRIPCION = "Procedimientos y Servicios = Problemas al cargar equivalencia de Rubro TEDEF - LP."
                            Me.pOBSERVACIONES = "Procedimientos y Servicios = Problemas al cargar equivalencia de Rubro TEDEF - LP."
                            ArrErr.Add("DSER  Problemas al cargar equivalencia de Rubro TEDEF - LP. Rubro TEDEF=|" + Trim(Valor) + "|. O hay un error al consultar las equivalencias de Rubros.")
                            ArrErrCampo.Add(iCampo)
                            ArrErrDato.Add(Valor)
                        End If
                    Else
                        ' Reached when field 7 was "01" but VEXISTE_Procedimento_Medico did not
                        ' return 1; in that case the rubro is never looked up.
                        b = False
                        Me.nc_nro_rubro_servi = Valor
                        Me.pDESCRIPCION = "Procedimientos y Servicios = Problemas al Validar Codigo de Rubro TEDEF - LP."
                        Me.pOBSERVACIONES = "Procedimientos y Servicios = Problemas al Validar Codigo de Rubro TEDEF - LP."
                        ArrErr.Add("DSER  Problemas al Validar Codigo de Rubro TEDEF - LP. Rubro TEDEF=|" + Trim(Valor) + "|.")
                        ArrErrCampo.Add(iCampo)
                        ArrErrDato.Add(Valor)
                    End If
                Else
                    ' The clinic path also translates through getConceptoPagoLP, the same
                    ' procedure as the TEDEF path. Only the error texts differ: here they quote
                    ' the clinic RUC and the procedure used in the lookup.
                    If Me.propBTipoClasifGastoCLINICA = True Then
                        If Me.propBTipoClasifGastoCLINICA_OK = True Then
                            xres = Me.getConceptoPagoLP(Valor)
                            If Mid(xres, 1, 1) = "0" Then
                                xres = Mid(xres, 3)
                                If Trim(xres) <> "" Then
                                    b = True
                                    Me.nc_nro_rubro_servi = xres
                                Else
                                    b = False
                                    Me.nc_nro_rubro_servi = Valor
                                    Me.pDESCRIPCION = "Procedimientos y Servicios = Codigo de Rubro No existe en tabla de equivalencia TEDEF - LP."
                                    Me.pOBSERVACIONES = "Procedimientos y Servicios = Codigo de Rubro No existe en tabla de equivalencia TEDEF - LP."
                                    ArrErr.Add("DSER  Codigo de Rubro No existe en tabla de equivalencia TEDEF - LP. Rubro TEDEF=|" + Trim(Valor) + "|. O hay un error al consultar las equivalencias de Rubros.")
                                    ArrErrCampo.Add(iCampo)
                                    ArrErrDato.Add(Valor)
                                End If
                            Else
                                b = False
                                Me.nc_nro_rubro_servi = Valor
                                Me.pDESCRIPCION = "Procedimientos y Servicios = Problemas al cargar equivalencia de Rubro Procedimiento_Medico (2) - LP"
                                Me.pOBSERVACIONES = "Procedimientos y Servicios = Problemas al cargar equivalencia de Rubro Procedimiento_Medico (2) - LP"
                                ArrErr.Add("DSER  Problemas al cargar equivalencia de Rubro Procedimiento_Medico - LP. Se usaron los datos de busqueda Clínica - RUC=|" + Trim(ruc_cli) + "|, Proced. Medico=|" + Trim(cod_proc) + "|")
                                ArrErrCampo.Add(iCampo)
                                ArrErrDato.Add(Valor)
                            End If
                        Else
                            b = False
                            Me.nc_nro_rubro_servi = Valor
                            Me.pDESCRIPCION = "Procedimientos y Servicios = Problemas al Validar Codigo de Rubro Procedimiento_Medico (2) - LP"
                            Me.pOBSERVACIONES = "Procedimientos y Servicios = Problemas al Validar Codigo de Rubro Procedimiento_Medico (2) - LP"
                            ArrErr.Add("DSER  Problemas al Validar Codigo de Rubro Procedimiento_Medico - LP. Se usaron los datos de busqueda Clínica - RUC=|" + Trim(ruc_cli) + "|, Proced. Medico=|" + Trim(cod_proc) + "|")
                            ArrErrCampo.Add(iCampo)
                            ArrErrDato.Add(Valor)
                        End If
                    End If
                End If
            Else
                'No se hallo Rubro en la Trama, no se ha enviado.
                b = False
                ' An empty rubro fails here whatever field 7 decided. Because the caller trims the
                ' slice, a blank field in the line ends up in this branch.
                Me.nc_nro_rubro_servi = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = No se ha encontrado Rubro en la Trama enviada."
                Me.pOBSERVACIONES = "Procedimientos y Servicios = No se ha encontrado Rubro en la Trama enviada."
                ArrErr.Add("DSER  No se ha encontrado Rubro en la Trama enviada. Codigo de Rubro=|" + Trim(Valor) + "|")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks field 27 by exact match against "A" or "D". The caller slices a single character, so
    ''' a line that ends too early yields an empty string and fails.
    ''' </summary>
    Public Function Cancelado3(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim b As Boolean = False
            If Valor = "A" Or Valor = "D" Then
                b = True
                Me.Pc_cod_cacenla3 = Valor
            Else
                b = False
                Me.Pc_cod_cacenla3 = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Monto Cancelado 3 no Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = El valor consignado es diferente de ['A','D']"
                ArrErr.Add("DSER  El valor consignado es diferente de ['A','D']")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes no field number. On failure it adds only the message to ArrErr, and nothing to
    ''' ArrErrCampo or ArrErrDato.
    ''' </summary>
    Public Function numeroRecepcion(ByVal Valor As String) As Boolean
        Try
            Dim b As Boolean = False
            If Len(Valor) > 0 Then
                b = True
                Me.Pc_nro_recep_eps = Valor
            Else
                b = False
                Me.Pc_nro_recep_eps = Valor
                Me.pDESCRIPCION = "Procedimientos y Servicios = Numero de Recepcion No Valido"
                Me.pOBSERVACIONES = "Procedimientos y Servicios = Numero de Recepcion No Valido"
                ArrErr.Add("DSER  Numero de Recepcion No Valido")
            End If

            Return b
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '*********************** Fin reglas de validación ******************************

    Public Function ValidarProcedimientosServicios(ByVal linea As String, ByVal b_clinica_trabaja_con_trama_9 As Boolean, ByVal iFila As Integer, Optional dRows() As DataRow = Nothing) As Boolean
        ' Validates one line. Each field is first sliced from its fixed position in the line, then
        ' replaced by the sDato of a correction row with the same iCampo, if dRows holds one.
        ' Every failing check adds 1 to xTErr. The order of calls matters: fields 1 and 2 come
        ' before bExisteClinica, 7 before 26, 9 before 10, 12 before 13, and 21 before 22 to 25. A
        ' clean line becomes one TProcedimiento row, and a failing line becomes one TError row per
        ' queued message.
        Try
            Dim xTErr As Integer = 0
            Dim i As Int32 = 0
            Dim sRUC As String = "", sSede As String = ""
            Dim drDatos As DataRow = Nothing
            Dim sDato As String = "", sProcedim As String = ""
            Dim sTipoDocSustenta As String = ""
            Dim sTipoProfesionalRespons As String = ""

            'Formatos de la Trama Versión 1.1 (1.1.1) como Versión 1.0  {Doc: 'Formato Trama TEDEF v1.0 (24-09-2013)', Doc: 'Formato Trama TEDEF v1.1.1 (04-10-2013)'}
            'Las Tramas: 
            '           - 1.0   No trabaja con 9 digitos
            '           - 1.1   trabaja con 9 digitos
            Dim j As Integer = CInt(IIf(b_clinica_trabaja_con_trama_9, 1, 0))   'Si la Clinica trabaja con Tramas con 9 digitos, j=1, caso contrario j=0

            sDato = Mid(linea, 1, 11) ' ruc de entidad responsable de la factura
            ' sRUC and sSede keep the values read from the line. A correction for field 1 or 2
            ' changes only sDato, so the classification lookup and the rubro messages use the
            ' values from the line; the clinic lookup uses the RUC and sede as checked.
            sRUC = sDato  'Para la impresión del reporte
            '===== E. Responsable de la Factura =========================================================
            If dRows IsNot Nothing Then
                ' ListaProcedimientos selected dRows for this line number only and sorted them by
                ' iCampo. Exit For keeps the first row that matches the field.
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 1 Then
                            sDato = drDatos.Item("sDato") ' ruc de entidad responsable de la factura
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not RucEntidadFactura(sDato, 1) Then xTErr += 1

            sDato = Mid(linea, 12, 5) 'sede de la entidad responsable de la factura
            sSede = Mid(linea, 12, 5) 'sede de la entidad responsable de la factura
            '===== E. Responsable Sede (code) ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 2 Then
                            sDato = drDatos.Item("sDato") ' sede de la entidad responsable de la factura
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Both checks store their value before bExisteClinica runs on the next statement, so
            ' the clinic lookup runs even when the RUC or the sede failed. A miss there is queued
            ' under field 1 as well, which can give field 1 two error rows.
            If Not SedeFActura(sDato, 2) Then xTErr += 1

            'Validar si existe Coincidencia de la Clinica en la DB
            If Not bExisteClinica(Me.Pc_nro_ruc_presta_servi, Me.Pc_nro_sede_presta_servi) Then xTErr += 1

            sDato = Mid(linea, 17, 2)
            '===== Tipo de documento de pago ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 3 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not TipoDocPago(sDato, 3) Then xTErr += 1

            sDato = Mid(linea, 19, 11)
            '===== Número de documento de pago y serie ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 4 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If


            ' TError's IDFACTURA column is filled from Pc_nro_doc_pago, so an error row shows
            ' field 4 raw when it failed and in normalized form when it passed.
            If Not NumeroDocPago(sDato, 4) Then xTErr += 1

            ' The correlatives are trimmed before checking, so a blank field reaches the validator
            ' as an empty string and passes.
            sDato = Trim(Mid(linea, 30, 5))
            '===== Número correlativo de la prestación ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 5 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not CorrelativoPrestacion(sDato, 5) Then xTErr += 1

            sDato = Trim(Mid(linea, 35, 3))
            '===== Número correlativo de servicio prestado ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 6 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not CorrelativoServiciosProc(sDato, 6) Then xTErr += 1

            sDato = Mid(linea, 38, 2) '38  Clasificación del Gasto
            sProcedim = Mid(linea, 40, 10) '40 Servicio Prestado (Code)
            '===== Servicio Prestado (code) y Clasificación del Gasto ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    ' Unlike the other fields, this loop has no Exit For and tests both fields 7
                    ' and 8 in every row, so when two corrections exist for the same field the
                    ' last matching row wins.
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 7 Then sDato = drDatos.Item("sDato") ' 38- Clasificación del Gasto
                        If drDatos.Item("iCampo") = 8 Then sProcedim = drDatos.Item("sDato") ' 40- Servicio Prestado (Code)
                    Next
                End If
            End If

            ' sProcedim carries field 8, or its correction, into this lookup and later into
            ' CodigoRubro's messages; the lookup trims it.
            If Not TipoClasificacionGastos(sDato, sRUC, sProcedim, 7) Then xTErr += 1
            '===== Servicio Prestado (code) ========================================================
            sDato = Mid(linea, 40, 10) 'Servicio Prestado (code)
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 8 Then
                            sDato = drDatos.Item("sDato") ' Servicio Prestado (code)
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not CodigoClasificacionGastos(sDato, 8) Then xTErr += 1

            sDato = Mid(linea, 50, 2) 'Tipo de responsable que requiere el procedimiento médico
            '===== Tipo de responsable que requiere el procedimiento médico ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 9 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Saved because NumeroProfesionalResponsable needs field 9's value when it checks
            ' field 10.
            sTipoProfesionalRespons = sDato
            If Not TipoProfesionalResponsable(sDato, 9) Then xTErr += 1

            sDato = Mid(linea, 52, 6) 'Número de responsable
            '===== Número de responsable ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 10 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not NumeroProfesionalResponsable(sTipoProfesionalRespons, sDato, 10) Then xTErr += 1

            sDato = Mid(linea, 58, 8) 'Fecha
            '===== Fecha ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 11 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Both arguments receive the same field 11 value, so the start-of-care comparison
            ' inside always holds and only the format decides. A line too short to give at least 6
            ' characters here can make the validator throw, which ends the whole file run.
            If Not FechaProeceServiComplementario(sDato, sDato, 11) Then xTErr += 1

            sDato = Mid(linea, 66, 2) 'Tipo de documento de autorización
            '===== Tipo de documento de autorización ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 12 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' The same variable is reused to carry field 12, the authorization document type, into
            ' the field 13 check. Field 9's value is not needed after field 10.
            sTipoProfesionalRespons = sDato
            If Not TipoDocumentoAutorizacion(sDato, 12) Then xTErr += 1

            sDato = Mid(linea, 68, 8 + j) 'Número de documento de autorización
            '===== Número de documento de autorización ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 13 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not NumeroDocumentoAutorizacion(sTipoProfesionalRespons, sDato, 13) Then xTErr += 1

            sDato = Mid(linea, 76 + j, 7) 'Número de veces que se brindo servicio complementario
            '===== Número de veces que se brindo servicio complementario ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 14 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not NumeroVecesServicioPresta(sDato, 14) Then xTErr += 1

            sDato = Mid(linea, 83 + j, 14) 'Monto Unitario sin Impuestos
            '===== Monto Unitario sin Impuestos ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 15 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not MontoUnitarioSinImpuestos(sDato, 15) Then xTErr += 1

            sDato = Mid(linea, 97 + j, 14) 'Pago de Servicios complementarios Externos
            '===== Pago de Servicios complementarios Externos ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 16 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not PagoServiciosProcedimientos(sDato, 16) Then xTErr += 1

            sDato = Mid(linea, 111 + j, 14) 'Monto Cubierto procedimientos complementarios
            '===== Monto Cubierto procedimientos complementarios ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 17 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not MontoCubiertoServicosProceComplementarios(sDato, 17) Then xTErr += 1

            sDato = Mid(linea, 125 + j, 14) 'Monto No Cubierto procedimientos complementarios
            '===== Monto No Cubierto procedimientos complementarios ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 18 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not MontoNoCubiertoServicosProceComplementarios(sDato, 18) Then xTErr += 1

            ' This field is not read from the line. The fixed text is used unless a correction row
            ' replaces it, so the five positions between field 18 and field 20 are never examined.
            sDato = "XXAS" 'Catalogo Estandar
            '===== Catalogo Estandar ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 19 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not CodigoCatalogoEstandar(sDato, 19) Then xTErr += 1

            sDato = Mid(linea, 144 + j, 7) 'Diagnostico Asociado
            '===== Diagnostico Asociado ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 20 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not DiagnosticoAsociado(sDato, 20) Then xTErr += 1

            sDato = Mid(linea, 151 + j, 2) 'Tipo de documento sustentatorio
            '===== Tipo de documento sustentatorio ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 21 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' sTipoDocSustenta holds the supporting document type. Fields 22 to 25 are all judged against
            ' it.
            sTipoDocSustenta = sDato 'se guarda el tipo de Documento de Pago sustentatorio
            If Not TipoDocumentoSustentatorio(sDato, 21) Then xTErr += 1

            sDato = Mid(linea, 153 + j, 11) 'Número de documento sustentatorio
            '===== Número de documento sustentatorio ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 22 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not NumeroDocumentoSustentatorio(sTipoDocSustenta, sDato, 22) Then xTErr += 1

            sDato = Mid(linea, 164 + j, 11) 'Ruc del prestador del servicio complementario externo
            '===== Ruc del prestador del servicio complementario externo ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 23 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not RucPrestadorServicoProc(sTipoDocSustenta, sDato, 23) Then xTErr += 1

            sDato = Mid(linea, 175 + j, 14) 'Cancelado1
            '===== Cancelado1 ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 24 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not Cancelado1(sTipoDocSustenta, sDato, 24) Then xTErr += 1


            sDato = Mid(linea, 189 + j, 14) 'Cancelado2
            '===== Cancelado2 ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 25 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not Cancelado2(sTipoDocSustenta, sDato, 25) Then xTErr += 1
            'Consulta de Rubro para el Reporte
            sDato = Trim(Mid(linea, 203 + j, 2))
            '===== Rubro ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 26 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            ' The rubro slice was trimmed, so a blank field arrives empty and is reported as
            ' absent from the line. This call must follow TipoClasificacionGastos, whose flags it
            ' reads.
            If Not CodigoRubro(sDato, sRUC, sProcedim, 26) Then xTErr += 1

            sDato = Mid(linea, 205 + j, 1) 'Cancelado3
            '===== Cancelado3 ========================================================
            If dRows IsNot Nothing Then
                If dRows.Length > 0 Then
                    For Each drDatos In dRows
                        If drDatos.Item("iCampo") = 27 Then
                            sDato = drDatos.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not Cancelado3(sDato, 27) Then xTErr += 1

            ' The reception number is not taken from the line; every valid row receives this fixed
            ' value.
            Pc_nro_recep_eps = "00000"

            If xTErr = 0 Then ' No hay errores en los datos definicion de Procedimientos y Servicios

                ' Reached only when every check passed. Each property then holds its validated
                ' value, in some fields rewritten: the document number without leading zeros, the
                ' rubro as mapped by getConceptoPagoLP, and empty strings where type "NA" or "99"
                ' waives a field. The last argument is the invoice key, the plain concatenation of
                ' RUC, sede, payment type and document number, for example "12345678901" + "00001"
                ' + "01" + "1-123".
                EstructuraProcedimientos(Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, _
                                         Pc_nro_tip_docpago, Pc_nro_doc_pago, _
                                         Pc_nro_correla_presta, Pc_nro_correla_serviproc, _
                                         Pc_nro_clasi_gastos, Pc_cod_clasi_gastos, _
                                         Pc_cod_resp_presta, Pc_nro_resp_presta, Pc_fec_proce_comple, _
                                         Pc_cod_doc_autori_presta, Pc_nro_autoriza, _
                                         Pi_nro_veces_servpresta, Pf_monto_unitario, _
                                         Pf_pago_serv_comple, Pf_monto_cubre_servproc_comple, _
                                         Pf_monto_nocubre_serv_comple, Pc_cod_cata_esta_proce, _
                                         Pc_cod_diagnostico, Pc_cod_doc_sustenta_comple, _
                                         Pc_nro_doc_sustenta_comple, Pc_nro_ruc_presta_serv_comple, _
                                         Pf_nro_cancela1, Pf_nro_cancela2, _
                                         Pc_nro_rubro_servi, Pc_cod_cacenla3, Pc_nro_recep_eps, _
                                         Pc_nro_ruc_presta_servi + Pc_nro_sede_presta_servi + Pc_nro_tip_docpago + Pc_nro_doc_pago)

                ' Set for each line. ListaProcedimientos combines these per-line results into a
                ' single result for the file.
                PValidaProcedimientos = 1
            Else

                For i = 0 To (ArrErr.Count - 1)
                    ' Each queued message becomes one TError row, and IDERROR is its 1-based
                    ' position within this line. DESCRIPCION takes pDESCRIPCION, which holds the
                    ' text of the last failure on the line, so every row of the line shares it.
                    ' The text of each individual error goes to OBSERVACIONES. A correlative that
                    ' is blank or not numeric, which may be the very error being reported, goes in
                    ' as 0. j is stored as n9Digitos.
                    EstructuraError((i + 1).ToString, Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago, Format(Now, "dd/MM/yyyy HH:mm:ss"), pDESCRIPCION, ArrErr(i).ToString, If(IsNumeric(Me.Pc_nro_correla_presta), CInt(Me.Pc_nro_correla_presta), 0), If(IsNumeric(Me.Pc_nro_correla_serviproc), CInt(Me.Pc_nro_correla_serviproc), 0), linea, j, iFila, CInt(ArrErrCampo(i)), ArrErrDato(i))
                Next

                PValidaProcedimientos = 0
                ' The lists live on the instance, so they are cleared right after the rows are
                ' written; without this, the next line would report these messages again. The
                ' success branch needs no clearing, because every validator that queues a message
                ' also returns False, which keeps xTErr above 0.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()

            End If

        Catch ex As Exception
            ' Appends the message to ProcedimientosServicios.txt in the application directory
            ' before rethrowing. ListaProcedimientos then logs the same exception again in its own
            ' handler.
            Dim ar As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\ProcedimientosServicios.txt", True)
            ar.WriteLine("ValidarProcedimientosServicios - Error: " & ex.Message)
            ar.Close()
            ar = Nothing
            Throw ex
        End Try
    End Function
    Public Function ListaProcedimientos(ByVal ruta As String, ByVal b_clinica_trabaja_con_trama_9 As Boolean, Optional tDatosCorregidos As DataTable = Nothing) As DataTable
        ' This reads the file line by line and validates each line. Line numbers start at 1 and
        ' serve as iFila both for selecting corrections and in TError. The return value is
        ' TProcedimiento, holding the valid rows. The local bSinErrores stays True until a line fails.
        Dim bSinErrores As Boolean = True
        Dim StreamRead As IO.StreamReader = Nothing
        Dim xCount As Integer = 0
        Dim linea As String
        Dim dRows() As DataRow = Nothing
        Try
            linea = ""
            StreamRead = IO.File.OpenText(ruta)
            ' At end of file, Peek returns -1, which still satisfies this condition. The loop
            ' actually ends when ReadLine returns Nothing and control jumps to finiy; the
            ' condition alone would stop only if the next character had code 1.
            Do While StreamRead.Peek() - 1 <> 0
                linea = StreamRead.ReadLine()
                'sin NULOS
                If Not linea Is Nothing Then
                    xCount += 1
                    If tDatosCorregidos IsNot Nothing Then
                        ' Corrections for this line are the rows whose iFila equals the line
                        ' number and whose OBSERVACIONES starts with "DSER ", the prefix of every
                        ' message this class queues. They are sorted by iCampo, so the per-field
                        ' loops meet them in field order. The line number is compared as quoted
                        ' text.
                        dRows = tDatosCorregidos.Select("iFila='" & CStr(xCount).Trim & "' AND OBSERVACIONES LIKE 'DSER %'", "iCampo ASC")
                    End If

                    ' Exceptions are not caught per line. A throw during validation ends the whole
                    ' run through the handler below, and the following lines are never read.
                    ValidarProcedimientosServicios(linea, b_clinica_trabaja_con_trama_9, xCount, dRows)

                    If Me.PValidaProcedimientos = 0 Then bSinErrores = False
                Else
                    GoTo finiy
                End If
            Loop
finiy:
            ' After a clean run the flag keeps the last line's value, 1. An empty file leaves it
            ' at whatever it held before the call, which is 0 on a new instance.
            If Not bSinErrores Then Me.PValidaProcedimientos = 0 'Hubo errores en el archivo

            ' If no line passed, the returned table has no columns at all, because
            ' EstructuraProcedimientos creates them with the first row. Error rows are fetched
            ' separately through ListaErrores.
            Return TProcedimiento
        Catch ex As Exception
            ' Any exception, including one raised while validating a single line, marks the whole
            ' file as failed before it is logged and rethrown.
            Me.PValidaProcedimientos = 0
            Dim ar As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\ProcedimientosServicios.txt", True)
            ar.WriteLine("ListaProcedimientos - Error: " & ex.Message)
            ar.Close()
            ar = Nothing
            Throw ex
        Finally
            ' The reader is closed on every path, including the jump to finiy and the rethrow.
            If StreamRead IsNot Nothing Then StreamRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the instance's TError table itself, not a copy. It has no columns if no line failed
    ''' on this instance.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Try
            Return TError
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Appends one row of 29 string columns to TProcedimiento. The columns are created on the first
    ''' call, detected by an empty column collection, so the first row fixes the table's shape for
    ''' the life of the instance. Every argument is converted with ToString, so a Nothing argument
    ''' would throw.
    ''' </summary>
    Public Sub EstructuraProcedimientos(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, _
                                        ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, _
                                        ByVal c_nro_correla_presta As String, ByVal c_nro_correla_serviproc As String, _
                                        ByVal c_nro_clasi_gastos As String, ByVal c_cod_clasi_gastos As String, _
                                        ByVal c_cod_resp_presta As String, ByVal c_nro_resp_presta As String, _
                                        ByVal c_fec_proce_comple As String, _
                                        ByVal c_cod_doc_autori_presta As String, _
                                        ByVal c_nro_autoriza As String, ByVal i_nro_veces_servpresta As String, _
                                        ByVal f_monto_unitario As String, _
                                        ByVal f_pago_serv_comple As String, ByVal f_monto_cubre_servproc_comple As String, _
                                        ByVal f_monto_nocubre_serv_comple As String, ByVal c_cod_cata_esta_proce As String, _
                                        ByVal c_cod_diagnostico As String, ByVal c_cod_doc_sustenta_comple As String, _
                                        ByVal c_nro_doc_sustenta_comple As String, ByVal c_nro_ruc_presta_serv_comple As String, _
                                        ByVal f_nro_cancela1 As String, ByVal f_nro_cancela2 As String, _
                                        ByVal c_nro_rubro_servi As String, ByVal c_cod_cacenla3 As String, _
                                        ByVal c_nro_recep_eps As String, ByVal idFactura As String)
        Try
            If TProcedimiento.Columns.Count = 0 Then
                TProcedimiento.Columns.Add("c_nro_ruc_presta_servi", GetType(String))
                TProcedimiento.Columns.Add("c_nro_sede_presta_servi", GetType(String))
                TProcedimiento.Columns.Add("c_nro_tip_docpago", GetType(String))
                TProcedimiento.Columns.Add("c_nro_doc_pago", GetType(String))
                TProcedimiento.Columns.Add("c_nro_correla_presta", GetType(String))
                TProcedimiento.Columns.Add("c_nro_correla_serviproc", GetType(String))
                TProcedimiento.Columns.Add("c_nro_clasi_gastos", GetType(String))
                TProcedimiento.Columns.Add("c_cod_clasi_gastos", GetType(String))
                TProcedimiento.Columns.Add("c_cod_resp_presta", GetType(String))
                TProcedimiento.Columns.Add("c_nro_resp_presta", GetType(String))
                TProcedimiento.Columns.Add("c_fec_proce_comple", GetType(String))
                TProcedimiento.Columns.Add("c_cod_doc_autori_presta", GetType(String))
                TProcedimiento.Columns.Add("c_nro_autoriza", GetType(String))
                TProcedimiento.Columns.Add("i_nro_veces_servpresta", GetType(String))
                TProcedimiento.Columns.Add("f_monto_unitario", GetType(String))
                TProcedimiento.Columns.Add("f_pago_serv_comple", GetType(String))
                TProcedimiento.Columns.Add("f_monto_cubre_servproc_comple", GetType(String))
                TProcedimiento.Columns.Add("f_monto_nocubre_serv_comple", GetType(String))
                TProcedimiento.Columns.Add("c_cod_cata_esta_proce", GetType(String))
                TProcedimiento.Columns.Add("c_cod_diagnostico", GetType(String))
                TProcedimiento.Columns.Add("c_cod_doc_sustenta_comple", GetType(String))
                TProcedimiento.Columns.Add("c_nro_doc_sustenta_comple", GetType(String))
                TProcedimiento.Columns.Add("c_nro_ruc_presta_serv_comple", GetType(String))
                TProcedimiento.Columns.Add("f_nro_cancela1", GetType(String))
                TProcedimiento.Columns.Add("f_nro_cancela2", GetType(String))
                TProcedimiento.Columns.Add("c_nro_rubro_servi", GetType(String))
                TProcedimiento.Columns.Add("c_cod_cacenla3", GetType(String))
                TProcedimiento.Columns.Add("c_nro_recep_eps", GetType(String))
                TProcedimiento.Columns.Add("idFactura", GetType(String))
            End If
            Dim dRow As DataRow = TProcedimiento.NewRow
            dRow("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            dRow("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            dRow("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            dRow("c_nro_doc_pago") = c_nro_doc_pago.ToString
            dRow("c_nro_correla_presta") = c_nro_correla_presta.ToString
            dRow("c_nro_correla_serviproc") = c_nro_correla_serviproc.ToString
            dRow("c_nro_clasi_gastos") = c_nro_clasi_gastos.ToString
            dRow("c_cod_clasi_gastos") = c_cod_clasi_gastos.ToString
            dRow("c_cod_resp_presta") = c_cod_resp_presta.ToString
            dRow("c_nro_resp_presta") = c_nro_resp_presta.ToString
            dRow("c_fec_proce_comple") = c_fec_proce_comple.ToString
            dRow("c_cod_doc_autori_presta") = c_cod_doc_autori_presta.ToString
            dRow("c_nro_autoriza") = c_nro_autoriza.ToString
            dRow("i_nro_veces_servpresta") = i_nro_veces_servpresta.ToString
            dRow("f_monto_unitario") = f_monto_unitario.ToString
            dRow("f_pago_serv_comple") = f_pago_serv_comple.ToString
            dRow("f_monto_cubre_servproc_comple") = f_monto_cubre_servproc_comple.ToString
            dRow("f_monto_nocubre_serv_comple") = f_monto_nocubre_serv_comple.ToString
            dRow("c_cod_cata_esta_proce") = c_cod_cata_esta_proce.ToString
            dRow("c_cod_diagnostico") = c_cod_diagnostico.ToString
            dRow("c_cod_doc_sustenta_comple") = c_cod_doc_sustenta_comple.ToString
            dRow("c_nro_doc_sustenta_comple") = c_nro_doc_sustenta_comple.ToString
            dRow("c_nro_ruc_presta_serv_comple") = c_nro_ruc_presta_serv_comple.ToString
            dRow("f_nro_cancela1") = f_nro_cancela1.ToString
            dRow("f_nro_cancela2") = f_nro_cancela2.ToString
            dRow("c_nro_rubro_servi") = c_nro_rubro_servi.ToString
            dRow("c_cod_cacenla3") = c_cod_cacenla3.ToString
            dRow("c_nro_recep_eps") = c_nro_recep_eps.ToString
            ' When no exact match exists, DataRow looks up columns by name without regard to case,
            ' so "idfactura" reaches the "idFactura" column.
            dRow("idfactura") = idFactura.ToString
            TProcedimiento.Rows.Add(dRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Appends one row to TError and creates its 15 columns on first use. The two correlatives
    ''' arrive as integers for Integer columns, and FECHAREGISTRO is text the caller has already
    ''' formatted. iFila, iCampo, sDato and OBSERVACIONES are the same column names
    ''' ListaProcedimientos filters correction rows by.
    ''' </summary>
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, _
                    ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
        Try
            If TError.Columns.Count = 0 Then
                TError.Columns.Add("FECHAREGISTRO", GetType(String))
                TError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", GetType(String))
                TError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", GetType(String))
                TError.Columns.Add("C_NRO_TIP_DOCPAGO", GetType(String))
                TError.Columns.Add("IDFACTURA", GetType(String))
                TError.Columns.Add("C_NRO_CORRE_PRESTA", GetType(Integer))
                TError.Columns.Add("C_NRO_CORRE_ATE", GetType(Integer))
                TError.Columns.Add("IDERROR", GetType(String))
                TError.Columns.Add("DESCRIPCION", GetType(String))
                TError.Columns.Add("OBSERVACIONES", GetType(String))
                TError.Columns.Add("LINEA_DE_DATOS", GetType(String))
                TError.Columns.Add("n9Digitos", GetType(Integer))
                TError.Columns.Add("iFila", GetType(Integer))
                TError.Columns.Add("iCampo", GetType(Integer))
                TError.Columns.Add("sDato", GetType(String))
            End If
            Dim dRow As DataRow = TError.NewRow
            dRow("IDERROR") = IDERROR.ToString
            dRow("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            dRow("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            dRow("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            dRow("IDFACTURA") = IDFACTURA.ToString
            dRow("FECHAREGISTRO") = FECHAREGISTRO.ToString
            dRow("DESCRIPCION") = DESCRIPCION.ToString
            dRow("OBSERVACIONES") = OBSERVACIONES.ToString
            ' The integers are written as text; on assignment, the DataRow converts them back to
            ' the Integer type of the column.
            dRow("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            dRow("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            dRow("LINEA_DE_DATOS") = sLinea
            dRow("n9Digitos") = n9Digitos
            dRow("iFila") = iFila
            dRow("iCampo") = iCampo
            dRow("sDato") = sDato

            TError.Rows.Add(dRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Calls VEXISTE_EN_Proced_EV with the clinic RUC and procedure code and returns its out value.
    ''' TipoClasificacionGastos treats 1 as a hit and any other value as a miss. On failure this
    ''' method raises propBErrores, appends to ProcedimientosServicios.txt, and rethrows.
    ''' </summary>
    Public Function ValidaExisteProc_EV(ByVal ruc_clinica As String, ByVal cod_proc As String, ByVal xsalida As Integer) As Integer
        Try
            '-Declara el Stored Procedure y los parametros a utilizar.
            Dim Cmd As OracleCommand = db.GetStoredProcCommand("VEXISTE_EN_Proced_EV")
            db.AddInParameter(Cmd, "ruc_cli", DbType.String, ruc_clinica)
            db.AddInParameter(Cmd, "codigo_proc", DbType.String, cod_proc)
            ' In the Enterprise Library AddOutParameter call, the fourth argument is the parameter
            ' size, so xsalida (0 from every caller here) sets a size, not a starting value. The
            ' result is read back by name after the call.
            db.AddOutParameter(Cmd, "xsalida", DbType.Int32, xsalida)
            '-Ejecuta la consulta
            db.ExecuteNonQuery(Cmd)
            ' GetParameterValue returns an Object, and the implicit conversion to Integer happens
            ' inside the Try. A null out value cannot convert, so it ends up in the handler.
            Return db.GetParameterValue(Cmd, "xsalida")
        Catch ex As Exception
            Dim ar As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\ProcedimientosServicios.txt", True)
            Me.propBErrores = True
            ar.WriteLine("ValidaExisteProc_EV - Error: " & ex.Message)
            ar.Close()
            ar = Nothing
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Follows the same pattern as ValidaExisteProc_EV for VEXISTE_Procedimento_Medico, passing
    ''' only the procedure code. Unlike ValidaExisteProc_EV, its handler does not touch
    ''' propBErrores.
    ''' </summary>
    Public Function ValidaExisteProcedimentos_Medicos(ByVal cod_proc As String, ByVal xsalida As Integer) As Integer
        Try
            '-Declara el Stored Procedure y los parametros a utilizar.
            Dim Cmd As OracleCommand = db.GetStoredProcCommand("VEXISTE_Procedimento_Medico")
            db.AddInParameter(Cmd, "codigo_proc", DbType.String, cod_proc)

            db.AddOutParameter(Cmd, "xsalida", DbType.Int32, xsalida)
            '-Ejecuta la consulta
            db.ExecuteNonQuery(Cmd)
            Return db.GetParameterValue(Cmd, "xsalida")
        Catch ex As Exception
            Dim ar As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\ProcedimientosServicios.txt", True)
            ar.WriteLine("ValidaExisteProcedimientos_Medicos - Error: " & ex.Message)
            ar.Close()
            ar = Nothing
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Maps a rubro to a payment concept through sp_GetConceptoPagoLP. A returned string always
    ''' starts with "0|": "0|" plus the concept when the out parameter has a value, or "0| " when it
    ''' is null. Errors are not encoded in the string; they are logged together with the rubro and
    ''' rethrown.
    ''' </summary>
    Public Function getConceptoPagoLP(ByVal Cod_Rubro_TEDEF As String) As String
        Dim Dato As String, Cmd As OracleCommand

        Try
            Cmd = db.GetStoredProcCommand("sp_GetConceptoPagoLP")
            Cod_Rubro_TEDEF = Trim(Cod_Rubro_TEDEF)
            ' Numeric input is reduced to its integer text, so "05" goes in as "5". A value that
            ' IsNumeric accepts but Int32.Parse does not, such as "1.5", throws and lands in the
            ' handler.
            If IsNumeric(Cod_Rubro_TEDEF) Then
                'Convirtiendo Dato (igual a '0009') a '9'
                Dim i As Integer = Int32.Parse(Cod_Rubro_TEDEF)
                Cod_Rubro_TEDEF = i.ToString.Trim
            End If

            db.AddInParameter(Cmd, "pCod_Rubro_TEDEF", DbType.String, Cod_Rubro_TEDEF)
            ' The out parameter is declared as Int16 with size 4. A non-null value comes back as a
            ' number, and ToString turns it into digits, so 12 becomes "0|12".
            db.AddOutParameter(Cmd, "pCod_Concepto_Pago_LP", DbType.Int16, 4)

            db.ExecuteNonQuery(Cmd)
            If IsDBNull(db.GetParameterValue(Cmd, "pCod_Concepto_Pago_LP")) Then
                Dato = "0| "
            Else
                Dato = "0|" + db.GetParameterValue(Cmd, "pCod_Concepto_Pago_LP").ToString()

            End If

            Return Dato
        Catch ex As Exception
            Dim ar As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\ProcedimientosServicios.txt", True)
            ar.WriteLine("getConceptoPagoLP - Rubro [" + Cod_Rubro_TEDEF + "] - Error: " & ex.Message)
            ar.Close()
            ar = Nothing
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Asks sp_GetConceptoProcedEV for the rubro tied to a clinic and a procedure, and answers in
    ''' the same "0|" form as getConceptoPagoLP: "0| " for null, otherwise "0|" followed by the out
    ''' text, which is declared as a string of size 4. Errors are logged with the RUC and the code,
    ''' then rethrown.
    ''' </summary>
    Public Function sp_GetConceptoProcedEV(ByVal ruc_clinica As String, ByVal cod_proc As String) As String
        Dim Dato As String
        Dim Cmd As OracleCommand = Nothing

        Try
            Cmd = db.GetStoredProcCommand("sp_GetConceptoProcedEV")
            db.AddInParameter(Cmd, "pRUC_CLINICA", DbType.String, ruc_clinica)
            db.AddInParameter(Cmd, "pCOD_PROC", DbType.String, cod_proc)
            db.AddOutParameter(Cmd, "pCOD_RUBRO", DbType.String, 4)

            db.ExecuteNonQuery(Cmd)
            If IsDBNull(db.GetParameterValue(Cmd, "pCOD_RUBRO")) Then
                Dato = "0| "
            Else
                Dato = "0|" + db.GetParameterValue(Cmd, "pCOD_RUBRO")

            End If

            Return Dato
        Catch ex As Exception
            Dim ar As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\ProcedimientosServicios.txt", True)
            ar.WriteLine("sp_GetConceptoProcedEV - Error al emitir Rubro exclusivo de Clínica - RUC=|" + ruc_clinica + "|, Cod. Proced. Med.=|" + cod_proc + "| - Error: " & ex.Message)
            ar.Close()
            ar = Nothing
            Throw ex
        End Try
    End Function
    Public Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        ' This delegates to Liquidaciones. On a miss it sets both texts and queues the message,
        ' under field 1 with the RUC as its data.
        Dim bOK As Boolean
        ' The RUC and sede passed in are the values RucEntidadFactura and SedeFActura stored,
        ' whether or not they were valid, so a malformed RUC also produces a clinic-not-found
        ' message.
        bOK = oLiq.bExisteClinica(cRuc, cSede)
        If bOK = False Then
            Me.pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" + cRuc + "|, Sede=|" + cSede + "|"
            Me.pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" + cRuc + "|, Sede=|" + cSede + "|"
            ArrErr.Add("DSER  La Clínica no esta registrada en la Base de Datos. RUC=|" + cRuc + "|, Sede=|" + cSede + "|")
            ArrErrCampo.Add(1)
            ArrErrDato.Add(cRuc)
        End If
        Return bOK
    End Function
End Class
