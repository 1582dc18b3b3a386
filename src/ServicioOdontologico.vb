' Checks a fixed-width text file of dental service lines and sorts each line into either a table
' of accepted records or a table of errors. ListaServicosOdontologicos reads the file, fetches any
' corrected values for the current line and hands both to ValidarOdontologia. ValidarOdontologia
' cuts eight fields at fixed positions and runs one check per field, plus a clinic lookup. Each
' failed check appends a message, a field number and a value to three parallel lists, which
' ValidarOdontologia turns into error rows and then empties. Both tables live on the instance and
' only grow, so ListaErrores should be read after the file has been processed.
Imports System.IO

Public Class ServicioOdontologico

#Region "Variables Globales"
    ''' <summary>
    ''' ArrErr, ArrErrCampo and ArrErrDato are parallel: every failed check adds exactly one item to
    ''' each, so index n in all three describes the same error. They are emptied only after a line
    ''' with errors has been written to TError. oLiq is used only by the clinic lookup in
    ''' bExisteClinica.
    ''' </summary>
    Dim ArrErr As New ArrayList, ArrErrCampo As New ArrayList, ArrErrDato As New ArrayList, oLiq As New Liquidaciones

    'Variables de estructura del REGISTRO
    Dim nc_nro_ruc_presta_servi As String
    ''' <summary>
    ''' Each check writes its field's value here and in the fields below whether it passes or fails.
    ''' After ValidarOdontologia they therefore hold the current line's values as read, and the next
    ''' line overwrites them.
    ''' </summary>
    Dim nc_nro_sede_presta_servi As String
    Dim nc_nro_tip_docpago As String
    Dim nc_nro_doc_pago As String
    Dim nc_nro_correla_aten As String
    Dim nc_nro_correla_serproc_aten As String
    Dim nc_cod_pieza_dent As String
    Dim nc_cod_super_denta As String
    Dim nc_nro_recep_eps As String
    ''' <summary>
    ''' Set to 1 after a line passes and to 0 after it fails. ListaServicosOdontologicos forces it
    ''' to 0 at the end if any line failed.
    ''' </summary>
    Dim nValidaOdontologia As Integer
    ''' <summary>
    ''' pDESCRIPCION and pOBSERVACIONES are overwritten by every failing check, so after a line they
    ''' hold the text of that line's last failure.
    ''' </summary>
    Dim nIDFACTURA, nFECHAREGISTRO, nIDERROR, nDESCRIPCION, nOBSERVACIONES As String
    ''' <summary>
    ''' Holds the rows for lines that passed every check. Its columns are added with the first row,
    ''' so the table has no columns until a line passes.
    ''' </summary>
    Dim TOdontologia As New DataTable
    ''' <summary>
    ''' Holds one row per failed check across all lines read by this instance. Its columns are
    ''' likewise created with the first error.
    ''' </summary>
    Dim TError As New DataTable
#End Region
#Region " Propiedades "

    Public Property Pc_nro_ruc_presta_servi() As String
        Get
            Return nc_nro_ruc_presta_servi
        End Get
        Set(ByVal Value As String)
            nc_nro_ruc_presta_servi = Value
        End Set
    End Property

    Public Property Pc_nro_sede_presta_servi() As String
        Get
            Return nc_nro_sede_presta_servi
        End Get
        Set(ByVal Value As String)
            nc_nro_sede_presta_servi = Value
        End Set
    End Property


    Public Property Pc_nro_tip_docpago() As String
        Get
            Return nc_nro_tip_docpago
        End Get
        Set(ByVal Value As String)
            nc_nro_tip_docpago = Value
        End Set
    End Property

    Public Property Pc_nro_doc_pago() As String
        Get
            Return nc_nro_doc_pago
        End Get
        Set(ByVal Value As String)
            nc_nro_doc_pago = Value
        End Set
    End Property

    Public Property Pc_nro_correla_aten() As String
        Get
            Return nc_nro_correla_aten
        End Get
        Set(ByVal Value As String)
            nc_nro_correla_aten = Value
        End Set
    End Property

    Public Property Pc_nro_correla_serproc_aten() As String
        Get
            Return nc_nro_correla_serproc_aten
        End Get
        Set(ByVal Value As String)
            nc_nro_correla_serproc_aten = Value
        End Set
    End Property

    Public Property Pc_cod_pieza_dent() As String
        Get
            Return nc_cod_pieza_dent
        End Get
        Set(ByVal Value As String)
            nc_cod_pieza_dent = Value
        End Set
    End Property


    Public Property Pc_cod_super_denta() As String
        Get
            Return nc_cod_super_denta
        End Get
        Set(ByVal Value As String)
            nc_cod_super_denta = Value
        End Set
    End Property


    Public Property Pc_nro_recep_eps() As String
        Get
            Return nc_nro_recep_eps
        End Get
        Set(ByVal Value As String)
            nc_nro_recep_eps = Value
        End Set
    End Property


    Public Property PValidaOdontologia() As Integer
        Get
            Return nValidaOdontologia
        End Get
        Set(ByVal Value As Integer)
            nValidaOdontologia = Value
        End Set
    End Property
    Public Property pIdFactura() As String
        Get
            Return nIDFACTURA
        End Get
        Set(ByVal Value As String)
            nIDFACTURA = Value
        End Set
    End Property

    Public Property pFECHAREGISTRO() As String
        Get
            Return nFECHAREGISTRO
        End Get
        Set(ByVal Value As String)
            nFECHAREGISTRO = Value
        End Set
    End Property

    Public Property pIDERROR() As String
        Get
            Return nIDERROR
        End Get
        Set(ByVal Value As String)
            nIDERROR = Value
        End Set
    End Property

    Public Property pDESCRIPCION() As String
        Get
            Return nDESCRIPCION
        End Get
        Set(ByVal Value As String)
            nDESCRIPCION = Value
        End Set
    End Property

    Public Property pOBSERVACIONES() As String
        Get
            Return nOBSERVACIONES
        End Get
        Set(ByVal Value As String)
            nOBSERVACIONES = Value
        End Set
    End Property
#End Region

#Region "Validaciones"


    ''' <summary>
    ''' Accepts only a value of exactly 11 characters, each of them numeric. Char.IsNumber accepts
    ''' any Unicode numeric character, not just 0 to 9. The value is stored in
    ''' Pc_nro_ruc_presta_servi either way, because bExisteClinica and the error rows read it from
    ''' there. Example: "2012345678" has 10 characters and fails; "2012345678A" fails on the letter.
    ''' </summary>
    Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        'Funcion que valida RUC de la Entidad Facturadora

        Dim nError As Integer = 0, car As String = ""
        RucEntidadFactura = False
        Try
            ' Nothing compares equal to "" in Visual Basic, so for Nothing both tests are false,
            ' and Len returning 0 makes the length test below reject it.
            If Valor Is Nothing = False Or Valor <> "" Then
                If Len(Valor) = 11 Then
                    For Each car In Valor.ToCharArray
                        If Char.IsNumber(CChar(car)) = False Then
                            nError += 1
                        End If
                    Next
                End If
            End If
            ' A blank value or one of any other length is rejected too.
            If Len(Valor) <> 11 Then nError += 1

            If nError = 0 Then
                RucEntidadFactura = True
                Pc_nro_ruc_presta_servi = Valor
            Else
                RucEntidadFactura = False
                Pc_nro_ruc_presta_servi = Valor
                ' The description and the observation differ only here. The next failing check of
                ' the same line replaces both.
                pDESCRIPCION = "Nº de Ruc No Valido"
                pOBSERVACIONES = "Número de Ruc en blanco o Nulo "
                ' Every message starts with "DDEN " because ListaServicosOdontologicos selects
                ' corrections by that prefix, so a new message needs it too.
                ArrErr.Add("DDEN  Número de Ruc en blanco o Nulo ")

                ' iCampo is the field number, 1 to 8, given by ValidarOdontologia; the correction
                ' lookup matches on it.
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Accepts exactly five numeric characters, such as "00001"; "0001" and "0001A" fail. As with
    ''' the RUC, the value is stored whether or not it passes, because the clinic lookup reads it
    ''' next.
    ''' </summary>
    Function SedeFActura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim nError As Integer, ncar As String

        SedeFActura = False
        nError = 0
        ' The characters are inspected only when the value is exactly five characters long; a blank
        ' value or one of any other length is rejected.
        If Len(Valor) = 5 Then
            For Each ncar In Valor.ToCharArray
                If Char.IsNumber(CChar(ncar)) = False Then
                    nError += 1
                End If
            Next
        End If
        If Len(Valor) <> 5 Then nError += 1
        If nError > 0 Then
            SedeFActura = False
            Pc_nro_sede_presta_servi = Valor
            pDESCRIPCION = "Sede No Valido"
            pOBSERVACIONES = "Número de Sede en blanco o Nulo "
            ArrErr.Add("DDEN  Número de Sede en blanco o Nulo ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            SedeFActura = True

            Pc_nro_sede_presta_servi = Valor
        End If

    End Function
    ''' <summary>
    ''' Accepts only the exact two-character codes 01 through 08, so "1", " 1" and "09" fail.
    ''' Nothing is trimmed, so a padded code is rejected.
    ''' </summary>
    Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        TipoDocPago = False
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            TipoDocPago = True
            Pc_nro_tip_docpago = Valor
        Else
            TipoDocPago = False
            Pc_nro_tip_docpago = Valor
            pDESCRIPCION = "Tipo Documento Pago No Valido"
            pOBSERVACIONES = "Tipo Documento Pago No Valido"
            ArrErr.Add("DDEN  Tipo Documento Pago No Valido ")

            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function

    ''' <summary>
    ''' Expects a series, a dash and a number. On success the stored value is rebuilt from the two
    ''' parsed parts; on failure the raw text is stored unchanged.
    ''' </summary>
    Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim nError As Integer, ncar, sNuminicial, sNumfinal As String, posCaracter As Integer
        NumeroDocPago = False
        nError = 0
        ' For an 11-character value every character other than a dash must be numeric. For any
        ' other length this loop is skipped and only the parse test below decides.
        If Len(Valor) = 11 Then
            For Each ncar In Valor.ToCharArray
                If ncar <> "-" Then
                    If Char.IsNumber(CChar(ncar)) = False Then
                        nError += 1
                    End If
                End If

            Next
        End If
        ' Whatever the length, a dash must follow the part before it, which must fit Int16, and
        ' the part after it must fit Int32, as they are parsed below.
        posCaracter = InStr(Valor, "-")
        ' InStr is 1-based and returns 0 when there is no dash, so posCaracter < 2 rejects both a
        ' missing dash and a dash in first place. NumberStyles.None allows digits only, so a sign,
        ' a space, an empty part or a second dash makes a parse fail. For example, "12-3-4" fails
        ' because "3-4" is not a number, and "99999-1" fails because 99999 exceeds Int16's 32767.
        If posCaracter < 2 OrElse Not Int16.TryParse(Mid(Valor, 1, posCaracter - 1), Globalization.NumberStyles.None, Nothing, Nothing) OrElse Not Int32.TryParse(Mid(Valor, posCaracter + 1), Globalization.NumberStyles.None, Nothing, Nothing) Then nError += 1
        If nError > 0 Then
            NumeroDocPago = False
            Pc_nro_doc_pago = Valor
            pDESCRIPCION = "Nº Documento Pago No Valido"
            pOBSERVACIONES = "Nº Documento Pago No Valido"
            ArrErr.Add("DDEN  Nº Documento Pago No Valido ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            NumeroDocPago = True
            ' Both parts have already passed TryParse with the stricter NumberStyles.None, so the
            ' Parse calls below cannot fail.
            posCaracter = InStr(Valor, "-")
            ' Parsing drops leading zeros: "0001-000123" becomes "1-123".
            sNuminicial = Int16.Parse(Mid(Valor, 1, posCaracter - 1))
            sNumfinal = Int32.Parse(Mid(Valor, posCaracter + 1))
            ' The Int16 and Int32 results become strings on assignment and are joined with a dash,
            ' so "012-0000045" is stored as "12-45".
            Pc_nro_doc_pago = sNuminicial + "-" + sNumfinal

        End If
    End Function
    ''' <summary>
    ''' Accepts any value whose non-space characters are all numeric, so an empty value passes and
    ''' inner spaces, as in "1 2", are kept. Values cut from the line arrive trimmed; corrected
    ''' values from dRows are used as given.
    ''' </summary>
    Function CorrelativoAtencion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim nError As Integer, ncar As String
        CorrelativoAtencion = False
        nError = 0
        For Each ncar In Valor.ToCharArray
            If ncar <> " " Then
                If Char.IsNumber(CChar(ncar)) = False Then
                    nError += 1
                End If
            End If
        Next
        If nError > 0 Then
            CorrelativoAtencion = False
            Pc_nro_correla_aten = Valor
            pDESCRIPCION = "Número Correlativo de Atención no Valido"
            pOBSERVACIONES = "Número Correlativo de Atención no Valido"
            ArrErr.Add("DDEN  Número Correlativo de Atención no Valido ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            CorrelativoAtencion = True
            Pc_nro_correla_aten = Valor
        End If
    End Function
    ''' <summary>
    ''' Applies the same rule as CorrelativoAtencion to the three-character service number, so an
    ''' empty value passes here too.
    ''' </summary>
    Function CorrelativoServicios(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim nError As Integer, ncar As String
        CorrelativoServicios = False
        nError = 0
        For Each ncar In Valor.ToCharArray
            If ncar <> " " Then
                If Char.IsNumber(CChar(ncar)) = False Then
                    nError += 1
                End If
            End If
        Next
        If nError > 0 Then
            CorrelativoServicios = False
            Pc_nro_correla_serproc_aten = Valor
            pDESCRIPCION = "Número Correlativo de Servicios no Valido"
            pOBSERVACIONES = "Número Correlativo de Servicios no Valido"
            ArrErr.Add("DDEN  Número Correlativo de Servicios no Valido ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            CorrelativoServicios = True
            Pc_nro_correla_serproc_aten = Valor
        End If
    End Function
    ''' <summary>
    ''' Any non-empty value passes, including two spaces, since the slice from the line is not
    ''' trimmed. Only an empty value fails, as when the line is shorter than 38 characters and Mid
    ''' yields "".
    ''' </summary>
    Function CodigoPiezaDental(ByVal Valor As String, ByVal iCampo As Integer) As Boolean

        CodigoPiezaDental = False

        If Len(Valor) > 0 Then
            CodigoPiezaDental = True
            nc_cod_pieza_dent = Valor
        Else
            CodigoPiezaDental = False
            nc_cod_pieza_dent = Valor
            pDESCRIPCION = "Codigo Pieza Dental No Valido"
            pOBSERVACIONES = "Codigo Pieza Dental No Valido"
            ArrErr.Add("DDEN  Codigo Pieza Dental No Valido ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If

    End Function
    Function SuperficieDental(ByVal Valor As String, ByVal iCampo As Integer) As Boolean

        SuperficieDental = False

        If Valor = "M" Or Valor = "L" Or Valor = "D" Or Valor = "V" Or Valor = "O" Or Valor = "I" Or Valor = "P" Then
            SuperficieDental = True
            nc_cod_super_denta = Valor
        Else
            SuperficieDental = False
            nc_cod_super_denta = Valor
            pDESCRIPCION = "Superficie Dental No Valido"
            pOBSERVACIONES = "Superficie Dental No Valido"
            ArrErr.Add("DDEN  Superficie Dental No Valido ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If

    End Function

    ''' <summary>
    ''' Field positions within the line are: RUC 1–11, branch 12–16, payment type 17–18, payment
    ''' number 19–29, attention number 30–34 and service number 35–37 (both trimmed), tooth 38–39
    ''' and surface 40. For each field, the first row in dRows with the same iCampo replaces the cut
    ''' value. Every check runs even after an earlier failure, so one line can yield several error
    ''' rows. The outcome is reported through PValidaOdontologia.
    ''' </summary>
    Public Function ValidarOdontologia(ByVal Linea As String, ByVal iFila As Integer, Optional ByVal dRows() As DataRow = Nothing) As Boolean
        Try
            Dim nErrores As Integer = 0

            Dim r As DataRow = Nothing
            Dim sTmpValidaDato As String = ""


            'Dato de Campo del Archivo

            '********************************************************************************************************************************
            ' SALUD ODONTOLOGIA
            '********************************************************************************************************************************'
            sTmpValidaDato = Mid(Linea, 1, 11)
            ' dRows holds the corrections for this line, ordered by iCampo. A Nothing or empty
            ' array leaves every cut value in place.
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 1 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If


            If RucEntidadFactura(sTmpValidaDato, 1) = False Then
                nErrores += 1
            End If
            ' Past the end of a short line, Mid returns a shorter or empty string instead of
            ' throwing, and the check then decides; for example, an empty branch fails
            ' SedeFActura.
            sTmpValidaDato = Mid(Linea, 12, 5)
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 2 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If

            If SedeFActura(sTmpValidaDato, 2) = False Then
                nErrores += 1
            End If
            ' The clinic lookup gets the RUC and branch as checked above, after any correction from
            ' dRows. It runs even when the RUC or branch check has just failed.
            If bExisteClinica(Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi) = False Then
                nErrores += 1
            End If

            sTmpValidaDato = Mid(Linea, 17, 2)
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 3 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If TipoDocPago(sTmpValidaDato, 3) = False Then
                nErrores += 1
            End If

            sTmpValidaDato = Mid(Linea, 19, 11)
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 4 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If NumeroDocPago(sTmpValidaDato, 4) = False Then
                nErrores += 1
            End If
            ' Trimmed here, so "  123" from the line becomes "123"; a corrected value from dRows
            ' is not trimmed.
            sTmpValidaDato = Trim(Mid(Linea, 30, 5))
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 5 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If CorrelativoAtencion(sTmpValidaDato, 5) = False Then
                nErrores += 1
            End If
            sTmpValidaDato = Trim(Mid(Linea, 35, 3))
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 6 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If CorrelativoServicios(sTmpValidaDato, 6) = False Then
                nErrores += 1
            End If

            sTmpValidaDato = Mid(Linea, 38, 2)
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 7 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If CodigoPiezaDental(sTmpValidaDato, 7) = False Then
                nErrores += 1
            End If
            sTmpValidaDato = Mid(Linea, 40, 1)
            If dRows Is Nothing = False Then
                If dRows.Length > 0 Then
                    For Each r In dRows
                        If r.Item("iCampo") = 8 Then
                            sTmpValidaDato = r.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If SuperficieDental(sTmpValidaDato, 8) = False Then
                nErrores += 1
            End If


            ' nErrores counts the same failures that were added to ArrErr, so zero here means the
            ' lists are empty and need no clearing.
            If nErrores = 0 Then

                ' The last argument builds idFactura by joining RUC, branch, payment type and the
                ' rebuilt payment number. For example, "20123456789", "00001", "01" and "1-123"
                ' give "2012345678900001011-123". The reception number is always written as "000".
                EstructuraOdontologia(Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago, Pc_nro_correla_aten, Pc_nro_correla_serproc_aten, Pc_cod_pieza_dent, Pc_cod_super_denta, "000", Pc_nro_ruc_presta_servi + Pc_nro_sede_presta_servi + Pc_nro_tip_docpago + Pc_nro_doc_pago)


                PValidaOdontologia = 1
            Else

                ' Writes one error row per recorded failure, numbered 1, 2, ... within this line.
                ' DESCRIPCION is the same for all of them, the text of the last failure, while
                ' OBSERVACIONES takes each failure's own message. The attention number is stored
                ' as 0 unless it is numeric.
                For n As Integer = 0 To ArrErr.Count - 1
                    EstructuraError(n + 1, Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago.ToString, Format(Now, "dd/MM/yyyy HH:mm:ss"), pDESCRIPCION, ArrErr.Item(n).ToString, If(IsNumeric(Pc_nro_correla_aten), CInt(Pc_nro_correla_aten), 0), 0, Linea, 0, iFila, ArrErrCampo(n), ArrErrDato(n))
                Next
                PValidaOdontologia = 0
                ' Emptied so the next line starts with no recorded errors; otherwise its error
                ' rows would repeat this line's errors.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If

        Catch ex As Exception
            Dim sw As StreamWriter
            ' The message is appended to ServicioOdontologico.txt in the application folder, and
            ' the exception is then thrown again so the caller still sees it.
            sw = New StreamWriter(My.Application.Info.DirectoryPath & "\ServicioOdontologico.txt", True)
            sw.WriteLine("ValidarOdontologia - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns the table that ValidarOdontologia fills; if no line has failed yet, it has no
    ''' columns at all.
    ''' </summary>
    Function ListaErrores() As DataTable
        Try

            ' This returns the instance's own TError, not a copy, so changes made by the caller
            ' show up in later calls.

            Return TError

        Catch ex As Exception

            Throw ex

        End Try

    End Function

    Public Function ListaServicosOdontologicos(ByVal ruta As String, Optional ByVal tDatosCorregidos As DataTable = Nothing) As DataTable
        Dim bValido As Boolean = True, lectura As StreamReader = Nothing, nFila As Integer = 0, dRows() As DataRow = Nothing
        Try
            Dim sLinea As String = ""
            lectura = File.OpenText(ruta)
            ' The loop ends through Exit While once ReadLine returns Nothing at end of file.
            While lectura.Peek - 1 <> 0

                sLinea = lectura.ReadLine
                If Not sLinea Is Nothing Then
                    ' nFila counts every line from 1, blank ones included, and is the iFila
                    ' written to that line's error rows.
                    nFila += 1

                    ' Only rows of this line whose OBSERVACIONES starts with "DDEN " are used,
                    ' sorted by field, and every message written by the checks has that prefix.
                    ' When tDatosCorregidos is Nothing, dRows stays Nothing for every line.
                    If Not tDatosCorregidos Is Nothing Then dRows = tDatosCorregidos.Select("iFila='" & CStr(nFila).Trim & "' AND OBSERVACIONES LIKE 'DDEN %'", "iCampo ASC")

                    ValidarOdontologia(sLinea, nFila, dRows)

                    ' PValidaOdontologia reflects only the line just checked, so bValido remembers
                    ' whether any line failed.
                    If PValidaOdontologia = 0 Then bValido = False

                Else : Exit While
                End If
            End While

            ' Without this, the final value would describe only the last line; afterwards a value
            ' of 1 means every line read passed.
            If bValido = False Then
                PValidaOdontologia = 0
            End If
            Return TOdontologia

        Catch ex As Exception
            ' Marks the run as failed before the error is logged and thrown again.
            PValidaOdontologia = 0
            Dim sw As StreamWriter
            sw = New StreamWriter(My.Application.Info.DirectoryPath & "\ServicioOdontologico.txt", True)
            sw.WriteLine("ListaServiciosOdontologicos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        Finally
            ' Closes the file whether reading ended normally or by an exception.
            If lectura IsNot Nothing Then lectura.Close()

        End Try
    End Function


    Sub EstructuraOdontologia(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, ByVal c_nro_correla_aten As String, ByVal c_nro_correla_serproc_aten As String, ByVal c_cod_pieza_dent As String, ByVal c_cod_super_denta As String, ByVal c_nro_recep_eps As String, ByVal idFactura As String)

        Try

            If TOdontologia.Columns.Count = 0 Then
                TOdontologia.Columns.Add("c_nro_ruc_presta_servi", GetType(String))
                TOdontologia.Columns.Add("c_nro_sede_presta_servi", GetType(String))
                TOdontologia.Columns.Add("c_nro_tip_docpago", GetType(String))
                TOdontologia.Columns.Add("c_nro_doc_pago", GetType(String))
                TOdontologia.Columns.Add("c_nro_correla_aten", GetType(String))
                TOdontologia.Columns.Add("c_nro_correla_serproc_aten", GetType(String))
                TOdontologia.Columns.Add("c_cod_pieza_dent", GetType(String))
                TOdontologia.Columns.Add("c_cod_super_denta", GetType(String))
                TOdontologia.Columns.Add("c_nro_recep_eps", GetType(String))
                TOdontologia.Columns.Add("idFactura", GetType(String))
            End If
            Dim drFila As DataRow = Nothing

            drFila = TOdontologia.NewRow
            drFila.Item("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            drFila.Item("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            drFila.Item("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            drFila.Item("c_nro_doc_pago") = c_nro_doc_pago.ToString
            drFila.Item("c_nro_correla_aten") = c_nro_correla_aten.ToString
            drFila.Item("c_nro_correla_serproc_aten") = c_nro_correla_serproc_aten.ToString
            drFila.Item("c_cod_pieza_dent") = c_cod_pieza_dent.ToString
            drFila.Item("c_cod_super_denta") = c_cod_super_denta.ToString
            drFila.Item("c_nro_recep_eps") = c_nro_recep_eps.ToString
            drFila.Item("idFactura") = idFactura.ToString
            TOdontologia.Rows.Add(drFila)

        Catch ex As Exception

            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Appends one error row to TError, creating its fifteen columns on first use. iFila, iCampo,
    ''' sDato and OBSERVACIONES are the columns ListaServicosOdontologicos filters corrections by,
    ''' so rows of this table fit its tDatosCorregidos parameter.
    ''' </summary>
    Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)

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
            Dim drFila As DataRow = Nothing



            drFila = TError.NewRow
            drFila.Item("IDERROR") = IDERROR.ToString
            drFila.Item("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            drFila.Item("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            drFila.Item("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            drFila.Item("IDFACTURA") = IDFACTURA.ToString
            drFila.Item("FECHAREGISTRO") = FECHAREGISTRO.ToString
            drFila.Item("DESCRIPCION") = DESCRIPCION.ToString
            drFila.Item("OBSERVACIONES") = OBSERVACIONES.ToString
            ' The integers are turned into text here and converted back by the Integer columns.
            drFila.Item("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            drFila.Item("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            drFila.Item("LINEA_DE_DATOS") = sLinea

            drFila.Item("n9Digitos") = n9Digitos
            drFila.Item("iFila") = iFila

            drFila.Item("iCampo") = iCampo
            drFila.Item("sDato") = sDato

            TError.Rows.Add(drFila)

        Catch ex As Exception
            Throw ex

        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Asks oLiq whether the RUC and branch pair exists and, if it does not, records a failure
    ''' under field 0, since it concerns two fields; the recorded value is the RUC alone. The pipes
    ''' around each value in the message make blanks and spaces visible.
    ''' </summary>
    Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        bExisteClinica = True

        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)

        If bExisteClinica = False Then
            pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("DDEN  La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
            ArrErrCampo.Add(0)
            ArrErrDato.Add(cRuc)
        End If

    End Function


End Class
