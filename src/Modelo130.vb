' Validates and submits a form 130 tax return through the AEAT web services, and reports the
' outcome through files written next to the input and through the process exit code. Validar reads
' the return file, posts it to the validation service, and saves either an error file or a VAL_
' PDF. Presentar reads the same return file plus a parameter file, may ask for confirmation, and
' sends a certificate-signed submission whose reply ParsePresentacion reduces to an OK# or ERROR#
' string. On success it downloads the receipt PDF by its CSV code and writes an OK file. When
' psSerieCert is given, Presentar returns to its caller instead of ending the process.
Option Explicit On

Module Modelo130

    ''' <summary>
    ''' Each handled outcome ends the process: 0 after saving the VAL_ PDF, and -1 on a read
    ''' failure, validation errors or a post exception. If TipoDevuelto is neither HTML nor PDF, no
    ''' case matches and the sub just returns.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)

        Dim oSR As System.IO.StreamReader
        Dim oRemotePost As New RemotePost
        Dim sErrores As String
        Dim sQuery As String = ""

        Try
            'Obtenemos los datos de fichero para enviar al servidor
            oSR = New System.IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))

            ' ReadToEnd takes the whole file, and removing the CRLF pairs joins its records into
            ' one string for the FIC field; a lone CR or LF is left in place. The ISO-8859-15
            ' encoding keeps accented characters as they are stored.
            sQuery = oSR.ReadToEnd.Replace(vbCrLf, "")
            oSR.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            ' Exiting here ends the process, so the post below never runs with the empty sQuery.
            Environment.Exit(-1)
        End Try

        oRemotePost.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
        oRemotePost.AddParamEncoded("IDI", "ES")
        oRemotePost.AddParamEncoded("FIC", sQuery)
        oRemotePost.AddParamEncoded("RUT", "")
        oRemotePost.AddParamEncoded("PRG", "")
        oRemotePost.AddParamEncoded("FIN", "")

        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)

        ' MOD picks the form on a validation endpoint that is shared with Modelo131, which posts
        ' to the same URL with MOD 131.
        oRemotePost.AddParamEncoded("MOD", "130")

        Try
            oRemotePost.Post()
            Select Case oRemotePost.TipoDevuelto
                Case "HTML"
                    'En caso de ser errores de validacion se ha generado un HTML
                    sErrores = ParseErroresValidacionGenerico(oRemotePost.RespuestaPostString, 99)

                    ' The error text goes next to the input under its base name; for example
                    ' C:\datos\decl.txt gives the folder C:\datos and the name decl.
                    GuardaFicheroError(sErrores, System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                ' A PDF reply means the file passed. It is saved with a VAL_ prefix, so decl.txt
                ' gives VAL_decl, which keeps it apart from the PRE_ receipt that Presentar saves.
                Case "PDF"
                    'En caso de OK se guarda el PDF
                    GuardaFicheroPDF(oRemotePost.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    'No hubo errores. Retornamos 0 indicando validación correcta
                    Environment.Exit(0)
            End Select
        Catch ex As Exception
            ' Any exception from the post or from saving the result is logged and ends the process
            ' with -1.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' psFicheroParam holds, one per line, the presenter NIF, the declarant NIF, the declarant name
    ''' and the NRC. psSerieCert selects the signing certificate and also sets how the sub finishes:
    ''' when it is empty, every outcome ends the process (0 OK, -1 error, -3 cancelled); when it is
    ''' set, the sub returns instead.
    ''' </summary>
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oRemotePost As New RemotePost
        Dim oSR As System.IO.StreamReader
        Dim sFicheroPresentar As String
        Dim sNIFPresentador As String, sNIFDeclarante As String, sNombreDeclarante As String
        Dim sResultado As String
        Dim Miconfirm As ConfirmPresentacion
        Dim iConfirm As Integer

        ' Only TEST and REAL select a submission endpoint; TEST also sets the Preproduccion flag
        ' on the dialog further down.
        Select Case psServidores
            Case "TEST"
                oRemotePost.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        'Obtenemos los datos de fichero para enviar al servidor
        sFicheroPresentar = ""

        Try

            oSR = New System.IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))

            ' This is the same read as in Validar, and the joined content is sent later as F01.
            sFicheroPresentar = oSR.ReadToEnd.Replace(vbCrLf, "")
            oSR.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            ' With a certificate serial, a failure returns to the caller instead of ending the
            ' process; the same pattern repeats at every exit point below.
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        sNIFPresentador = ""
        sNIFDeclarante = ""
        sNombreDeclarante = ""

        Try
            oSR = New System.IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' The order of the reads matters, because the NRC line read below depends on where the
            ' reader stands. ReadLine returns Nothing past the end of the file, so a short
            ' parameter file does not throw here.
            sNIFPresentador = oSR.ReadLine()
            sNIFDeclarante = oSR.ReadLine()
            sNombreDeclarante = oSR.ReadLine()

            oRemotePost.AddParamEncoded("FIRNIF", sNIFPresentador)

            ' FIRNOMBRE comes from ObtenerNombreCertificado for the presenter NIF rather than from
            ' the parameter file.
            oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sNIFPresentador))

            oRemotePost.AddParamEncoded("FIR", "FirmaBasica")

            oRemotePost.AddParamEncoded("IDI", "ES")

            oRemotePost.AddParamEncoded("F01", sFicheroPresentar)
            ' The fourth line is read straight into NRC while the reader is still open, just
            ' before it is closed.
            oRemotePost.AddParamEncoded("NRC", oSR.ReadLine)
            oSR.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        ' Starts at DialogResult.OK, so a skipped dialog sends without asking.
        iConfirm = DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            Miconfirm = New ConfirmPresentacion
            Miconfirm.Modelo = "130"
            ' The dialog shows the NIFs and the name read from the parameter file, and marks
            ' preproduction when psServidores is TEST.
            Miconfirm.Preproduccion = (psServidores = "TEST")
            Miconfirm.PresentadorNIF = sNIFPresentador
            Miconfirm.DeclaranteNIF = sNIFDeclarante
            Miconfirm.DeclaranteNombre = sNombreDeclarante
            ' ShowDialog returns a DialogResult, stored here as an Integer; any result other than
            ' OK, such as closing the window, leads to the cancel branch.
            iConfirm = Miconfirm.ShowDialog()
        End If

        If iConfirm = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    oRemotePost.PostWithCert_Modelos(sNIFPresentador, psSerieCert)
                Else
                    oRemotePost.PostWithCert_Modelos(sNIFPresentador, "")
                End If

                'Analizamos la respuesta del servidor

                sResultado = ParsePresentacion(oRemotePost.RespuestaPostString)

                Dim MisParams() As String

                ' ParsePresentacion always starts with OK# or ERROR#, so element 0 picks the
                ' branch and element 1 holds the payload; OK#c|f|h|r|j| splits into OK and
                ' c|f|h|r|j|.
                MisParams = sResultado.Split("#")

                If MisParams(0) = "ERROR" Then
                    ' On error, element 1 is the CRLF-separated list of Exx messages, written next
                    ' to the input file.
                    GuardaFicheroError(MisParams(1), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If (psSerieCert = "") Then
                        Environment.Exit(-1)
                    Else
                        Exit Sub
                    End If
                ElseIf MisParams(0) = "OK" Then
                    ''Obtenemos el PDF del CSV
                    Dim MIRemotePost As New RemotePost
                    Dim Miurl As String

                    ' For TEST the receipt host (www6) differs from the submission host (www7),
                    ' while REAL uses the same host for both.
                    Miurl = "https://"
                    Select Case psServidores
                        Case "TEST"
                            Miurl = Miurl & "www6.aeat.es"
                        Case "REAL"
                            Miurl = Miurl & "www1.agenciatributaria.gob.es"
                    End Select

                    ' The CSV is the first pipe-separated field, the CEL value, so c|f|h|r|j|
                    ' gives c. The NIF and the CSV are joined into the query string as they are.
                    MIRemotePost.Url = Miurl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sNIFPresentador & "&CSV=" & MisParams(1).Split("|")(0)

                    If psSerieCert <> "" Then
                        MIRemotePost.PostWithCert_DownloadPDF(sNIFPresentador, psSerieCert)
                    Else
                        MIRemotePost.PostWithCert_DownloadPDF(sNIFPresentador, "")
                    End If

                    ' The receipt PDF is saved only when the download returns a PDF; the OK file
                    ' is written either way.
                    If MIRemotePost.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(MIRemotePost.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The URL is appended after the trailing pipe, so the OK file reads c|f|h|r|j|
                    ' followed by the receipt address as the last field.
                    MisParams(1) &= MIRemotePost.Url

                    GuardaFicheroOK(MisParams(1), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    ' se retorna 0, por si quiere comprobarlo el usuario
                    If (psSerieCert = "") Then
                        Environment.Exit(0)
                    Else
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                ' Exceptions from signing, parsing or the download are logged; with no certificate
                ' serial the process ends with -1.
                EscribirLog(ex.ToString)
                If (psSerieCert = "") Then
                    Environment.Exit(-1)
                Else
                    Exit Sub
                End If
            End Try
        Else
            ' Reached whenever the dialog result is not OK.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If (psSerieCert = "") Then
                Environment.Exit(-3)
            Else
                Exit Sub
            End If
        End If

    End Sub


    ''' <summary>
    ''' Reduces the submission reply to one string: OK# followed by each field value and a pipe, or
    ''' ERROR# followed by each error message and a CRLF. Any reply without an &lt;E00&gt; tag takes
    ''' the OK path.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String

        Dim sRetorno As String = ""

        ' miramos si hubo errores
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            Dim sTempToParse As String, iScan As Integer, iCurrentScan As Integer
            Dim aParams As New ArrayList

            aParams.Add("CEL")
            aParams.Add("FEC")
            aParams.Add("HOR")
            aParams.Add("REG")
            aParams.Add("JUS")
            sRetorno = "OK#"
            For Each sParam As String In aParams
                ' Adding 5 skips the opening tag, which is five characters for each of these
                ' three-letter names; a tag found at index 10 puts the value at 15. The closing
                ' tag is then searched for in the remainder, so the value is everything before it.
                iScan = psHtmlToParse.IndexOf("<" & sParam & ">") + 5
                sTempToParse = psHtmlToParse.Substring(iScan)
                iCurrentScan = sTempToParse.IndexOf("</" & sParam & ">")
                sRetorno &= sTempToParse.Substring(0, iCurrentScan) & "|"
            Next
        Else
            Dim sTempToParse As String, iScan As Integer, iCurrentScan As Integer
            sRetorno = "ERROR#"
            ' Messages are read in order from E00 up to E99, and the loop stops at the first
            ' missing number; with E00 and E01 present and no E02, the result is ERROR#, msg0,
            ' CRLF, msg1, CRLF.
            For iFor As Integer = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(iFor, "00") & ">") = -1 Then Exit For
                iScan = psHtmlToParse.IndexOf("<E" & Format(iFor, "00") & ">") + 5
                sTempToParse = psHtmlToParse.Substring(iScan)
                iCurrentScan = sTempToParse.IndexOf("</E" & Format(iFor, "00") & ">")
                sRetorno &= sTempToParse.Substring(0, iCurrentScan) & vbCrLf
            Next
        End If

        Return sRetorno

    End Function

End Module
