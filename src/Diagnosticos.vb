' Validates the fixed-width lines of a diagnoses text file and sorts them into a table of accepted
' records and a table of errors. ListaDiagnostico reads the file line by line. It passes each
' line, with any correction rows for that line number, to ValidarDiagnostico, which cuts the line
' into positional fields and runs one checker per field plus a clinic lookup. Each checker stores
' its value in a property whether it passes or not. On failure it appends to three parallel lists
' and overwrites the shared description and observation texts. A line then becomes either one
' TDiagnostico row or one TError row per recorded failure, and both tables keep growing for the
' life of the instance.
Imports System.Data
Imports System.Data.OracleClient
Public Class Diagnosticos
    ''' <summary>
    ''' Messages for the line being validated, each beginning "DDIA ". Every failing check adds to
    ''' this list, ArrErrCampo (field number) and ArrErrDato (value checked) together, because
    ''' ValidarDiagnostico reads all three with the same index when it writes error rows.
    ''' </summary>
    Private ArrErr As New ArrayList
    Private ArrErrCampo As New ArrayList
    Private ArrErrDato As New ArrayList
    ''' <summary>
    ''' Used only by bExisteClinica, which hands it the RUC and sede pair to decide whether the
    ''' clinic is accepted.
    ''' </summary>
    Private oLiq As New Liquidaciones
    Private nRucFactura As String
    Private nSedeFactura As String
    Private nTipoDocPago As String
    Private nDocPago As String
    Private nCorreAtencion As String
    Private nCodigoEnfermedad As String
    Private nTipoDiagnostico As String
    Private nCalificaDiag As String
    Private nNumeroRecepion As String
    ''' <summary>
    ''' Set by ValidarDiagnostico to 1 for a clean line and 0 otherwise. After ListaDiagnostico it
    ''' holds the result for the whole file.
    ''' </summary>
    Private nValidaDiagnostico As Integer
    Private nIDFACTURA As String
    Private nFECHAREGISTRO As String
    Private nIDERROR As String
    ''' <summary>
    ''' nDESCRIPCION and nOBSERVACIONES are overwritten by every failing check, so after a line they
    ''' hold only the last failure's texts. They are not reset between lines, and they are read only
    ''' on a line that has failed, where at least one check has just set them.
    ''' </summary>
    Private nDESCRIPCION As String
    Private nOBSERVACIONES As String


    ''' <summary>
    ''' Accepted lines, one row each. Columns are created on the first EstructuraDiagnosticos call,
    ''' and rows accumulate across every file this instance reads.
    ''' </summary>
    Private TDiagnostico As New DataTable
    ''' <summary>
    ''' Failures, one row per error per line. Its iFila, OBSERVACIONES, iCampo and sDato columns are
    ''' the ones ListaDiagnostico queries in a correction table.
    ''' </summary>
    Private TError As New DataTable

