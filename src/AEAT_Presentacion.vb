' Submits a prepared declaration file to the tax agency's web service and records the outcome,
' with one module per form, each holding the same flow. Presentar reads the declaration and a
' line-based parameter file, fills a RemotePost with form fields chosen by fiscal year, optionally
' asks for confirmation, and posts with a certificate. The module's private ParsePresentacion
' turns the reply into an "OK#fields" or "ERROR#messages" string. Presentar splits that string on
' "#" and either saves an error record, or downloads a PDF receipt and saves a success record.
' With no certificate serial, every final outcome ends the process through Environment.Exit; with
' one, Presentar returns to its caller instead.
Imports System.IO
''' <summary>
''' Form 309 presentation, with one field layout for fiscal year 2019 and a shorter one for every
''' year from 2020 on.
''' </summary>
Module Modelo309
    ''' <summary>
    ''' piAnoFiscal picks the field layout and psFicheroParam is the line-based parameter file. The
    ''' folder and base name of psFicheroValidar name every output file. psServidores must be "TEST"
    ''' or "REAL" for a URL to be set here. A non-empty psSerieCert is passed to both certificate
    ''' posts and turns each exit into a plain Return. Exit codes are 0 after a saved OK record, -1
    ''' on a read, post or parse failure or an ERROR reply, and -3 when the confirmation is
    ''' declined.
    ''' </summary>
    Public Sub Presentar(piAnoFiscal As Int16, psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional ByVal psSerieCert As String = "")
        ' Collects the form fields through AddParamEncoded; after the post it holds the reply text
        ' that ParsePresentacion reads.
        Dim objRemotoPost As New RemotePost

        Dim _myStream As StreamReader
        Dim _myStreamPar As StreamReader
        Dim lsNIFPresentador As String
        Dim lsNIFDeclarante As String
        Dim lsNombreDeclarante As String

        Dim lsTextoFichero As String
        Dim lsRespuestaParse As String
        Dim lsRespuestaParseArray() As String

        '---------------------------------------------------------------------------
        '  Server to connect agency
        '--------------------------------------------------------------------------
        
        Select Case psServidores
            ' The same psServidores value is tested again later to pick the receipt host and to
            ' set the dialog's Preproduccion flag.
            Case "TEST"
                objRemotoPost.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                objRemotoPost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        '---------------------------------------------------------------------------
        '  Read File to Submit
        '--------------------------------------------------------------------------
        lsTextoFichero = ""
        Try
            ' Decoded as ISO-8859-15, the same encoding used for the parameter file below.
            _myStream = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' Every CR LF pair is removed, so a multi-line file becomes one line: "AAA" CR LF
            ' "BBB" gives "AAABBB". A lone LF stays in place.
            lsTextoFichero = _myStream.ReadToEnd.Replace(vbCrLf, "")
            _myStream.Close()

        Catch _e As Exception
            ' A failure to open or read the declaration is logged with the file name and the
            ' exception's full text, type and stack included, before leaving.
            Funciones.EscribirLog("Fichero:" & psFicheroValidar)
            Funciones.EscribirLog(_e.ToString)

            ' With a certificate serial the caller regains control; without one the whole process
            ' ends with code -1. The same choice repeats at each exit point below.
            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If

        End Try

        '---------------------------------------------------------------------------
        '  Read File with parameters
        '--------------------------------------------------------------------------
        lsNIFPresentador = ""
        lsNIFDeclarante = ""
        lsNombreDeclarante = ""

        Try

            ' The first three lines are always presenter NIF, declarant NIF and declarant name.
            ' The year branches below keep reading further lines from this same reader.
            _myStreamPar = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsNIFPresentador = _myStreamPar.ReadLine
            lsNIFDeclarante = _myStreamPar.ReadLine
            lsNombreDeclarante = _myStreamPar.ReadLine

            ' There is no Case Else, so a fiscal year below 2019 adds no form fields at all before
            ' the post.
            Select Case piAnoFiscal
                Case 2019
                    '---------------------------------------------------------------------------
                    '  Parameters of the form 2019
                    '--------------------------------------------------------------------------
                    objRemotoPost.AddParamEncoded("HID", "IE63090A")
                    objRemotoPost.AddParamEncoded("FIRNIF", lsNIFPresentador)
                    objRemotoPost.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(lsNIFPresentador))
                    objRemotoPost.AddParamEncoded("TIA", _myStreamPar.ReadLine)
                    objRemotoPost.AddParamEncoded("NDC", lsNIFDeclarante)
                    objRemotoPost.AddParamEncoded("NRC", _myStreamPar.ReadLine)
                    objRemotoPost.AddParamEncoded("ING", _myStreamPar.ReadLine)
                    ' The NRR/ICO pair and the NR1 to NR7 / IN1 to IN7 pairs are always sent empty
                    ' in this layout.
                    objRemotoPost.AddParamEncoded("NRR", "")
                    objRemotoPost.AddParamEncoded("ICO", "")

                    objRemotoPost.AddParamEncoded("NR1", "")
                    objRemotoPost.AddParamEncoded("IN1", "")

                    objRemotoPost.AddParamEncoded("NR2", "")
                    objRemotoPost.AddParamEncoded("IN2", "")
                    objRemotoPost.AddParamEncoded("NR3", "")
                    objRemotoPost.AddParamEncoded("IN3", "")
                    objRemotoPost.AddParamEncoded("NR4", "")
                    objRemotoPost.AddParamEncoded("IN4", "")
                    objRemotoPost.AddParamEncoded("NR5", "")
                    objRemotoPost.AddParamEncoded("IN5", "")
                    objRemotoPost.AddParamEncoded("NR6", "")
                    objRemotoPost.AddParamEncoded("IN6", "")
                    objRemotoPost.AddParamEncoded("NR7", "")
                    objRemotoPost.AddParamEncoded("IN7", "")
                    objRemotoPost.AddParamEncoded("CMN", "")
                    ' LOT, IDI, LEV, PUN, FIR, FIN and HID are fixed values, and CMN and TXT are
                    ' empty. Only FIRNIF, FIRNOMBRE, TIA, NDC, NRC, ING and F01 vary per
                    ' submission.
                    objRemotoPost.AddParamEncoded("LOT", "0")
                    objRemotoPost.AddParamEncoded("IDI", "ES")
                    objRemotoPost.AddParamEncoded("LEV", "000000000000")
                    ' F01 carries the whole declaration text read above, with its line breaks
                    ' removed, so that read must succeed before this step.
                    objRemotoPost.AddParamEncoded("F01", lsTextoFichero)
                    objRemotoPost.AddParamEncoded("PUN", "00000000")
                    objRemotoPost.AddParamEncoded("TXT", "")

                    objRemotoPost.AddParamEncoded("FIR", "FirmaBasica")
                    objRemotoPost.AddParamEncoded("FIN", "F")

                ' Every year from 2020 sends only the signer fields, FIR, IDI and the declaration.
                ' No line past the third is read, and the declarant NIF is used only by the
                ' confirmation dialog.
                Case Is >= 2020
                    '---------------------------------------------------------------------------
                    '  Parameters of the form from 2020
                    '--------------------------------------------------------------------------

                    objRemotoPost.AddParamEncoded("FIRNIF", lsNIFPresentador)
                    objRemotoPost.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(lsNIFPresentador))
                    objRemotoPost.AddParamEncoded("FIR", "FirmaBasica")

                    objRemotoPost.AddParamEncoded("IDI", "ES")
                    objRemotoPost.AddParamEncoded("F01", lsTextoFichero)
            End Select
            ' The reader is closed only after the Select, since the 2019 branch still reads from
            ' it.
            _myStreamPar.Close()

        Catch _e As Exception
            ' Exceptions from ObtenerNombreCertificado or AddParamEncoded also land here, because
            ' they run inside this Try, and are logged under the parameter file's name.
            Funciones.EscribirLog("Fichero:" & psFicheroParam)
            Funciones.EscribirLog(_e.ToString)

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If

        End Try

        '---------------------------------------------------------------------------
        '  Confirm Presentacion
        '--------------------------------------------------------------------------
        Dim liDialogResult As Integer
        ' Starts as OK so that, when gbSaltarConfirmPresentacion is set, the submission proceeds
        ' with no dialog.
        liDialogResult = DialogResult.OK

        If Funciones.gbSaltarConfirmPresentacion = False Then
            ' The modal dialog shows the form number, both NIFs and the declarant name. Any result
            ' other than OK, including closing the window, leads to the cancel branch.
            Dim _formConfirm As New ConfirmPresentacion
            _formConfirm.Modelo = "309"
            _formConfirm.Preproduccion = (psServidores = "TEST")
            _formConfirm.PresentadorNIF = lsNIFPresentador
            _formConfirm.DeclaranteNIF = lsNIFDeclarante
            _formConfirm.DeclaranteNombre = lsNombreDeclarante
            liDialogResult = _formConfirm.ShowDialog()
        End If

        If liDialogResult = DialogResult.OK Then
            '---------------------------------------------------------------------------
            '  Submit File
            '--------------------------------------------------------------------------
            Try
                ' Both branches end up passing psSerieCert unchanged, since the else branch runs
                ' only when it is empty.
                If psSerieCert <> "" Then
                    objRemotoPost.PostWithCert_Modelos(lsNIFPresentador, psSerieCert)
                Else
                    objRemotoPost.PostWithCert_Modelos(lsNIFPresentador, "")
                End If

                '---------------------------------------------------------------------------
                '  Parse Result
                '--------------------------------------------------------------------------
                lsRespuestaParse = ParsePresentacion(objRemotoPost.RespuestaPostString)
                ' Index 0 is the status and index 1 its payload: "OK#X1|F|H|R|J|" splits into "OK"
                ' and "X1|F|H|R|J|".
                lsRespuestaParseArray = lsRespuestaParse.Split("#"c)

                '---------------------------------------------------------------------------
                'Save register submission
                '--------------------------------------------------------------------------
                If lsRespuestaParseArray(0) = "ERROR" Then
                    ' The error messages, one per line, are saved beside the declaration under its
                    ' base name; for "in\decl.txt" that is folder "in" and name "decl".
                    Funciones.GuardaFicheroError(lsRespuestaParseArray(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then
                        Return
                    Else
                        Environment.Exit(-1)
                    End If

                ElseIf lsRespuestaParseArray(0) = "OK" Then

                    '---------------------------------------------------------------------------
                    'PDF Acuse
                    '--------------------------------------------------------------------------
                    Dim objRemotoDownloadPDF As New RemotePost
                    Dim lsUrl As String

                    lsUrl = "https://"

                    ' The receipt host for TEST differs from the TEST submission host, while REAL
                    ' uses the same host for both.
                    Select Case psServidores
                        Case "TEST"
                            lsUrl &= "www6.aeat.es"
                        Case "REAL"
                            lsUrl &= "www1.agenciatributaria.gob.es"
                    End Select

                    ' The CSV value is the first "|" field of the OK payload, which is the CEL
                    ' text because ParsePresentacion writes CEL first.
                    objRemotoDownloadPDF.Url = lsUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & lsNIFPresentador & "&CSV=" & lsRespuestaParseArray(1).Split("|"c)(0)

                    If psSerieCert <> "" Then
                        ' The download runs through its own RemotePost, so the submission's reply
                        ' stays as parsed; its result kind is then read from TipoDevuelto.
                        objRemotoDownloadPDF.PostWithCert_DownloadPDF(lsNIFPresentador, psSerieCert)
                    Else
                        objRemotoDownloadPDF.PostWithCert_DownloadPDF(lsNIFPresentador, "")
                    End If

                    ' The PDF is written only when the reply is reported as "PDF", under the
                    ' declaration's base name with "PRE_" in front. The OK record below is saved
                    ' either way.
                    If objRemotoDownloadPDF.TipoDevuelto = "PDF" Then
                        Funciones.GuardaFicheroPDF(objRemotoDownloadPDF.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The URL goes right after the last field's trailing "|", so "X1|F|H|R|J|"
                    ' plus the URL becomes a six-field record.
                    lsRespuestaParseArray(1) += objRemotoDownloadPDF.Url

                    ' The OK record uses the same folder and base name as an error record would,
                    ' without the PRE_ prefix.
                    Funciones.GuardaFicheroOK(lsRespuestaParseArray(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then
                        Return
                    Else
                        ' The only place exit code 0 is produced, reached after the OK record is
                        ' saved.
                        Environment.Exit(0)
                    End If

                End If

            Catch lex As Exception
                ' Certificate, network, parsing and file-saving exceptions from the whole submit
                ' block all end up here and map to -1.
                Funciones.EscribirLog(lex.ToString)

                If psSerieCert <> "" Then
                    Return
                Else
                    Environment.Exit(-1)
                End If

            End Try
        Else
            ' Declining the dialog is logged and gets its own code, -3, distinct from the -1 used
            ' for failures.
            Funciones.EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-3)
            End If

        End If

    End Sub
    '------------------------------------------------------------------------------
    '  Parse of presentation result
    '-----------------------------------------------------------------------------
    Private Function ParsePresentacion(psHtmlToParse As String) As String

        ' Classifies the reply by whether "<E00>" appears. Without it, the reply counts as a
        ' success and the text inside the CEL, FEC, HOR, REG and JUS tags is joined, each followed
        ' by "|". With it, the messages in E00, E01 and onward are joined, each followed by CR LF.
        ' The result always starts with "OK#" or "ERROR#".
        Dim i As Integer
        Dim j As Integer
        Dim lsRetorno As String

        Dim lsTextoToParse As String
        Dim lsDatos As ArrayList
        Dim lsCampo As String

        lsRetorno = ""
        '---------------------------------------------------------------------------
        '  VALIDATE PROCESS
        '--------------------------------------------------------------------------
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            '---------------------------------------------------------------------------
            '  OK RESPONSE
            '--------------------------------------------------------------------------
            lsDatos = New ArrayList
            lsDatos.Add("CEL")
            lsDatos.Add("FEC")
            lsDatos.Add("HOR")
            lsDatos.Add("REG")
            lsDatos.Add("JUS")

            ' Fields are appended in list order, so CEL is always the first field of the payload.
            ' Presentar relies on this when it builds the receipt URL.
            lsRetorno = "OK#"

            For Each lsCampo In lsDatos

                ' The +5 skips the opening tag, which is five characters for every three-letter
                ' name here. In "ab<CEL>X1</CEL>", IndexOf gives 2, i becomes 7, and the substring
                ' starts at "X1".
                i = psHtmlToParse.IndexOf("<" & lsCampo & ">") + 5
                lsTextoToParse = psHtmlToParse.Substring(i)
                ' j is measured within the substring, so it equals the value's length: in
                ' "X1</CEL>..." it is 2, and Substring(0, 2) gives "X1". Only the first occurrence
                ' of each tag is used.
                j = lsTextoToParse.IndexOf("</" & lsCampo & ">")
                lsRetorno += lsTextoToParse.Substring(0, j) & "|"
            Next

        Else
            '---------------------------------------------------------------------------
            '  ERROR RESPONSE
            '--------------------------------------------------------------------------
            lsRetorno = "ERROR#"

            ' Reads the codes E00 to E99 in order, up to the first one missing. "<E05>" is also five
            ' characters, so the same +5 offset applies.
            For j = 0 To 99

                ' This branch is entered only when "<E00>" exists, so at least one message is
                ' always read.
                If psHtmlToParse.IndexOf("<E" & Format(j, "00") & ">") = -1 Then Exit For
                i = psHtmlToParse.IndexOf("<E" & Format(j, "00") & ">") + 5
                lsTextoToParse = psHtmlToParse.Substring(i)
                ' Each opening tag is searched in the whole reply, so the codes may appear in any
                ' order.
                i = lsTextoToParse.IndexOf("</E" & Format(j, "00") & ">")
                ' i now holds the message length within lsTextoToParse: "<E00>A</E00><E01>B</E01>"
                ' yields "ERROR#A" CR LF "B" CR LF.
                lsRetorno += lsTextoToParse.Substring(0, i) & vbCrLf

            Next
        End If

        Return lsRetorno
    End Function
End Module

'==================================================================================================
'====================================  Modelo 322      ============================================
'==================================================================================================
Module Modelo322
    ''' <summary>
    ''' Form 322 follows the same steps as the 309 flow but takes no fiscal year. It always sends
    ''' the short field set (signer, FIR, IDI, F01), so only the first three parameter-file lines
    ''' are read.
    ''' </summary>
    Public Sub Presentar(psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional ByVal psSerieCert As String = "")
        Dim objRemotoPost As New RemotePost

        Dim _myStream As StreamReader
        Dim _myStreamPar As StreamReader
        Dim lsNIFPresentador As String
        Dim lsNIFDeclarante As String
        Dim lsNombreDeclarante As String

        Dim lsTextoFichero As String
        Dim lsRespuestaParse As String
        Dim lsRespuestaParseArray() As String

        '---------------------------------------------------------------------------
        '  Server to connect agency
        '--------------------------------------------------------------------------
        Select Case psServidores
            ' The submission URL is the same one the 309 and 353 flows use for each value.
            Case "TEST"
                objRemotoPost.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                objRemotoPost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        '---------------------------------------------------------------------------
        '  Read File to Submit
        '--------------------------------------------------------------------------
        lsTextoFichero = ""
        Try
            _myStream = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' The declaration must be read before the parameter step, because that step adds it as
            ' F01.
            lsTextoFichero = _myStream.ReadToEnd.Replace(vbCrLf, "")
            _myStream.Close()

        Catch _e As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroValidar)
            Funciones.EscribirLog(_e.ToString)

            If psSerieCert <> "" Then
                Return
            Else
                ' Read failures, post failures and rejected submissions all share code -1, so only
                ' the log tells them apart.
                Environment.Exit(-1)
            End If

        End Try

        '---------------------------------------------------------------------------
        '  Read File with parameters
        '--------------------------------------------------------------------------
        lsNIFPresentador = ""
        lsNIFDeclarante = ""
        lsNombreDeclarante = ""

        Try

            _myStreamPar = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' Declarant NIF and name feed only the confirmation dialog. Unlike the 2019 layouts of
            ' the 309 and 353 flows, which send it as NDC, no field here carries the declarant
            ' NIF.
            lsNIFPresentador = _myStreamPar.ReadLine
            lsNIFDeclarante = _myStreamPar.ReadLine
            lsNombreDeclarante = _myStreamPar.ReadLine

            '---------------------------------------------------------------------------
            '  Parameters of the form
            '--------------------------------------------------------------------------
            objRemotoPost.AddParamEncoded("FIRNIF", lsNIFPresentador)
            objRemotoPost.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(lsNIFPresentador))
            objRemotoPost.AddParamEncoded("FIR", "FirmaBasica")
            objRemotoPost.AddParamEncoded("IDI", "ES")
            objRemotoPost.AddParamEncoded("F01", lsTextoFichero)
            ' Closed only on success; every AddParamEncoded above has run by this point.
            _myStreamPar.Close()

        Catch _e As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroParam)
            Funciones.EscribirLog(_e.ToString)

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If

        End Try

        '---------------------------------------------------------------------------
        '  Confirm Presentacion
        '--------------------------------------------------------------------------
        Dim liDialogResult As Integer
        ' Preset to OK; only the dialog, when it is shown, can change it.
        liDialogResult = DialogResult.OK

        If Funciones.gbSaltarConfirmPresentacion = False Then
            Dim _formConfirm As New ConfirmPresentacion
            ' The dialog is labelled "322"; the other properties mirror the first three
            ' parameter-file lines.
            _formConfirm.Modelo = "322"
            _formConfirm.Preproduccion = (psServidores = "TEST")
            _formConfirm.PresentadorNIF = lsNIFPresentador
            _formConfirm.DeclaranteNIF = lsNIFDeclarante
            _formConfirm.DeclaranteNombre = lsNombreDeclarante
            liDialogResult = _formConfirm.ShowDialog()
        End If

        If liDialogResult = DialogResult.OK Then
            '---------------------------------------------------------------------------
            '  Submit File
            '--------------------------------------------------------------------------
            Try
                If psSerieCert <> "" Then
                    objRemotoPost.PostWithCert_Modelos(lsNIFPresentador, psSerieCert)
                Else
                    objRemotoPost.PostWithCert_Modelos(lsNIFPresentador, "")
                End If

                '---------------------------------------------------------------------------
                '  Parse Result
                '--------------------------------------------------------------------------
                lsRespuestaParse = ParsePresentacion(objRemotoPost.RespuestaPostString)
                ' Index 1 exists for both statuses because the parser always writes a "#" right
                ' after the status word.
                lsRespuestaParseArray = lsRespuestaParse.Split("#"c)
                '---------------------------------------------------------------------------
                'Save register submission
                '--------------------------------------------------------------------------

                If lsRespuestaParseArray(0) = "ERROR" Then
                    ' On ERROR no receipt is requested; only the message list is saved.
                    Funciones.GuardaFicheroError(lsRespuestaParseArray(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then
                        Return
                    Else
                        Environment.Exit(-1)
                    End If

                ElseIf lsRespuestaParseArray(0) = "OK" Then

                    '---------------------------------------------------------------------------
                    'PDF Acuse
                    '--------------------------------------------------------------------------
                    Dim objRemotoDownloadPDF As New RemotePost
                    Dim lsUrl As String

                    lsUrl = "https://"

                    Select Case psServidores
                        Case "TEST"
                            lsUrl &= "www6.aeat.es"
                        Case "REAL"
                            lsUrl &= "www1.agenciatributaria.gob.es"
                    End Select

                    ' Splitting on "|" and taking element 0 yields the CEL text even when later
                    ' fields are empty.
                    objRemotoDownloadPDF.Url = lsUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & lsNIFPresentador & "&CSV=" & lsRespuestaParseArray(1).Split("|"c)(0)

                    If psSerieCert <> "" Then
                        objRemotoDownloadPDF.PostWithCert_DownloadPDF(lsNIFPresentador, psSerieCert)
                    Else
                        objRemotoDownloadPDF.PostWithCert_DownloadPDF(lsNIFPresentador, "")
                    End If

                    ' When the download is not reported as PDF, no receipt file is written, yet
                    ' the flow still saves an OK record and exits with 0.
                    If objRemotoDownloadPDF.TipoDevuelto = "PDF" Then
                        Funciones.GuardaFicheroPDF(objRemotoDownloadPDF.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The receipt URL is stored with the fields, whether or not the PDF was saved.
                    lsRespuestaParseArray(1) += objRemotoDownloadPDF.Url

                    Funciones.GuardaFicheroOK(lsRespuestaParseArray(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then
                        Return
                    Else
                        Environment.Exit(0)
                    End If

                End If

            Catch lex As Exception
                ' Logged without the file name, unlike the two read steps above.
                Funciones.EscribirLog(lex.ToString)

                If psSerieCert <> "" Then
                    Return
                Else
                    Environment.Exit(-1)
                End If

            End Try
        Else
            ' Reached only when the dialog was shown and not confirmed; with
            ' gbSaltarConfirmPresentacion set, this branch never runs.
            Funciones.EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-3)
            End If

        End If

    End Sub
    '------------------------------------------------------------------------------
    '  Parse of presentation result form
    '-----------------------------------------------------------------------------
    Private Function ParsePresentacion(psHtmlToParse As String) As String

        ' Same logic as the 309 parser. Each module keeps its own private copy, so a change to the
        ' reply format must be made in all three.
        Dim i As Integer
        Dim j As Integer
        Dim lsRetorno As String

        Dim lsTextoToParse As String
        Dim lsDatos As ArrayList
        Dim lsCampo As String

        lsRetorno = ""
        '---------------------------------------------------------------------------
        '  VALIDATE PROCESS
        '--------------------------------------------------------------------------
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            '---------------------------------------------------------------------------
            '  OK RESPONSE
            '--------------------------------------------------------------------------
            lsDatos = New ArrayList
            lsDatos.Add("CEL")
            lsDatos.Add("FEC")
            lsDatos.Add("HOR")
            lsDatos.Add("REG")
            lsDatos.Add("JUS")

            lsRetorno = "OK#"

            For Each lsCampo In lsDatos

                ' Tag names are matched exactly, including case, and only the first occurrence
                ' counts.
                i = psHtmlToParse.IndexOf("<" & lsCampo & ">") + 5
                lsTextoToParse = psHtmlToParse.Substring(i)
                j = lsTextoToParse.IndexOf("</" & lsCampo & ">")
                lsRetorno += lsTextoToParse.Substring(0, j) & "|"
            Next

        Else
            '---------------------------------------------------------------------------
            '  ERROR RESPONSE
            '--------------------------------------------------------------------------
            lsRetorno = "ERROR#"

            ' j is formatted as two digits, so the tags run from E00 to E99: for j = 7 Format
            ' gives "07" and the tag is "<E07>".
            For j = 0 To 99

                If psHtmlToParse.IndexOf("<E" & Format(j, "00") & ">") = -1 Then Exit For
                i = psHtmlToParse.IndexOf("<E" & Format(j, "00") & ">") + 5
                lsTextoToParse = psHtmlToParse.Substring(i)
                ' i is reused here as the message length inside lsTextoToParse, no longer as a
                ' position in the full reply.
                i = lsTextoToParse.IndexOf("</E" & Format(j, "00") & ">")
                lsRetorno += lsTextoToParse.Substring(0, i) & vbCrLf

            Next
        End If

        Return lsRetorno
    End Function
End Module

    '==================================================================================================
    '====================================  Modelo 353      ============================================
    '==================================================================================================
Module Modelo353
    ''' <summary>
    ''' Form 353 uses the long layout for 2018 and 2019, with an HID value that differs by year.
    ''' From 2020 it uses the short layout plus NRC taken from the fourth parameter-file line.
    ''' </summary>
    Public Sub Presentar(piAnoFiscal As Int16, psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional ByVal psSerieCert As String = "")
        Dim objRemotoPost As New RemotePost

        Dim _myStream As StreamReader
        Dim _myStreamPar As StreamReader
        Dim lsNIFPresentador As String
        Dim lsNIFDeclarante As String
        Dim lsNombreDeclarante As String

        Dim lsTextoFichero As String
        Dim lsRespuestaParse As String
        Dim lsRespuestaParseArray() As String

        '---------------------------------------------------------------------------
        '  Server to connect agency
        '--------------------------------------------------------------------------
        Select Case psServidores
            Case "TEST"
                objRemotoPost.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                objRemotoPost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        '---------------------------------------------------------------------------
        '  Read File to Submit
        '--------------------------------------------------------------------------
        lsTextoFichero = ""
        Try
            _myStream = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' Read exactly as in the other two forms, with every CR LF pair removed before the
            ' text becomes F01.
            lsTextoFichero = _myStream.ReadToEnd.Replace(vbCrLf, "")
            _myStream.Close()

        Catch _e As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroValidar)
            Funciones.EscribirLog(_e.ToString)

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If

        End Try

        '---------------------------------------------------------------------------
        '  Read File with parameters
        '--------------------------------------------------------------------------
        lsNIFPresentador = ""
        lsNIFDeclarante = ""
        lsNombreDeclarante = ""

        Try

            ' The same three leading lines as the other forms; the branches below may read more.
            _myStreamPar = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsNIFPresentador = _myStreamPar.ReadLine
            lsNIFDeclarante = _myStreamPar.ReadLine
            lsNombreDeclarante = _myStreamPar.ReadLine

            Select Case piAnoFiscal
                ' Either year matches here, and piAnoFiscal must be one of the two, so the two If
                ' tests add exactly one HID.
                Case 2018, 2019
                    '---------------------------------------------------------------------------
                    '  Parameters of the form
                    '--------------------------------------------------------------------------
                    If piAnoFiscal = 2018 Then
                        objRemotoPost.AddParamEncoded("HID", "IE83530A")
                    End If

                    If piAnoFiscal = 2019 Then
                        objRemotoPost.AddParamEncoded("HID", "IE93530A")
                    End If

                    objRemotoPost.AddParamEncoded("FIRNIF", lsNIFPresentador)
                    objRemotoPost.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(lsNIFPresentador))
                    objRemotoPost.AddParamEncoded("TIA", _myStreamPar.ReadLine)
                    objRemotoPost.AddParamEncoded("NDC", lsNIFDeclarante)
                    objRemotoPost.AddParamEncoded("NRC", _myStreamPar.ReadLine)
                    objRemotoPost.AddParamEncoded("ING", _myStreamPar.ReadLine)
                    objRemotoPost.AddParamEncoded("NRR", "")
                    objRemotoPost.AddParamEncoded("ICO", "")

                    objRemotoPost.AddParamEncoded("NR1", "")
                    objRemotoPost.AddParamEncoded("IN1", "")

                    objRemotoPost.AddParamEncoded("NR2", "")
                    objRemotoPost.AddParamEncoded("IN2", "")
                    objRemotoPost.AddParamEncoded("NR3", "")
                    objRemotoPost.AddParamEncoded("IN3", "")
                    objRemotoPost.AddParamEncoded("NR4", "")
                    objRemotoPost.AddParamEncoded("IN4", "")
                    objRemotoPost.AddParamEncoded("NR5", "")
                    objRemotoPost.AddParamEncoded("IN5", "")
                    objRemotoPost.AddParamEncoded("NR6", "")
                    objRemotoPost.AddParamEncoded("IN6", "")
                    objRemotoPost.AddParamEncoded("NR7", "")
                    objRemotoPost.AddParamEncoded("IN7", "")
                    objRemotoPost.AddParamEncoded("CMN", "")
                    objRemotoPost.AddParamEncoded("LOT", "0")
                    objRemotoPost.AddParamEncoded("IDI", "ES")
                    objRemotoPost.AddParamEncoded("LEV", "000000000000")
                    objRemotoPost.AddParamEncoded("F01", lsTextoFichero)
                    objRemotoPost.AddParamEncoded("PUN", "00000000")
                    objRemotoPost.AddParamEncoded("TXT", "")

                    objRemotoPost.AddParamEncoded("FIR", "FirmaBasica")
                    objRemotoPost.AddParamEncoded("FIN", "F")

                Case Is >= 2020
                    '---------------------------------------------------------------------------
                    '  Parameters of the form from 2020
                    '--------------------------------------------------------------------------

                    objRemotoPost.AddParamEncoded("FIRNIF", lsNIFPresentador)
                    objRemotoPost.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(lsNIFPresentador))
                    objRemotoPost.AddParamEncoded("FIR", "FirmaBasica")
                    objRemotoPost.AddParamEncoded("NRC", _myStreamPar.ReadLine)
                    objRemotoPost.AddParamEncoded("IDI", "ES")
                    objRemotoPost.AddParamEncoded("F01", lsTextoFichero)

            End Select
            ' Closed after both branches have finished their extra ReadLine calls.
            _myStreamPar.Close()

        Catch _e As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroParam)
            Funciones.EscribirLog(_e.ToString)

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If

        End Try

        '---------------------------------------------------------------------------
        '  Confirm Presentacion
        '--------------------------------------------------------------------------
        Dim liDialogResult As Integer
        ' Preset so that skipping the dialog counts as confirmation.
        liDialogResult = DialogResult.OK

        If Funciones.gbSaltarConfirmPresentacion = False Then
            Dim _formConfirm As New ConfirmPresentacion
            ' The dialog is labelled "353", and Preproduccion is true only for "TEST".
            _formConfirm.Modelo = "353"
            _formConfirm.Preproduccion = (psServidores = "TEST")
            _formConfirm.PresentadorNIF = lsNIFPresentador
            _formConfirm.DeclaranteNIF = lsNIFDeclarante
            _formConfirm.DeclaranteNombre = lsNombreDeclarante
            liDialogResult = _formConfirm.ShowDialog()
        End If

        If liDialogResult = DialogResult.OK Then
            '---------------------------------------------------------------------------
            '  Submit File
            '--------------------------------------------------------------------------
            Try

                ' The serial is passed straight through. The other modules pass the same value
                ' through an if/else, since their else branch runs only for an empty serial.
                objRemotoPost.PostWithCert_Modelos(lsNIFPresentador, psSerieCert)


                '---------------------------------------------------------------------------
                '  Parse Result
                '--------------------------------------------------------------------------
                lsRespuestaParse = ParsePresentacion(objRemotoPost.RespuestaPostString)
                ' "OK" or "ERROR" at index 0 decides which record is saved below.
                lsRespuestaParseArray = lsRespuestaParse.Split("#"c)
                '---------------------------------------------------------------------------
                'Save register submission
                '--------------------------------------------------------------------------

                If lsRespuestaParseArray(0) = "ERROR" Then
                    ' The error file goes beside the declaration, with the same naming as in the
                    ' other forms.
                    Funciones.GuardaFicheroError(lsRespuestaParseArray(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then
                        Return
                    Else
                        Environment.Exit(-1)
                    End If

                ElseIf lsRespuestaParseArray(0) = "OK" Then

                    '---------------------------------------------------------------------------
                    'PDF Acuse
                    '--------------------------------------------------------------------------
                    Dim objRemotoDownloadPDF As New RemotePost
                    Dim lsUrl As String

                    lsUrl = "https://"

                    Select Case psServidores
                        Case "TEST"
                            lsUrl &= "www6.aeat.es"
                        Case "REAL"
                            lsUrl &= "www1.agenciatributaria.gob.es"
                    End Select

                    ' The receipt is looked up by presenter NIF plus the CEL text taken from the
                    ' first payload field.
                    objRemotoDownloadPDF.Url = lsUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & lsNIFPresentador & "&CSV=" & lsRespuestaParseArray(1).Split("|"c)(0)

                    ' The serial is passed straight through here as well, exactly as for the
                    ' submission.
                    objRemotoDownloadPDF.PostWithCert_DownloadPDF(lsNIFPresentador, psSerieCert)
                    If objRemotoDownloadPDF.TipoDevuelto = "PDF" Then
                        Funciones.GuardaFicheroPDF(objRemotoDownloadPDF.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The record ends with the receipt URL, whether or not the PDF was saved.
                    lsRespuestaParseArray(1) += objRemotoDownloadPDF.Url

                    Funciones.GuardaFicheroOK(lsRespuestaParseArray(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    ' With a serial the caller continues; otherwise the process ends with 0 after
                    ' the OK record.
                    If psSerieCert <> "" Then
                        Return
                    Else
                        Environment.Exit(0)
                    End If

                End If

            Catch lex As Exception
                ' Any exception from the post, the parse, the download or the saves is logged here
                ' and maps to -1.
                Funciones.EscribirLog(lex.ToString)

                If psSerieCert <> "" Then
                    Return
                Else
                    Environment.Exit(-1)
                End If

            End Try
        Else
            ' Cancellation is logged in the same words for all three forms.
            Funciones.EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-3)
            End If

        End If

    End Sub
    '------------------------------------------------------------------------------
    '  Parse of presentation result
    '-----------------------------------------------------------------------------
    Private Function ParsePresentacion(psHtmlToParse As String) As String

        ' A third private copy of the reply parser, identical in logic to the other two.
        Dim i As Integer
        Dim j As Integer
        Dim lsRetorno As String

        Dim lsTextoToParse As String
        Dim lsDatos As ArrayList
        Dim lsCampo As String

        lsRetorno = ""
        '---------------------------------------------------------------------------
        '  VALIDATE PROCESS
        '--------------------------------------------------------------------------
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            '---------------------------------------------------------------------------
            '  OK RESPONSE
            '--------------------------------------------------------------------------
            lsDatos = New ArrayList
            ' Success is decided only by the absence of "<E00>", not by these tags being present.
            lsDatos.Add("CEL")
            lsDatos.Add("FEC")
            lsDatos.Add("HOR")
            lsDatos.Add("REG")
            lsDatos.Add("JUS")

            lsRetorno = "OK#"

            For Each lsCampo In lsDatos

                ' For "<FEC>ABC</FEC>", the +5 lands on "A" and "ABC|" is appended.
                i = psHtmlToParse.IndexOf("<" & lsCampo & ">") + 5
                lsTextoToParse = psHtmlToParse.Substring(i)
                j = lsTextoToParse.IndexOf("</" & lsCampo & ">")
                lsRetorno += lsTextoToParse.Substring(0, j) & "|"
            Next

        Else
            '---------------------------------------------------------------------------
            '  ERROR RESPONSE
            '--------------------------------------------------------------------------
            lsRetorno = "ERROR#"

            ' Codes are read strictly in ascending order from E00, stopping at the first number
            ' with no tag.
            For j = 0 To 99

                If psHtmlToParse.IndexOf("<E" & Format(j, "00") & ">") = -1 Then Exit For
                i = psHtmlToParse.IndexOf("<E" & Format(j, "00") & ">") + 5
                lsTextoToParse = psHtmlToParse.Substring(i)
                i = lsTextoToParse.IndexOf("</E" & Format(j, "00") & ">")
                ' Each message ends with CR LF, the same separator the error file receives.
                lsRetorno += lsTextoToParse.Substring(0, i) & vbCrLf

            Next
        End If

        ' The string always begins with "OK#" or "ERROR#", so the caller's split always has an
        ' index 1.
        Return lsRetorno
    End Function
End Module
