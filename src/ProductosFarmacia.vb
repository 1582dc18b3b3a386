' Validates a fixed-width pharmacy-product text file line by line and builds two DataTables, one
' of accepted product rows and one of error rows. ListaProductos reads the file and passes each
' line, with any corrected values for that line number, to ValidarProductosFarmacia. That method
' cuts sixteen fields by position, runs one check function per field plus a clinic lookup, and
' records the result. Each check stores the value it saw in a property whether it passes or not
' and, on failure, appends message, field number and value to three parallel lists. A line with no
' failures becomes a TProductos row; otherwise each collected error becomes a TError row, the
' lists are emptied, and PValidaProductos reports 1 or 0 for the last line and then for the whole
' file.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Configuration
Imports System.IO

Public Class ProductosFarmacia
    ''' <summary>
    ''' ArrErr, ArrErrCampo and ArrErrDato are filled together by every failing check, so one index
    ''' gives one error's message, field number (1 to 16) and raw value. The error loop in
    ''' ValidarProductosFarmacia relies on that alignment. Messages begin with "DFAR  ", the prefix
    ''' ListaProductos filters on when it picks corrections.
    ''' </summary>
    Dim ArrErr As New ArrayList             'DECLARACION DE COLECCIONES PARA LA CARGA DE LOS ERRORES
    Dim ArrErrCampo As New ArrayList
    Dim ArrErrDato As New ArrayList
    ''' <summary>
    ''' Used by bExisteClinica for the clinic lookup of each line.
    ''' </summary>
    Dim oLiq As New Liquidaciones
    ''' <summary>
    ''' Stays Nothing when the constructor cannot read the "Oracle" connection string or build the
    ''' database object; the first call to ValidaDiagnostico then raises instead of answering.
    ''' </summary>
    Public db As Database = Nothing
    '=============================================================
    '                   DECLARACION DE VARIABLES
    '=============================================================
    Private nc_nro_ruc_presta_servi As String
    ''' <summary>
    ''' Like the RUC field above, each of these holds the value last passed to its check, valid or
    ''' not, and is read back when the line's product row or error rows are built. Nothing resets
    ''' them between lines.
    ''' </summary>
    Private nc_nro_sede_presta_servi As String
    Private nc_nro_tip_docpago As String
    Private nc_nro_doc_pago As String
    Private nc_nro_correla_presta As String
    Private nc_cod_correla_produc As String
    Private nc_cod_tipo_prod As String
    Private nc_cod_producto As String
    ''' <summary>
    ''' The quantity and the amounts below are kept as the text that was read, spaces and points
    ''' included, not as numbers.
    ''' </summary>
    Private ni_cant_prod As String
    Private nf_monto_unit As String
    Private nf_cod_pago_prod As String
    Private nf_monto_cubre_prod_farma As String
    Private nf_monto_nocubre_prod_farma As String
    Private nc_cod_diagnostico As String
    Private nc_nro_ruc_farma As String
    Private nc_prod_exclu_igv As String
    Private nc_nro_recep_eps As String
    ''' <summary>
    ''' 1 after a line passes and 0 after it fails; ListaProductos then overwrites it with the
    ''' result for the whole file.
    ''' </summary>
    Private nValidaProductos As Integer

    ''' <summary>
    ''' Of these, the checks write pDESCRIPCION and pOBSERVACIONES, and each failing check
    ''' overwrites both, so after a failed line they hold the text of its last failure.
    ''' </summary>
    Private nIDFACTURA As String        'Declaracion de las variables de ERROR
    Private nFECHAREGISTRO As String
    Private nIDERROR As String
    Private nDESCRIPCION As String
    Private nOBSERVACIONES As String

    '============================================================================
    '                   PROPIEDADES
    '============================================================================
    Property Pc_nro_ruc_presta_servi() As String
        Get
            Pc_nro_ruc_presta_servi = nc_nro_ruc_presta_servi
        End Get
        Set(ByVal Valor As String)
            nc_nro_ruc_presta_servi = Valor
        End Set
    End Property
    Property Pc_nro_sede_presta_servi() As String
        Get
            Pc_nro_sede_presta_servi = nc_nro_sede_presta_servi
        End Get
        Set(ByVal Valor As String)
            nc_nro_sede_presta_servi = Valor
        End Set
    End Property
    Property Pc_nro_tip_docpago() As String
        Get
            Pc_nro_tip_docpago = nc_nro_tip_docpago
        End Get
        Set(ByVal Valor As String)
            nc_nro_tip_docpago = Valor
        End Set
    End Property
    ''' <summary>
    ''' After a successful NumeroDocPago this holds the normalised "serie-number" form without
    ''' leading zeros, e.g. "1-12345"; after a failure it holds the raw field as read.
    ''' </summary>
    Property Pc_nro_doc_pago() As String
        Get
            Pc_nro_doc_pago = nc_nro_doc_pago
        End Get
        Set(ByVal Valor As String)
            nc_nro_doc_pago = Valor
        End Set
    End Property
    Property Pc_nro_correla_presta() As String
        Get
            Pc_nro_correla_presta = nc_nro_correla_presta
        End Get
        Set(ByVal Valor As String)
            nc_nro_correla_presta = Valor
        End Set
    End Property
    Property Pc_cod_correla_produc() As String
        Get
            Pc_cod_correla_produc = nc_cod_correla_produc
        End Get
        Set(ByVal Valor As String)
            nc_cod_correla_produc = Valor
        End Set
    End Property
    Property Pc_cod_tipo_prod() As String
        Get
            Pc_cod_tipo_prod = nc_cod_tipo_prod
        End Get
        Set(ByVal Valor As String)
            nc_cod_tipo_prod = Valor
        End Set
    End Property
    Property Pc_cod_producto() As String
        Get
            Pc_cod_producto = nc_cod_producto
        End Get
        Set(ByVal Valor As String)
            nc_cod_producto = Valor
        End Set
    End Property
    ''' <summary>
    ''' Typed String despite the integer-style name; it holds the quantity text exactly as accepted
    ''' by CantidadProducto.
    ''' </summary>
    Property Pi_cant_prod() As String
        Get
            Pi_cant_prod = ni_cant_prod
        End Get
        Set(ByVal Valor As String)
            ni_cant_prod = Valor
        End Set
    End Property
    Property Pf_monto_unit() As String
        Get
            Pf_monto_unit = nf_monto_unit
        End Get
        Set(ByVal Valor As String)
            nf_monto_unit = Valor
        End Set
    End Property
    Property Pf_cod_pago_prod() As String
        Get
            Pf_cod_pago_prod = nf_cod_pago_prod
        End Get
        Set(ByVal Valor As String)
            nf_cod_pago_prod = Valor
        End Set
    End Property
    Property Pf_monto_cubre_prod_farma() As String
        Get
            Pf_monto_cubre_prod_farma = nf_monto_cubre_prod_farma
        End Get
        Set(ByVal Valor As String)
            nf_monto_cubre_prod_farma = Valor
        End Set
    End Property
    Property Pf_monto_nocubre_prod_farma() As String
        Get
            Pf_monto_nocubre_prod_farma = nf_monto_nocubre_prod_farma
        End Get
        Set(ByVal Valor As String)
            nf_monto_nocubre_prod_farma = Valor
        End Set
    End Property
    Property Pc_cod_diagnostico() As String
        Get
            Pc_cod_diagnostico = nc_cod_diagnostico
        End Get
        Set(ByVal Valor As String)
            nc_cod_diagnostico = Valor
        End Set
    End Property
    Property Pc_nro_ruc_farma() As String
        Get
            Pc_nro_ruc_farma = nc_nro_ruc_farma
        End Get
        Set(ByVal Valor As String)
            nc_nro_ruc_farma = Valor
        End Set
    End Property
    Property Pc_prod_exclu_igv() As String
        Get
            Pc_prod_exclu_igv = nc_prod_exclu_igv
        End Get
        Set(ByVal Valor As String)
            nc_prod_exclu_igv = Valor
        End Set
    End Property
    Property Pc_nro_recep_eps() As String
        Get
            Pc_nro_recep_eps = nc_nro_recep_eps
        End Get
        Set(ByVal Valor As String)
            nc_nro_recep_eps = Valor
        End Set
    End Property
    ''' <summary>
    ''' Written per line by ValidarProductosFarmacia and then for the whole file by ListaProductos,
    ''' so its meaning depends on which of the two ran last.
    ''' </summary>
    Property PValidaProductos() As Integer
        Get
            PValidaProductos = nValidaProductos
        End Get
        Set(ByVal Valor As Integer)
            nValidaProductos = Valor
        End Set
    End Property

    Property pIdFactura() As String '= EJ: ``RUCCLIENTE-SEDE-TIPODOCPAGO-NUMERODOCPAGO``
        Get
            pIdFactura = nIDFACTURA
        End Get
        Set(ByVal Valor As String)
            nIDFACTURA = Valor
        End Set
    End Property
    Property pFECHAREGISTRO() As String
        Get
            pFECHAREGISTRO = nFECHAREGISTRO
        End Get
        Set(ByVal Valor As String)
            nFECHAREGISTRO = Valor
        End Set
    End Property

    Property pIDERROR() As String '= Numero del Error
        Get
            pIDERROR = nIDERROR
        End Get
        Set(ByVal Valor As String)
            nIDERROR = Valor
        End Set
    End Property
    ''' <summary>
    ''' Never cleared, so after a passing line it still holds the description of the most recent
    ''' earlier failure.
    ''' </summary>
    Property pDESCRIPCION() As String '= Descripcion General del Error
        Get
            pDESCRIPCION = nDESCRIPCION
        End Get
        Set(ByVal Valor As String)
            nDESCRIPCION = Valor
        End Set
    End Property
    Property pOBSERVACIONES() As String '= Detalle explicativo del Error encontrado
        Get
            pOBSERVACIONES = nOBSERVACIONES
        End Get
        Set(ByVal Valor As String)
            nOBSERVACIONES = Valor
        End Set
    End Property

    '============================================================================================
    '                                    CONSTRUCTORES
    '============================================================================================
    Sub New()      'DESARROLLO DEL CONSTRUCTOR DE LA CLASE

        Dim _Config As Configuration = Nothing
        Try
            ' OpenExeConfiguration with the executable path opens that executable's own .config
            ' file.
            _Config = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            ' If the "Oracle" entry is missing, Item returns Nothing and the ConnectionString call
            ' on it raises, which the Catch below handles.
            db = New OracleDatabase(_Config.ConnectionStrings.ConnectionStrings.Item("Oracle").ConnectionString())

        Catch ex As Exception
            ' The error is shown to the user and not rethrown: construction still completes, with
            ' db left Nothing.
            MsgBox("Surgieron errores al intentar conectarse a la Base de Datos <ProductosFarmacia.Oracle>." + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Validador TEDEF")
        Finally
            ' Only clears the local reference to the configuration object.
            If (Not _Config Is Nothing) Then _Config = Nothing
        End Try

    End Sub

    '==================================================================================
    '                   TABLA PRODUCTOS FARMACIA
    '==================================================================================
    Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iError As Integer = 0
        Dim cCaracter As String = ""
        '-----------------------------------------------------------
        RucEntidadFactura = False
        ' Returns True only for exactly eleven numeric characters, e.g. "20123456789".
        ' "2012345678" (ten) adds one error for the length, and "2012345678A" adds one for the
        ' letter. Either way one message is recorded, however many characters are bad.
        Try
            '------------------------------------------
            If Valor = Nothing Or Valor = "" Then
            Else
                ' Only an 11-character value is checked for digits. A space inside it fails.
                If Len(Valor) = 11 Then
                    For Each cCaracter In Valor.ToCharArray
                        ' Char.IsNumber accepts any Unicode numeric character, not only 0 to 9, so
                        ' digits of other scripts also pass.
                        If Char.IsNumber(cCaracter) = False Then
                            iError += 1
                        End If
                    Next
                End If
            End If
            ' Nothing, empty or any other length fails as well.
            If Len(Valor) <> 11 Then iError += 1
            '------------------------------------------
            If iError = 0 Then
                RucEntidadFactura = True
                ' The RUC is stored in both branches, because the clinic lookup in
                ' ValidarProductosFarmacia reads it from the property whether or not this check
                ' passed.
                Pc_nro_ruc_presta_servi = Valor
            Else
                Pc_nro_ruc_presta_servi = Valor
                '-- Variables de Error -----------------------------------------------------------------
                pDESCRIPCION = "Número de Ruc no Valido"
                pOBSERVACIONES = "Número de Ruc no Valido"
                ArrErr.Add("DFAR  Número de Ruc no Valido")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                '---------------------------------------------------------------------------------------
                RucEntidadFactura = False
            End If
            '------------------------------------------
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Checks the five-character site the same way RucEntidadFactura checks the RUC: "00001"
    ''' passes, " 0001" fails once for the space, and "0001" fails once for the length. The stored
    ''' site, valid or not, is what the clinic lookup uses.
    ''' </summary>
    Function SedeFActura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim cCaracter As String
        Dim iError As Integer = 0
        '-----------------------------------------------------------
        SedeFActura = False
        ' Only a 5-character site is scanned; other lengths, empty or Nothing included, fail.
        If Len(Valor) = 5 Then
            ' ToCharArray is reached only when Len is 5, so a Nothing value goes straight to the
            ' length error instead of raising.
            For Each cCaracter In Valor.ToCharArray
                If Char.IsNumber(cCaracter) = False Then
                    iError = iError + 1
                End If
            Next
        End If
        If Len(Valor) <> 5 Then iError = iError + 1
        '-----------------------------------------------------------
        If iError > 0 Then
            SedeFActura = False
            '-- Variables de Error -----------------------------------------------------------------
            Pc_nro_sede_presta_servi = Valor
            pDESCRIPCION = "Sede No Valido"
            pOBSERVACIONES = "Sede No Valido"
            ArrErr.Add("DFAR  Número de Sede No Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        Else
            SedeFActura = True
            Pc_nro_sede_presta_servi = Valor
        End If

    End Function
    ''' <summary>
    ''' Accepts exactly the two-character codes "01" to "08"; "1", " 1" or "09" fail. The value is
    ''' stored either way and appears in every error row of the line.
    ''' </summary>
    Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        '-----------------------------------------------------------
        TipoDocPago = False
        '-----------------------------------------------------------
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" _
        Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            TipoDocPago = True
            Pc_nro_tip_docpago = Valor
        Else
            TipoDocPago = False
            Pc_nro_tip_docpago = Valor
            '-- Variables de Error -----------------------------------------------------------------
            pDESCRIPCION = "Tipo Documento Pago No Valido"
            pOBSERVACIONES = "Tipo Documento Pago No Valido"
            ArrErr.Add("DFAR  Tipo Documento Pago No Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        End If
        '-----------------------------------------------------------
    End Function
    ''' <summary>
    ''' For "001-0012345" the scan finds only digits and a hyphen, the hyphen is at position 4,
    ''' "001" parses as Short 1 and "0012345" as Integer 12345, so the stored value becomes
    ''' "1-12345". "0010012345" (no hyphen) and "-0012345678" (hyphen at position 1) fail.
    ''' </summary>
    Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iError As Integer
        Dim cCaracter As String
        ' NroSerie and NroDoc are Strings; assigning them the parsed Short and Integer turns the
        ' numbers back into text, which is what drops the leading zeros.
        Dim NroSerie, NroDoc As String
        Dim iPosGuion As Integer
        '-----------------------------------------------------------
        NumeroDocPago = False
        iError = 0
        ' Only an 11-character value is scanned, and hyphens may sit anywhere in it.
        If Len(Valor) = 11 Then
            For Each cCaracter In Valor.ToCharArray
                If cCaracter <> "-" Then
                    If Char.IsNumber(cCaracter) = False Then
                        iError += 1
                    End If
                End If
            Next
        End If
        ' Whatever the length, the value must hold a hyphen after the serie, the serie must fit a
        ' Short and the number after the hyphen an Integer, as they are parsed below.
        iPosGuion = InStr(Valor, "-")
        ' NumberStyles.None rejects signs, spaces and separators, so "01 -123" or "01-+123" fail.
        ' With a second hyphen, as in "01-12-345", the part after the first one does not parse. A
        ' serie above 32767 overflows Short and fails.
        If iPosGuion < 2 OrElse Not Short.TryParse(Mid(Valor, 1, iPosGuion - 1), Globalization.NumberStyles.None, Nothing, Nothing) OrElse Not Integer.TryParse(Mid(Valor, iPosGuion + 1), Globalization.NumberStyles.None, Nothing, Nothing) Then iError += 1
        '-----------------------------------------------------------
        If iError > 0 Then
            NumeroDocPago = False
            '-- Variables de Error -----------------------------------------------------------------
            Pc_nro_doc_pago = Valor
            pDESCRIPCION = "Número Documento Pago No Valido"
            pOBSERVACIONES = "Número Documento Pago No Valido"
            ArrErr.Add("DFAR  Número Documento Pago No Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        Else
            NumeroDocPago = True
            '------------------------------------------------
            iPosGuion = InStr(Valor, "-")
            ' These Parse calls get the same substrings that already passed TryParse with the
            ' stricter None style above.
            NroSerie = Short.Parse(Mid(Valor, 1, iPosGuion - 1))
            NroDoc = Integer.Parse(Mid(Valor, iPosGuion + 1))
            '------------------------------------------------
            Pc_nro_doc_pago = NroSerie + "-" + NroDoc
        End If
        '-----------------------------------------------------------
    End Function

    ''' <summary>
    ''' Every character must be numeric and there is no length rule. An empty value has no
    ''' characters and passes, so a line that ends before position 30 passes this field. Spaces
    ''' fail: "  012" counts two bad characters but records one message.
    ''' </summary>
    Function CorrelativoPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim cCaracter As String
        Dim iError As Integer = 0
        '------------------------------------------------
        CorrelativoPrestacion = False
        iError = 0
        For Each cCaracter In Valor.ToCharArray
            If Char.IsNumber(cCaracter) = False Then
                iError = iError + 1
            End If
        Next
        '-----------------------------------------------
        If iError > 0 Then
            CorrelativoPrestacion = False
            '-- Variables de Error -----------------------------------------------------------------
            Pc_nro_correla_presta = Valor
            pDESCRIPCION = "Correlativo de Prestación No Valido"
            pOBSERVACIONES = "Correlativo de Prestación No pertenece al rango númerico [0-9]"
            ArrErr.Add("DFAR  Correlativo de Prestación No pertenece al rango númerico [0-9]")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        Else
            CorrelativoPrestacion = True
            Pc_nro_correla_presta = Valor
        End If
        '------------------------------------------------
    End Function
    ''' <summary>
    ''' Same rule as CorrelativoPrestacion. The caller trims the field first, so " 12" becomes "12"
    ''' and passes, and an all-blank field becomes "" and passes too; corrected values from dRows
    ''' arrive untrimmed.
    ''' </summary>
    Function CorrelativoProductos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim cCaracter As String
        Dim iError As Integer = 0
        '------------------------------------------------
        CorrelativoProductos = False
        iError = 0
        For Each cCaracter In Valor.ToCharArray
            If Char.IsNumber(cCaracter) = False Then
                iError = iError + 1
            End If
        Next
        '-----------------------------------------------
        If iError > 0 Then
            CorrelativoProductos = False
            '-- Variables de Error -----------------------------------------------------------------
            nc_cod_correla_produc = Valor
            pDESCRIPCION = "Correlativo de Producto No Valido"
            pOBSERVACIONES = "Correlativo de Producto No pertenece ala rango númerico [0-9]"
            ArrErr.Add("DFAR  Correlativo de Producto No pertenece ala rango númerico [0-9]")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        Else
            CorrelativoProductos = True
            nc_cod_correla_produc = Valor
        End If
        '------------------------------------------------
    End Function
    ''' <summary>
    ''' Accepts one of the four single letters "C", "I", "M" or "R"; a blank or any other text fails
    ''' and is still stored.
    ''' </summary>
    Function TipoProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean

        '-----------------------------------------------------------
        TipoProducto = False
        '-----------------------------------------------------------
        If Valor = "C" Or Valor = "I" Or Valor = "M" Or Valor = "R" Then
            TipoProducto = True
            Pc_cod_tipo_prod = Valor
        Else
            TipoProducto = False
            Pc_cod_tipo_prod = Valor
            '-- Variables de Error -----------------------------------------------------------------
            pDESCRIPCION = "Tipo de Producto de farmacia no valido"
            pOBSERVACIONES = "Tipo de Producto de farmacia no valido"
            ArrErr.Add("DFAR  Tipo de Producto de farmacia no valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        End If
        '-----------------------------------------------------------
    End Function
    ''' <summary>
    ''' Only the length is tested: any text of one or more characters passes, spaces included, so an
    ''' eleven-space field (length 11) is accepted. Only an empty value, as from a line shorter than
    ''' 39 characters, fails.
    ''' </summary>
    Function CodProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        '-----------------------------------------------------------
        CodProducto = False
        If Len(Valor) > 0 Then
            CodProducto = True
            Pc_cod_producto = Valor
        Else
            CodProducto = False
            Pc_cod_producto = Valor
            '-- Variables de Error -----------------------------------------------------------------
            pDESCRIPCION = "Codigo de Producto Farmacia No Valido"
            pOBSERVACIONES = "Codigo de Producto no pertenece a la tabla ProductosFarmacia"
            ArrErr.Add("DFAR  Codigo de Producto no pertenece a la tabla ProductosFarmacia")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        End If
        '-----------------------------------------------------------
    End Function
    ''' <summary>
    ''' Digits, points and spaces may appear anywhere and in any number, so "   5.00", "5" and ""
    ''' all pass while "-5" or "5,00" fail, with one message however many bad characters there are.
    ''' </summary>
    Function CantidadProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim cCaracter As String
        Dim iError As Integer = 0
        '------------------------------------------------
        CantidadProducto = False
        iError = 0
        For Each cCaracter In Valor.ToCharArray
            If cCaracter <> "." Then
                If cCaracter <> " " Then
                    If Char.IsNumber(cCaracter) = False Then
                        iError = iError + 1
                    End If
                End If
            End If
        Next
        '-----------------------------------------------
        If iError > 0 Then
            CantidadProducto = False
            '-- Variables de Error -----------------------------------------------------------------
            Pi_cant_prod = Valor
            pDESCRIPCION = "Cantidad de Pruducto no Valido"
            pOBSERVACIONES = "Cantidad de Pruducto no se encuentra dentro el rango numerico de [0-9]"
            ArrErr.Add("DFAR  Cantidad de Pruducto no se encuentra dentro el rango numerico de [0-9]")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        Else
            CantidadProducto = True
            Pi_cant_prod = Valor
        End If
        '------------------------------------------------

    End Function
    ''' <summary>
    ''' Beyond the character scan, the third character from the end must be a point and the last two
    ''' must be digits: "00000000012.50" passes, "0000000001250" fails on the point and
    ''' "00000000125.5 " on the trailing space. A value shorter than three characters makes
    ''' Substring raise ArgumentOutOfRangeException, which leaves through the Catch and stops the
    ''' validation of the line and of the file.
    ''' </summary>
    Function MontoUnitario(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iError As Integer
        Dim cCaracter As String
        Try
            MontoUnitario = False
            '-----------------------------------------------------------
            iError = 0
            cCaracter = ""


            For Each cCaracter In Valor.ToCharArray
                If cCaracter <> "." Then
                    If cCaracter <> " " Then
                        If Char.IsNumber(cCaracter) = False Then
                            iError += 1
                        End If
                    End If
                End If
            Next

            ' Len - 3 is the zero-based index of the third character from the end; for a
            ' 14-character field that is index 11.
            If (Valor.Substring(Len(Valor) - 3, 1)) <> "." Then
                iError += 1
            End If

            For Each cCaracter In Valor.Substring(Len(Valor) - 2, 2)
                ' A point among the last two characters is skipped rather than counted, unlike a
                ' space.
                If cCaracter <> "." Then
                    If Char.IsNumber(cCaracter) = False Then
                        iError += 1
                    End If
                End If
            Next

            If iError > 0 Then
                MontoUnitario = False
                '-- Variables de Error -----------------------------------------------------------------
                Pf_monto_unit = Valor
                pDESCRIPCION = "Monto Unitario  No Valido"
                pOBSERVACIONES = "Monto Unitario no se encuentra dentro el rango numerico de [0-9]"
                ArrErr.Add("DFAR  Monto Unitario no se encuentra dentro el rango numerico de [0-9]")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                '---------------------------------------------------------------------------------------
            Else
                MontoUnitario = True

                Pf_monto_unit = Valor
            End If
            '-----------------------------------------------------------
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Applies exactly the MontoUnitario format to the payment code: digits, points and spaces in
    ''' the scan, a point third from the end and two final digits, and the same exception for values
    ''' shorter than three characters.
    ''' </summary>
    Function CodPagoProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iError As Integer
        Dim cCaracter As String
        Try
            CodPagoProducto = False
            '-----------------------------------------------------------
            iError = 0
            cCaracter = ""
            For Each cCaracter In Valor.ToCharArray
                If cCaracter <> "." Then
                    If cCaracter <> " " Then
                        If Char.IsNumber(cCaracter) = False Then
                            iError += 1
                        End If
                    End If
                End If
            Next

            If (Valor.Substring(Len(Valor) - 3, 1)) <> "." Then
                iError += 1
            End If

            For Each cCaracter In Valor.Substring(Len(Valor) - 2, 2)
                If cCaracter <> "." Then
                    If Char.IsNumber(cCaracter) = False Then
                        iError += 1
                    End If
                End If
            Next

            If iError > 0 Then
                CodPagoProducto = False
                '-- Variables de Error -----------------------------------------------------------------
                Pf_cod_pago_prod = Valor
                pDESCRIPCION = "Cod Pago No Valido"
                pOBSERVACIONES = "CodPago no se encuentra dentro el rango numerico de [0-9]"
                ArrErr.Add("DFAR  CodPago no se encuentra dentro el rango numerico de [0-9]")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                '---------------------------------------------------------------------------------------
            Else
                CodPagoProducto = True
                Pf_cod_pago_prod = Valor
            End If
            '-----------------------------------------------------------
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same format as MontoUnitario, except that a minus sign is also accepted anywhere in the
    ''' scan, so "-0000000012.50" passes; the last two characters must still be digits.
    ''' </summary>
    Function MontoCubreProductosFarmacia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iError As Integer
        Dim cCaracter As String
        Try
            MontoCubreProductosFarmacia = False
            '-----------------------------------------------------------
            iError = 0
            cCaracter = ""
            For Each cCaracter In Valor.ToCharArray
                If cCaracter <> "." Then
                    If cCaracter <> " " Then
                        ' Only this amount lets '-' through; the other amounts count it as an
                        ' error.
                        If cCaracter <> "-" Then
                            If Char.IsNumber(cCaracter) = False Then
                                iError += 1
                            End If
                        End If
                    End If
                End If
            Next

            If (Valor.Substring(Len(Valor) - 3, 1)) <> "." Then
                iError += 1
            End If

            For Each cCaracter In Valor.Substring(Len(Valor) - 2, 2)
                If cCaracter <> "." Then
                    If Char.IsNumber(cCaracter) = False Then
                        iError += 1
                    End If
                End If
            Next
            If iError > 0 Then
                MontoCubreProductosFarmacia = False
                '-- Variables de Error -----------------------------------------------------------------
                Pf_monto_cubre_prod_farma = Valor
                ' Unlike the other checks, these messages carry the value between pipes, so
                ' leading or trailing spaces in it stay visible in the error row.
                pDESCRIPCION = "Monto Cubierto No Valido. Monto=|" & Valor & "|"
                pOBSERVACIONES = "Monto Cubierto  se encuentra fuera del rango numerico de [0-9]. Monto=|" & Valor & "|"
                ArrErr.Add("DFAR  Monto Cubierto  se encuentra fuera del rango numerico de [0-9]. Monto=|" & Valor & "|")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                '---------------------------------------------------------------------------------------
            Else
                MontoCubreProductosFarmacia = True
                Pf_monto_cubre_prod_farma = Valor
            End If
            '-----------------------------------------------------------
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Trim(Nothing) gives "" in Visual Basic, so Nothing passes like a blank. A non-blank value of
    ''' one or two characters, such as "5", still reaches Substring with a negative start and
    ''' raises.
    ''' </summary>
    Function MontoNoCubreProductosFarmacia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iError As Integer
        Dim cCaracter As String
        Try
            MontoNoCubreProductosFarmacia = False
            '-----------------------------------------------------------
            iError = 0
            cCaracter = ""

            If Trim(Valor) <> "" Then
                For Each cCaracter In Valor.ToCharArray
                    If cCaracter <> "." Then
                        If cCaracter <> " " Then
                            If Char.IsNumber(cCaracter) = False Then
                                iError += 1
                            End If

                        End If
                    End If
                Next

                ' Unlike the other amounts, a space is accepted in the point position and in the
                ' last two positions. A blank or empty value skips the whole check and passes.
                If (Valor.Substring(Len(Valor) - 3, 1)) <> "." Then
                    ' A space in the point position is accepted as well; e.g. "0000000012 50"
                    ' (fourteen characters with a space at index 11) passes, with no point
                    ' anywhere.
                    If (Valor.Substring(Len(Valor) - 3, 1)) <> " " Then
                        iError += 1
                    End If
                End If

                If LTrim(RTrim(Valor)) = "" Then
                Else
                    For Each cCaracter In Valor.Substring(Len(Valor) - 2, 2)
                        If cCaracter <> "." Then
                            If cCaracter <> " " Then
                                If Char.IsNumber(cCaracter) = False Then
                                    iError += 1
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            If iError > 0 Then
                MontoNoCubreProductosFarmacia = False
                '-- Variables de Error -----------------------------------------------------------------
                Pf_monto_nocubre_prod_farma = Valor
                pDESCRIPCION = "Monto No Cubierto No Valido"
                pOBSERVACIONES = "Monto No Cubierto se encuentra fuera del rango numerico de [0-9]"

                ArrErr.Add("DFAR  Monto No Cubierto se encuentra fuera del rango numerico de [0-9]")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                '---------------------------------------------------------------------------------------
            Else
                MontoNoCubreProductosFarmacia = True
                Pf_monto_nocubre_prod_farma = Valor
            End If
            '-----------------------------------------------------------
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Asks the stored procedure VEXISTE_DIAGNOSTICO about the trimmed code and returns its integer
    ''' output; DiagnosticoAsociado treats 1 as found and any other value as not found. The fourth
    ''' argument of the Enterprise Library AddOutParameter is the parameter size, so xsalida sets
    ''' that size (0 from DiagnosticoAsociado) rather than an initial value.
    ''' </summary>
    Function ValidaDiagnostico(ByVal xcod_diagnostico As String, ByVal xsalida As Integer) As Integer

        Try
            Dim dbCommand As OracleClient.OracleCommand
            ' DirectCast needs the command created by the OracleDatabase to be a
            ' System.Data.OracleClient command; any other type raises InvalidCastException into
            ' the Catch.
            dbCommand = DirectCast(db.GetStoredProcCommand("VEXISTE_DIAGNOSTICO"), OracleClient.OracleCommand)

            db.AddInParameter(dbCommand, "xcod_diagnostico", DbType.String, Trim(xcod_diagnostico))
            db.AddOutParameter(dbCommand, "xsalida", DbType.Int32, xsalida)

            db.ExecuteNonQuery(dbCommand)

            ' A null output would make CType raise InvalidCastException, which also ends up in the
            ' Catch.
            Return CType(db.GetParameterValue(dbCommand, "xsalida"), Integer)

        Catch ex As Exception
            ' Failures are appended to ProductosFarmacia.txt beside the executable and rethrown.
            ' ValidarProductosFarmacia and ListaProductos log to the same file, so one database
            ' failure here is written three times as it travels up.
            Dim err As StreamWriter
            err = New StreamWriter(My.Application.Info.DirectoryPath & "\ProductosFarmacia.txt", True)
            err.WriteLine("ValidaDiagnostico - Error: " & ex.Message)
            err.Close()
            err = Nothing

            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' An empty code passes without touching the database, so the diagnosis is optional; the caller
    ''' trims the field, so a blank one counts as empty. A non-empty code passes only when the
    ''' lookup returns 1, and a database error propagates instead of becoming a validation error.
    ''' </summary>
    Function DiagnosticoAsociado(ByVal Valor As String, ByVal iCampo As Integer) As Boolean


        '-----------------------------------------------------------
        DiagnosticoAsociado = False
        If Len(Valor) > 0 Then
            If ValidaDiagnostico(Valor, 0) = 1 Then
                DiagnosticoAsociado = True
                Pc_cod_diagnostico = Valor
            Else
                DiagnosticoAsociado = False
                Pc_cod_diagnostico = Valor
                '-- Variables de Error -----------------------------------------------------------------
                pDESCRIPCION = "Diagnostico Asociado No Valido"
                pOBSERVACIONES = "Diagnostico Asociado No se encuentra registrada en la tabla Diagnosticos"
                ArrErr.Add("DFAR  Diagnostico Asociado No se encuentra registrada en la tabla Diagnosticos")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                '---------------------------------------------------------------------------------------
            End If
        Else
            DiagnosticoAsociado = True
            Pc_cod_diagnostico = Valor
        End If
        '-----------------------------------------------------------

    End Function

    ''' <summary>
    ''' Only an eleven-character value is inspected, and spaces inside it are skipped, so
    ''' "20123456789" and eleven blanks both pass while "2012345678X" fails. Any other length, empty
    ''' and Nothing included, leaves iError at 0 and passes, unlike RucEntidadFactura, which
    ''' requires the length.
    ''' </summary>
    Function RucDispenzador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim iError As Integer = 0
        Dim cCaracter As String = ""
        '-----------------------------------------------------------
        RucDispenzador = False
        Try
            '------------------------------------------
            If Not Valor Is Nothing Then
                '------------------------------------------
                Select Case Len(Valor)
                    Case 11
                        For Each cCaracter In Valor.ToCharArray
                            If cCaracter <> " " Then
                                If Char.IsNumber(cCaracter) = False Then
                                    iError += 1
                                End If
                            End If
                        Next
                        '------------------------------------------
                End Select
            End If
            '------------------------------------------
            If iError = 0 Then
                RucDispenzador = True
                Pc_nro_ruc_farma = Valor
            Else
                RucDispenzador = False
                Pc_nro_ruc_farma = Valor
                '-- Variables de Error -----------------------------------------------------------------
                pDESCRIPCION = "Número Ruc No Valido"
                pOBSERVACIONES = "Número de Ruc no Valido"
                ArrErr.Add("DFAR  Número de Ruc no Valido")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                '---------------------------------------------------------------------------------------
            End If
            '------------------------------------------
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Accepts only "A" or "D" and stores the value either way; a blank, or a line shorter than 131
    ''' characters, fails here.
    ''' </summary>
    Function ExeptoIgv(ByVal Valor As String, ByVal iCampo As Integer) As Boolean

        '-----------------------------------------------------------
        ExeptoIgv = False
        If Valor = "A" Or Valor = "D" Then
            ExeptoIgv = True
            Pc_prod_exclu_igv = Valor
        Else
            ExeptoIgv = False
            Pc_prod_exclu_igv = Valor
            '-- Variables de Error -----------------------------------------------------------------
            pDESCRIPCION = "Excluye Igv No Valido"
            pOBSERVACIONES = "Excluye Igv No Valido"
            ArrErr.Add("DFAR  Excluye Igv No Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
            '---------------------------------------------------------------------------------------
        End If
        '-----------------------------------------------------------
    End Function

    ''' <summary>
    ''' Fields by 1-based position: RUC 1-11, site 12-16, document type 17-18, document number
    ''' 19-29, service correlative 30-34, product correlative 35-37, product type 38, product code
    ''' 39-49, quantity 50-56, unit amount 57-70, payment code 71-84, covered 85-98, not covered
    ''' 99-112, diagnosis 113-119, dispenser RUC 120-130, IGV flag 131. Mid returns the part
    ''' available, or "" past the end, so a short line yields short or empty fields rather than an
    ''' exception here.
    ''' </summary>
    Function ValidarProductosFarmacia(ByVal Linea As String, ByVal iFila As Integer, Optional ByVal dRows() As DataRow = Nothing) As Boolean
        '--- Recibe una Linea de Texto
        '--- Valida campo por campo
        '--- Carga los datos correctos
        '--- Carga las Estructuras
        '---------------------------
        Dim iError As Integer = 0
        Dim cSedeLinea As String = ""
        Dim cRucLinea As String = ""
        Dim Valor As String = ""

        Try
            '-------------------------------------
            Valor = Mid(Linea, 1, 11)
            ' cRucLinea and cSedeLinea keep the RUC and site exactly as read from the line; the clinic
            ' lookup below uses them as checked, after any correction.
            cRucLinea = Valor
            '-------- RUC DE LA CLINICA
            If Not dRows Is Nothing Then
                ' When dRows holds rows for this line, the first one whose iCampo equals the field
                ' number replaces the value cut from the line; the same pattern repeats for every
                ' field below. Replacements are used as stored, without the Trim that fields 6 and
                ' 14 get.
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 1 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Every check runs even after an earlier one fails, so one pass collects all of the
            ' line's errors.
            If RucEntidadFactura(Valor, 1) = False Then iError = iError + 1
            '-------------------------------------
            '-------- SEDE DE LA CLINICA
            Valor = Mid(Linea, 12, 5)
            cSedeLinea = Valor
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 2 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If SedeFActura(Valor, 2) = False Then iError = iError + 1

            ' Runs after the RUC and site checks and uses the values they stored, valid or not. A
            ' ten-digit RUC therefore yields the RUC error for field 1 and, when the lookup also
            ' fails, a clinic error recorded against field 2.
            If bExisteClinica(Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi) = False Then iError = iError + 1



            '-------------------------------------
            '-------- TIPO DOCUMENTO DE PAGO
            Valor = Mid(Linea, 17, 2)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 3 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If TipoDocPago(Valor, 3) = False Then iError = iError + 1
            '-------------------------------------
            '-------- NUMERO DE DOCUMENTO DE PAGO
            Valor = Mid(Linea, 19, 11)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 4 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If NumeroDocPago(Valor, 4) = False Then iError = iError + 1
            '-------------------------------------
            '-------- NUMERO CORRELATIVO DE LA PRESTACION
            Valor = Mid(Linea, 30, 5)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 5 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If CorrelativoPrestacion(Valor, 5) = False Then iError = iError + 1
            '-------------------------------------
            'NUMERO_CORRELATIVO_DEL_PRODUCTO
            Valor = Trim(Mid(Linea, 35, 3))
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 6 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If CorrelativoProductos(Valor, 6) = False Then iError = iError + 1
            '-------------------------------------
            ' TIPO_PRODUCTO
            Valor = Mid(Linea, 38, 1)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 7 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If TipoProducto(Valor, 7) = False Then iError = iError + 1
            '-------------------------------------
            'CODIGO_PRODUCTO
            Valor = Mid(Linea, 39, 11)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 8 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If CodProducto(Valor, 8) = False Then iError = iError + 1
            '-------------------------------------
            'CANTIDAD_PRODUCTO
            Valor = Mid(Linea, 50, 7)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 9 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If CantidadProducto(Valor, 9) = False Then iError = iError + 1
            '-------------------------------------
            'MONTO_UNITARIO
            Valor = Mid(Linea, 57, 14)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 10 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If MontoUnitario(Valor, 10) = False Then iError = iError + 1
            '-------------------------------------
            'COD_PAGO
            Valor = Mid(Linea, 71, 14)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 11 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If CodPagoProducto(Valor, 11) = False Then iError = iError + 1
            '-------------------------------------
            'MONTO_CUBRE_PRODUCTOS_FARMACIA
            Valor = Mid(Linea, 85, 14)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 12 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If MontoCubreProductosFarmacia(Valor, 12) = False Then iError = iError + 1
            '-------------------------------------
            ' MONTO_NO_CUBRE_PRODUCTOS_FARMACIA
            Valor = Mid(Linea, 99, 14)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 13 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If MontoNoCubreProductosFarmacia(Valor, 13) = False Then iError = iError + 1
            '-------------------------------------
            'DIAGNOSTICO_ASOCIADO
            Valor = Trim(Mid(Linea, 113, 7))
            ' Trimmed like field 6, so a blank diagnosis becomes "" and DiagnosticoAsociado skips
            ' the database lookup.
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 14 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If DiagnosticoAsociado(Valor, 14) = False Then iError = iError + 1
            '-------------------------------------
            'RUC_DEL_DISPENZADOR
            Valor = Mid(Linea, 120, 11)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 15 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If RucDispenzador(Valor, 15) = False Then iError = iError + 1
            '-------------------------------------
            'EXCLUYE_IGV
            Valor = Mid(Linea, 131, 1)
            If Not dRows Is Nothing Then
                If dRows.Length > 0 Then
                    For Each r As DataRow In dRows
                        If r.Item("iCampo") = 16 Then
                            Valor = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            '-------------------------------------
            If ExeptoIgv(Valor, 16) = False Then
                ' After this last check iError decides the outcome. At 0 the stored values become
                ' one TProductos row with a fixed "0000" reception number and an idFactura made of
                ' RUC, site, type and document number joined, e.g. "20123456789" + "00001" + "01"
                ' + "1-12345" gives "2012345678900001011-12345", and PValidaProductos becomes 1.
                iError = iError + 1
            End If
            '------------------------------------------------
            If iError = 0 Then
                '------------------------------------------------------------------------
                '--> Carga las Estructuras de Datos
                '------------------------------------------------------------------------
                EstructuraProductos(Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago, Pc_nro_correla_presta, Pc_cod_correla_produc, Pc_cod_tipo_prod, Pc_cod_producto, Pi_cant_prod, Pf_monto_unit, Pf_cod_pago_prod, Pf_monto_cubre_prod_farma, Pf_monto_nocubre_prod_farma, Pc_cod_diagnostico, Pc_nro_ruc_farma, Pc_prod_exclu_igv, "0000", Pc_nro_ruc_presta_servi & Pc_nro_sede_presta_servi & Pc_nro_tip_docpago & Pc_nro_doc_pago)

                '--- 0001 Verifica si valida
                PValidaProductos = 1
            Else

                ' The loop runs over the collected messages; each failed check and a failed clinic
                ' lookup add one message and one to iError, so both counts match.
                For a As Integer = 0 To ArrErr.Count - 1
                    ' One error row per collected error, numbered 1..n within the line.
                    ' DESCRIPCION is pDESCRIPCION, which holds only the last failing check's text,
                    ' so every row of the line shares it; the per-error text is in OBSERVACIONES.
                    ' IDFACTURA receives only the payment document number. Both correlatives go
                    ' into Integer parameters: a blank or non-numeric one, which may be the very
                    ' error being reported, goes in as 0. The "/" and ":" in the date format take
                    ' the current culture's separators.
                    EstructuraError(a + 1, Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, _
                    Pc_nro_doc_pago.ToString(), Format(Now(), "dd/MM/yyyy HH:mm:ss"), pDESCRIPCION, ArrErr.Item(a).ToString(), _
                    If(IsNumeric(Pc_nro_correla_presta), CInt(Pc_nro_correla_presta), 0), If(IsNumeric(Pc_cod_correla_produc), CInt(Pc_cod_correla_produc), 0), Linea, 0, iFila, ArrErrCampo(a), ArrErrDato(a))
                Next
                ' A passing line adds nothing to the lists, so this is where they are emptied for
                ' the next line. If a check raises, this is skipped and the entries collected so
                ' far stay in the lists for the next call.
                PValidaProductos = 0
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If


        Catch ex As Exception
            ' Logs to the same file as ValidaDiagnostico and rethrows, leaving the properties and
            ' lists as the failing check left them.
            Dim err As StreamWriter
            err = New StreamWriter(My.Application.Info.DirectoryPath & "\ProductosFarmacia.txt", True)
            err.WriteLine("ValidarProductosFarmacia - Error: " & ex.Message)
            err.Close()
            err = Nothing

            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Before the first error row is added, TError has no columns at all, so a file without errors
    ''' yields an empty table with no columns.
    ''' </summary>
    Function ListaErrores() As DataTable
        Try
            ' Returns the TError instance itself, not a copy.
            ' Rows from all lines and calls accumulate in it.
            Return TError
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Validates every line of the file at ruta, numbering lines from 1 so the numbers match the
    ''' iFila written to error rows. Returns TProductos, the same instance each time, with rows from
    ''' earlier calls still in it. PValidaProductos ends as 1 for an empty file or when every line
    ''' passed, and as 0 when any line failed or an exception occurred.
    ''' </summary>
    Function ListaProductos(ByVal ruta As String, Optional ByVal tDatosCorregidos As DataTable = Nothing) As DataTable
        Dim validar As Boolean = True
        Dim dReader As IO.StreamReader = Nothing
        Dim iLectura As Integer = 0
        Dim oRow() As DataRow = Nothing



        Try
            Dim l_datos As String = ""
            Dim li As Integer = 0
            '-----------------------------------------------------------------------------------------------
            dReader = IO.File.OpenText(ruta)

            While dReader.Peek - 1
                l_datos = dReader.ReadLine
                '----------------------------------------------------------------------------------------------
                If Not l_datos Is Nothing Then
                    iLectura = iLectura + 1

                    If Not tDatosCorregidos Is Nothing Then
                        ' Picks this line's corrections from a table shaped like TError: rows of
                        ' the same iFila whose OBSERVACIONES starts with "DFAR " (the prefix this
                        ' class writes), in field order. ValidarProductosFarmacia then uses each
                        ' row's sDato as the field value. When tDatosCorregidos is Nothing, oRow
                        ' stays Nothing and the line is checked as read.
                        oRow = tDatosCorregidos.Select("iFila='" & CStr(iLectura).Trim & "' AND OBSERVACIONES LIKE 'DFAR %'", "iCampo ASC")
                    End If

                    ValidarProductosFarmacia(l_datos, iLectura, oRow)

                    ' li counts the lines validated, the same as iLectura here; it is read only by
                    ' the empty-file test below.
                    li = li + 1
                    '------------------------------------------------------------------------
                    If PValidaProductos = 0 Then validar = False
                Else
                    ' ReadLine returns Nothing at the end of the file; this Exit is what stops the
                    ' loop there.
                    Exit While
                End If
                '-------------------------------------
            End While

            '-------------------------------------
            If li = 0 Then
                ' A file with no lines counts as valid.
                PValidaProductos = 1
            Else
                ' Example: lines that pass, fail and pass leave PValidaProductos at 1 from the
                ' third line, and validar, set False by the second, turns it to 0 here.
                If validar = False Then
                    '-----------------------------------------
                    PValidaProductos = 0
                End If
            End If
            Return TProductos
        Catch ex As Exception
            ' Makes the file result 0 before the exception is logged and rethrown.
            PValidaProductos = 0

            Dim err As StreamWriter
            err = New StreamWriter(My.Application.Info.DirectoryPath & "\ProductosFarmacia.txt", True)
            err.WriteLine("ListaProductos - Error: " & ex.Message)
            err.Close()
            err = Nothing

            Throw ex
        Finally
            ' Closes the file on every path, the rethrow included.
            If Not dReader Is Nothing Then dReader.Close()
        End Try

    End Function
    ''' <summary>
    ''' Both tables get their columns when their first row is added, and this class never clears
    ''' them, so rows accumulate across lines and across calls.
    ''' </summary>
    Private TProductos As New DataTable
    Private TError As New DataTable
    ''' <summary>
    ''' Appends one row of eighteen text columns to TProductos. Each argument goes through ToString,
    ''' so every one of them must be a non-Nothing string.
    ''' </summary>
    Sub EstructuraProductos(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, _
    ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, ByVal c_nro_correla_presta As String, ByVal c_cod_correla_produc As String, _
    ByVal c_cod_tipo_prod As String, ByVal c_cod_producto As String, ByVal i_cant_prod As String, ByVal f_monto_unit As String, _
    ByVal f_cod_pago_prod As String, ByVal f_monto_cubre_prod_farma As String, ByVal f_monto_nocubre_prod_farma As String, _
    ByVal c_cod_diagnostico As String, ByVal c_nro_ruc_farma As String, ByVal c_prod_exclu_igv As String, ByVal c_nro_recep_eps As String, ByVal idFactura As String)

        Try
            ' The schema is built on the first row only; a TProductos with no rows yet has no
            ' columns.
            If TProductos.Columns.Count = 0 Then
                TProductos.Columns.Add("c_nro_ruc_presta_servi", GetType(String))
                TProductos.Columns.Add("c_nro_sede_presta_servi", GetType(String))
                TProductos.Columns.Add("c_nro_tip_docpago", GetType(String))
                TProductos.Columns.Add("c_nro_doc_pago", GetType(String))
                TProductos.Columns.Add("c_nro_correla_presta", GetType(String))
                TProductos.Columns.Add("c_cod_correla_produc", GetType(String))
                TProductos.Columns.Add("c_cod_tipo_prod", GetType(String))
                TProductos.Columns.Add("c_cod_producto", GetType(String))
                TProductos.Columns.Add("i_cant_prod", GetType(String))
                TProductos.Columns.Add("f_monto_unit", GetType(String))
                TProductos.Columns.Add("f_cod_pago_prod", GetType(String))
                TProductos.Columns.Add("f_monto_cubre_prod_farma", GetType(String))
                TProductos.Columns.Add("f_monto_nocubre_prod_farma", GetType(String))
                TProductos.Columns.Add("c_cod_diagnostico", GetType(String))
                TProductos.Columns.Add("c_nro_ruc_farma", GetType(String))
                TProductos.Columns.Add("c_prod_exclu_igv", GetType(String))
                TProductos.Columns.Add("c_nro_recep_eps", GetType(String))
                TProductos.Columns.Add("idFactura", GetType(String))
            End If
            Dim oRow As DataRow = TProductos.NewRow
            oRow.Item("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            oRow.Item("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            oRow.Item("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            oRow.Item("c_nro_doc_pago") = c_nro_doc_pago.ToString
            oRow.Item("c_nro_correla_presta") = c_nro_correla_presta.ToString
            oRow.Item("c_cod_correla_produc") = c_cod_correla_produc.ToString
            oRow.Item("c_cod_tipo_prod") = c_cod_tipo_prod.ToString
            oRow.Item("c_cod_producto") = c_cod_producto.ToString
            oRow.Item("i_cant_prod") = i_cant_prod.ToString
            oRow.Item("f_monto_unit") = f_monto_unit.ToString
            oRow.Item("f_cod_pago_prod") = f_cod_pago_prod.ToString
            oRow.Item("f_monto_cubre_prod_farma") = f_monto_cubre_prod_farma.ToString
            oRow.Item("f_monto_nocubre_prod_farma") = f_monto_nocubre_prod_farma.ToString
            oRow.Item("c_cod_diagnostico") = c_cod_diagnostico.ToString
            oRow.Item("c_nro_ruc_farma") = c_nro_ruc_farma.ToString
            oRow.Item("c_prod_exclu_igv") = c_prod_exclu_igv.ToString
            oRow.Item("c_nro_recep_eps") = c_nro_recep_eps.ToString
            oRow.Item("idFactura") = idFactura.ToString
            TProductos.Rows.Add(oRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Appends one error row to TError, creating its fifteen columns on the first call in the order
    ''' listed, which differs from the assignment order below. IDERROR arrives as the 1-based index
    ''' from the caller's loop, and n9Digitos is 0 from ValidarProductosFarmacia. iCampo and sDato
    ''' carry the field number and raw value, the same columns ListaProductos reads when this
    ''' table's rows come back as corrections.
    ''' </summary>
    Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, _
                            ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, _
                            ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, _
                            ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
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
            Dim orow As DataRow = TError.NewRow
            orow.Item("IDERROR") = IDERROR.ToString
            orow.Item("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            orow.Item("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            orow.Item("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            orow.Item("IDFACTURA") = IDFACTURA.ToString
            orow.Item("FECHAREGISTRO") = FECHAREGISTRO.ToString
            orow.Item("DESCRIPCION") = DESCRIPCION.ToString
            orow.Item("OBSERVACIONES") = OBSERVACIONES.ToString
            ' The two correlative columns are Integer; the ToString text assigned here is
            ' converted back to an Integer by the DataRow.
            orow.Item("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            orow.Item("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            ' The whole raw line is kept, not just the failing field.
            orow.Item("LINEA_DE_DATOS") = sLinea
            orow.Item("n9Digitos") = n9Digitos
            orow.Item("iFila") = iFila
            orow.Item("iCampo") = iCampo
            orow.Item("sDato") = sDato
            TError.Rows.Add(orow)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Passes the stored RUC and site to Liquidaciones.bExisteClinica and, on False, records an
    ''' error against field 2 with the site as its data, so a correction row for field 2 replaces
    ''' the site on a later pass. Both texts show the values between pipes.
    ''' </summary>
    Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean

        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)
        If bExisteClinica = False Then

            pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("DFAR  La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
            ArrErrCampo.Add(2)
            ArrErrDato.Add(cSede)

        End If
    End Function


End Class