#Region "Propiedades"
    Public Property pRucFactura() As String
        Get
            Return nRucFactura
        End Get
        Set(ByVal Value As String)
            nRucFactura = Value
        End Set
    End Property
    Public Property pSedeFactura() As String
        Get
            Return nSedeFactura
        End Get
        Set(ByVal Value As String)
            nSedeFactura = Value
        End Set
    End Property
    Public Property pTipoDocPago() As String
        Get
            Return nTipoDocPago
        End Get
        Set(ByVal Value As String)
            nTipoDocPago = Value
        End Set
    End Property
    Public Property pDocPago() As String
        Get
            Return nDocPago
        End Get
        Set(ByVal Value As String)
            nDocPago = Value
        End Set
    End Property
    Public Property pCorreAtencion() As String
        Get
            Return nCorreAtencion
        End Get
        Set(ByVal Value As String)
            nCorreAtencion = Value
        End Set
    End Property
    Public Property pCodigoEnfermedad() As String
        Get
            Return nCodigoEnfermedad
        End Get
        Set(ByVal Value As String)
            nCodigoEnfermedad = Value
        End Set
    End Property
    Public Property pTipoDiagnostico() As String
        Get
            Return nTipoDiagnostico
        End Get
        Set(ByVal Value As String)
            nTipoDiagnostico = Value
        End Set
    End Property
    Public Property pCalificaDiag() As String
        Get
            Return nCalificaDiag
        End Get
        Set(ByVal Value As String)
            nCalificaDiag = Value
        End Set
    End Property
    Public Property pNumeroRecepion() As String
        Get
            Return nNumeroRecepion
        End Get
        Set(ByVal Value As String)
            nNumeroRecepion = Value
        End Set
    End Property
    Public Property pValidaDiagnostico() As Integer
        Get
            Return nValidaDiagnostico
        End Get
        Set(ByVal Value As Integer)
            nValidaDiagnostico = Value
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
    ''' <summary>
    ''' The 11 characters are checked one by one with Char.IsNumber; any character that fails counts
    ''' as an error, and so does a value of any other length.
    ''' </summary>
    Public Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim ContErrores As Integer = 0
        Dim Caracter As String = ""
        RucEntidadFactura = False

        Try
            'Debe tener min 11 caracteres y max 11 caracteres
            If ((Not Valor Is Nothing) Or Valor <> "") Then
                If Len(Valor) = 11 Then
                    Dim carac() As Char = Valor.ToCharArray
                    'El numero consignamo debe estar en el rango numerico entre 0 y 9 
                    For i As Integer = 0 To carac.Length - 1
                        Caracter = carac(i)
                        If Not Char.IsNumber(CChar(Caracter)) Then
                            ContErrores += 1
                        End If
                    Next
                End If
            End If
            ' Counted apart from the scan so a wrong-length value fails even though none of its
            ' characters was examined. A value with three letters gives ContErrores 3 but still
            ' records only one error.
            If Len(Valor) <> 11 Then ContErrores += 1

            ' The property is set on both branches so the clinic lookup and any error row see the
            ' value just checked, even when it is invalid.
            If ContErrores = 0 Then
                RucEntidadFactura = True
                Me.pRucFactura = Valor
            Else
                Me.pRucFactura = Valor
                Me.pDESCRIPCION = "Diagnosticos = Número de Ruc No Valido"
                Me.pOBSERVACIONES = "Diagnosticos = El Valor consignado no pertenece al rango numerico [0-9] o la longitud es menor a 11 caracteres"
                ArrErr.Add("DDIA " & " El Valor consignado no pertenece al rango numerico [0-9] o la longitud es menor a 11 caracteres")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                RucEntidadFactura = False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Characters are tested only when the value is exactly 5 long; any other length fails.
    ''' </summary>
    Public Function SedeFActura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        SedeFActura = False
        Dim ContErrores As Integer = 0
        Dim Caracter As String
        'Debe contener exactamente 5 caracteres
        If Len(Valor) = 5 Then
            Dim carac() As Char = Valor.ToCharArray
            'El numero consignamo debe estar en el rango numerico entre 0 y 9 
            For i As Integer = 0 To carac.Length - 1
                Caracter = carac(i)
                If Not Char.IsNumber(CChar(Caracter)) Then
                    ContErrores += 1
                End If
            Next
        End If
        If Len(Valor) <> 5 Then ContErrores += 1

        ' One failure entry is recorded however many characters were bad; a null value counts
        ' through Len(Nothing) = 0.
        If ContErrores > 0 Then
            SedeFActura = False
            Me.pSedeFactura = Valor
            Me.pDESCRIPCION = "Diagnosticos = Sede del Facturador no Valido"
            Me.pOBSERVACIONES = "Diagnosticos = Sede del Facturador no Valido"
            ArrErr.Add("DDIA " & "Sede del Facturador no Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            SedeFActura = True
            Me.pSedeFactura = Valor
        End If
    End Function
    Public Function ValTipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        'Debe contener exactamente 2 caracteres
        ValTipoDocPago = False
        ' Exact string match: "1", " 1" and "09" all fail. The value is stored either way, because
        ' it becomes part of idFactura and of the error rows.
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            ValTipoDocPago = True
            Me.pTipoDocPago = Valor
        Else
            ValTipoDocPago = False
            Me.pTipoDocPago = Valor
            Me.pDESCRIPCION = "Diagnosticos = Documento Pago No Valido"
            Me.pOBSERVACIONES = "Diagnosticos = El Valor consigando es diferente a ['01','02','03','04','05','06','07','08']"
            ArrErr.Add("DDIA " & " El Valor consigando es diferente a ['01','02','03','04','05','06','07','08']")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    Public Function ValNumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Caracter As String
        Dim ContErrores As Integer
        Dim Posicion As Integer
        Dim Numero As String
        Dim Serie As String
        ValNumeroDocPago = False
        ContErrores = 0
        'Debe contener exactamente 11 caracteres, solo numeros y el guion
        If Len(Valor) = 11 Then
            Dim carac() As Char = Valor.ToCharArray
            For i As Integer = 0 To carac.Length - 1
                Caracter = carac(i)
                If Caracter <> "-" Then
                    If Not Char.IsNumber(CChar(Caracter)) Then
                        ContErrores += 1
                    End If
                End If
            Next
        End If
        ' A missing or leading hyphen counts as an error whatever the length, and so do a serie that
        ' does not fit a Short and a number that does not fit an Integer (a second hyphen included),
        ' as they are parsed below.
        Posicion = InStr(Valor, "-")
        ' NumberStyles.None allows digits only, so a sign, a space or an empty part on either side
        ' of the hyphen fails the parse.
        If Posicion < 2 OrElse Not Short.TryParse(Mid(Valor, 1, Posicion - 1), Globalization.NumberStyles.None, Nothing, Nothing) OrElse Not Integer.TryParse(Mid(Valor, Posicion + 1), Globalization.NumberStyles.None, Nothing, Nothing) Then ContErrores += 1

        If ContErrores > 0 Then
            ValNumeroDocPago = False
            Me.pDocPago = Valor
            Me.pDESCRIPCION = "Diagnosticos = Número Documento Pago No Valido"
            Me.pOBSERVACIONES = "Diagnosticos = El Valor consigando está fuera del rango numerico [0-9] o el cuarto caracter es diferente de '-' "
            ArrErr.Add("DDIA " & " El Valor consigando está fuera del rango numerico [0-9] o el cuarto caracter es diferente de '-' ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            ' On success the parts are parsed again to drop leading zeros. For example,
            ' "001-0001234" gives Posicion 4, Serie "1" and Numero "1234", so pDocPago becomes
            ' "1-1234". That normalized form is what idFactura and the error rows carry.
            ValNumeroDocPago = True
            Posicion = InStr(Valor, "-")
            Serie = CStr(Short.Parse(Mid(Valor, 1, Posicion - 1)))
            Numero = CStr(Integer.Parse(Mid(Valor, Posicion + 1)))
            Me.pDocPago = Serie & "-" & Numero
        End If
    End Function
    Public Function CorrelativoAtencion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim ContErrores As Integer = 0
        Dim Caracter As String
        CorrelativoAtencion = False
        ' Every character must pass Char.IsNumber, so a padded field such as "12   " fails on its
        ' three spaces but records a single error.
        Dim carac() As Char = Valor.ToCharArray
        'El numero consignamo debe estar en el rango numerico entre 0 y 9 
        For I As Integer = 0 To carac.Length - 1
            Caracter = carac(I)
            If Not Char.IsNumber(CChar(Caracter)) Then
                ContErrores += 1
            End If
        Next


        ' Any character other than a digit rejects the value. An empty value is accepted.
        If ContErrores > 0 Then
            CorrelativoAtencion = False
            Me.pCorreAtencion = Valor
            Me.pDESCRIPCION = "Diagnosticos = Número Correlativo de Atención no Valido"
            Me.pOBSERVACIONES = "Diagnosticos = El Valor consigando está fuera del rango numerico [0-9]"
            ArrErr.Add("DDIA " & " El Valor consigando está fuera del rango numerico [0-9] ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            CorrelativoAtencion = True
            Me.pCorreAtencion = Valor
        End If
    End Function
    Public Function CodigoEnfermedad(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        CodigoEnfermedad = False

        ' No lookup is made here; only emptiness is tested, so any value of at least one
        ' character, blanks included, passes. An empty value comes from a blank correction or from
        ' a line shorter than 35 characters, where Mid returns an empty string.
        If Not (Len(Valor) > 0) Then
            CodigoEnfermedad = False
            Me.pCodigoEnfermedad = Valor
            Me.pDESCRIPCION = "Diagnosticos = Codigo de Enfermedad no Valido"
            Me.pOBSERVACIONES = "Diagnosticos = El Valor consigando no se encuentra registrado en la tabla de enferemdades segun el CIE 10"
            ArrErr.Add("DDIA " & " El Valor consigando no se encuentra registrado en la tabla de enferemdades segun el CIE 10 ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            CodigoEnfermedad = True
            Me.pCodigoEnfermedad = Valor
        End If
    End Function
    Public Function TipoDiagnostico(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        'Debe contener exactamente 1 caracter char P=Principal D=Definitivo
        'Se puede dejar en blanco si esque el característica no lo exige
        TipoDiagnostico = False
        ' Because "" is accepted, a line ending before position 42 passes this field. A single
        ' space does not, since " " is not equal to "".
        If Valor = "P" Or Valor = "D" Or Valor = "" Then
            TipoDiagnostico = True
            Me.pTipoDiagnostico = Valor
        Else
            TipoDiagnostico = False
            Me.pTipoDiagnostico = Valor
            Me.pDESCRIPCION = "Tipo de Diagnostico No Valido"
            Me.pOBSERVACIONES = "Diagnosticos = El Valor consigando es diferente de ['P','D']"
            ArrErr.Add("DDIA " & " El Valor consigando es diferente de ['P','D'] ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    Public Function CalificacionDiagnostico(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        'Debe contener exactamente 1 caracter char 1=Sospechoso 2=Confirmado
        CalificacionDiagnostico = False
        ' Unlike field 7, an empty value fails here, so a line shorter than 43 characters always
        ' gets an error for field 8.
        If Valor = "1" Or Valor = "2" Then
            CalificacionDiagnostico = True
            Me.pCalificaDiag = Valor
        Else
            CalificacionDiagnostico = False
            Me.pCalificaDiag = Valor
            Me.pDESCRIPCION = "Diagnosticos = Calificación de Diagnostico no Valido"
            Me.pOBSERVACIONES = "Diagnosticos = El Valor consigando es diferente de ['1','2']"
            ArrErr.Add("DDIA " & " El Valor consigando es diferente de ['1','2'] ")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
    End Function
    ''' <summary>
    ''' Validates one line. dRows holds this line's correction rows sorted by iCampo. The function's
    ''' own return value is never assigned, so it is always False, and callers read
    ''' pValidaDiagnostico instead.
    ''' </summary>
    Public Function ValidarDiagnostico(ByVal linea As String, ByVal iFila As Integer, Optional ByVal dRows() As DataRow = Nothing) As Boolean
        Try
            Dim ContErrores As Integer
            Dim drwCorregir As DataRow
            Dim Valor As String
            ContErrores = 0
            drwCorregir = Nothing
            Valor = ""
#Region "Validación de Campos"
            ' Field layout by 1-based position: RUC 1-11, sede 12-16, payment document type 17-18,
            ' payment document 19-29, correlativo 30-34, disease code 35-41, diagnosis type 42,
            ' qualification 43. Positions 44-57 are carried unchecked into c_nro_recep_eps. Mid
            ' returns a shorter or empty string when the line ends early, so short lines fail the
            ' checks instead of throwing.
            Valor = Mid(linea, 1, 11)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    ' The first correction row whose iCampo matches the field replaces the text
                    ' cut from the line, and the rest are ignored. The same lookup is repeated for
                    ' fields 2 to 8 below.
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 1 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Every check runs even after an earlier one fails, so all errors of a line are
            ' collected in one pass.
            If Not RucEntidadFactura(Valor, 1) Then 'CAMPO 1
                ContErrores += 1
            End If

            Valor = Mid(linea, 12, 5)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 2 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not SedeFActura(Valor, 2) Then 'CAMPO 2
                ContErrores += 1
            End If

            ' The clinic lookup uses the RUC and sede as checked above, after their corrections, so
            ' a correction to field 1 or 2 can clear this error.
            If Not bExisteClinica(Me.pRucFactura, Me.pSedeFactura) Then 'Nueva Validación- Consulta BD
                ContErrores += 1
            End If

            Valor = Mid(linea, 17, 2)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 3 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValTipoDocPago(Valor, 3) Then 'CAMPO 3
                ContErrores += 1
            End If

            Valor = Mid(linea, 19, 11)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 4 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not ValNumeroDocPago(Valor, 4) Then 'CAMPO 4
                ContErrores += 1
            End If

            Valor = Mid(linea, 30, 5)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 5 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not CorrelativoAtencion(Valor, 5) Then 'CAMPO 5
                ContErrores += 1
            End If

            Valor = Mid(linea, 35, 7)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 6 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not CodigoEnfermedad(Valor, 6) Then 'CAMPO 6
                ContErrores += 1
            End If

            Valor = Mid(linea, 42, 1)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 7 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not TipoDiagnostico(Valor, 7) Then 'CAMPO 7
                ContErrores += 1
            End If

            Valor = Mid(linea, 43, 1)
            If Not (dRows Is Nothing) Then
                If dRows.Length > 0 Then
                    For Each drwCorregir In dRows
                        If drwCorregir.Item("iCampo") = 8 Then
                            Valor = drwCorregir.Item("sDato")
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not CalificacionDiagnostico(Valor, 8) Then 'CAMPO 8
                ContErrores += 1
            End If
#End Region

            'Caso de uso 7.4.2. Mecanismo de validación del archivo físico de diagnósticos 

#Region "Acciones si los datos estan correctos"
            'Caso de uso 7.4.3. Comprobación de integridad del archivo físico de diagnósticos
            If ContErrores = 0 Then '0 errores
                'Generamos la estructura de Daigostico Validados
                Me.EstructuraDiagnosticos(Me.pRucFactura.ToString, Me.pSedeFactura, Me.pTipoDocPago, Me.pDocPago, Me.pCorreAtencion, Me.pCodigoEnfermedad,
                                          Me.pTipoDiagnostico, Me.pCalificaDiag, Mid(linea, 44, 14), Me.pRucFactura.ToString & Me.pSedeFactura & Me.pTipoDocPago & Me.pDocPago)

                ' The accepted row's idFactura joins RUC, sede, document type and normalized
                ' document; RUC R, sede "00001", type "01" and "1-1234" give R & "00001011-1234".
                ' The error lists are already empty here because every failing check also raised
                ' ContErrores.
                Me.pValidaDiagnostico = 1
            Else
                ' Writes one TError row per collected failure. IDERROR is the failure's 1-based
                ' position within this line, and IDFACTURA receives pDocPago. Every row of the
                ' line shares the last failure's DESCRIPCION, while OBSERVACIONES holds each row's
                ' own message. The correlativo is stored as a number only when numeric, otherwise
                ' 0.
                For I As Integer = 0 To ArrErr.Count - 1
                    Me.EstructuraError(I + 1, Me.pRucFactura, Me.pSedeFactura, Me.pTipoDocPago, Me.pDocPago.ToString, _
                                       Format(Now, "dd/MM/yyyy HH:mm:ss"), Me.pDESCRIPCION, _
                                       ArrErr(I).ToString, If(IsNumeric(Me.pCorreAtencion), CInt(Me.pCorreAtencion), 0), 0, linea, 0, iFila, ArrErrCampo(I), ArrErrDato(I))

                Next
                Me.pValidaDiagnostico = 0
                ' The lists must be emptied here; otherwise this line's errors would be written
                ' again with the next failing line.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If
#End Region
        Catch ex As Exception
            ' Appends the message to Diagnosticos.txt in the application folder and rethrows,
            ' which also ends ListaDiagnostico's loop through its own handler.
            Dim writer As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\Diagnosticos.txt", True)
            writer.WriteLine("ValidarDiagnostico - Error:" & ex.Message)
            writer.Close()
            writer = Nothing
            Throw ex
        End Try
    End Function
    Public Function ListaErrores() As DataTable
        Try
            ' Returns the instance's own table, not a copy, so rows from later files appear in it
            ' too. It has no columns until the first error is recorded.
            Return TError
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#Region "Estructura Diagnosticos Validos y Erroneos"
    Public Sub EstructuraDiagnosticos(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, ByVal c_nro_tip_docpago As String,
                        ByVal c_nro_doc_pago As String, ByVal c_cod_corre_atencion As String, ByVal c_cod_enfermdad As String,
                        ByVal c_cod_tipo_diagnostico As String, ByVal c_nro_clasi_diagno As String, ByVal c_nro_recep_eps As String, ByVal idFactura As String)
        Try
            ' Columns are created on the first call only, and the row keys below must match these
            ' names exactly.
            If TDiagnostico.Columns.Count = 0 Then
                TDiagnostico.Columns.Add("c_nro_ruc_presta_servi", GetType(System.String))
                TDiagnostico.Columns.Add("c_nro_sede_presta_servi", GetType(System.String))
                TDiagnostico.Columns.Add("c_nro_tip_docpago", GetType(System.String))
                TDiagnostico.Columns.Add("c_nro_doc_pago", GetType(System.String))
                TDiagnostico.Columns.Add("c_cod_corre_atencion", GetType(System.String))
                TDiagnostico.Columns.Add("c_cod_enfermdad", GetType(System.String))
                TDiagnostico.Columns.Add("c_cod_tipo_diagnostico", GetType(System.String))
                TDiagnostico.Columns.Add("c_nro_clasi_diagno", GetType(System.String))
                TDiagnostico.Columns.Add("c_nro_recep_eps", GetType(System.String))
                TDiagnostico.Columns.Add("idFactura", GetType(System.String))
            End If
            ' Every argument is dereferenced with ToString, so each must be non-null;
            ' ValidarDiagnostico has set all of them by the time it calls here.
            Dim drFila As DataRow = TDiagnostico.NewRow()
            drFila.Item("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            drFila.Item("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            drFila.Item("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            drFila.Item("c_nro_doc_pago") = c_nro_doc_pago.ToString
            drFila.Item("c_cod_corre_atencion") = c_cod_corre_atencion.ToString
            drFila.Item("c_cod_enfermdad") = c_cod_enfermdad.ToString
            drFila.Item("c_cod_tipo_diagnostico") = c_cod_tipo_diagnostico.ToString
            drFila.Item("c_nro_clasi_diagno") = c_nro_clasi_diagno.ToString
            drFila.Item("c_nro_recep_eps") = c_nro_recep_eps.ToString
            drFila.Item("idFactura") = idFactura.ToString
            TDiagnostico.Rows.Add(drFila)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, _
                               ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, _
                               ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
        Try
            ' Lazy column setup as in EstructuraDiagnosticos. The Int32 columns hold the
            ' correlativos, the unused n9Digitos, the line number and the field number.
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
            ' The integers are passed as strings here and converted back by the Int32 column type.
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

#Region "Datos consolidados por Liquidación"
    ''' <summary>
    ''' Returns only the accepted rows; errors are fetched through ListaErrores. tDatosCorregidos,
    ''' when given, needs iFila, OBSERVACIONES, iCampo and sDato columns, the shape of TError.
    ''' </summary>
    Public Function ListaDiagnostico(ByVal ruta As String, Optional ByVal tDatosCorregidos As DataTable = Nothing) As DataTable
        Dim Valido As Boolean = True
        Dim reader As System.IO.StreamReader = Nothing
        Dim iContFila As Integer = 0
        Dim dRows() As DataRow = Nothing

        Try
            Dim linea As String = ""
            Dim nConteoRegistro As Integer = 0

            reader = System.IO.File.OpenText(ruta)
            ' Peek returns -1 at end of file, so this test stays true there. The loop actually
            ' ends when ReadLine returns Nothing, and the test only stops early when the next
            ' character has code 1.
            While reader.Peek - 1 <> 0
                linea = reader.ReadLine()
                If Not linea Is Nothing Then
                    ' Counts every line read, empty ones included, so iContFila matches the file's
                    ' 1-based line number used in iFila.
                    iContFila += 1
                    If Not tDatosCorregidos Is Nothing Then
                        ' Selects this line's corrections: the row number is matched as text, and
                        ' only rows whose observation starts "DDIA " belong to this validator.
                        ' Ordering by iCampo gives ValidarDiagnostico its rows field by field.
                        dRows = tDatosCorregidos.Select("iFila='" & iContFila.ToString().Trim & "' AND OBSERVACIONES LIKE 'DDIA %'", "iCampo ASC")
                    End If
                    ValidarDiagnostico(linea, iContFila, dRows)
                    nConteoRegistro += 1
                    If Me.pValidaDiagnostico = 0 Then Valido = False
                Else
                    Exit While
                End If
            End While
            ' An empty file counts as valid. Otherwise the result is 0 if any line failed, and it
            ' stays at the last line's 1 when all lines passed.
            If nConteoRegistro = 0 Then
                Me.pValidaDiagnostico = 1
            ElseIf Not Valido Then
                Me.pValidaDiagnostico = 0
            End If
            Return TDiagnostico
        Catch ex As Exception
            ' Marks the file invalid before logging and rethrowing, so a caller that catches the
            ' exception still reads 0.
            Me.pValidaDiagnostico = 0
            Dim writer As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\Diagnosticos.txt", True)
            writer.WriteLine("ListaDiagnostico - Error: " & ex.Message)
            writer.Close()
            writer = Nothing
            Throw ex
        Finally
            ' Closes the file whether the loop ends normally or by an exception.
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Function
#End Region

#Region "Validaciones para los diagnósticos con respecto a la liquidación"
    Public Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        ' The decision comes from oLiq. On a miss the error is filed under field 1 with the RUC as
        ' its data, so a correction for field 1 is what changes the next lookup. The pipes bracket
        ' each value so surrounding spaces show in the message.
        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)
        If Not bExisteClinica Then
            Me.pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            Me.pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("DDIA " & " La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
            ArrErrCampo.Add(1)
            ArrErrDato.Add(cRuc)
        End If
    End Function
#End Region

End Class
