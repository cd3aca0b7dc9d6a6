' Sends informative tax return files to the Agencia Tributaria web services in three ways. Validar
' and Imprimir post the whole file as form parameters through RemotePost and save either the
' returned PDF or parsed error text. Presentar files with one certificate post and then downloads
' the receipt PDF. PresentarTGVI files through SecureWebClient in three header-driven requests
' (initial record, data, presentation), pointing the module-level gsUrl at each endpoint before
' its request. Results are written next to the input file through GuardaFicheroError,
' GuardaFicheroPDF or GuardaFicheroOK, and most outcomes end the process with exit code 0 for
' success, -1 for failure and -3 for a user cancel.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Module Informativas

    ''' <summary>
    ''' Picks the validation endpoint and HID from year and model, posts the file content with
    ''' RemotePost, and turns the reply into a result file. Example: psAnoFiscal 2017 with piModelo
    ''' 349 goes to the zi22zilk0022 endpoint with HID "INV7349A", while 2017 with 190 goes to
    ''' ServVali with "IE7190A".
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal piModelo As Integer)

        Dim lsURL As String = ""
        Dim lsHID As String = ""
        Dim lsFic As String
        Dim lo_RemotePost As RemotePost
        Dim objReader As System.IO.StreamReader


        ' The first matching branch wins: 2017 with model 349 takes the first URL, any other year
        ' from 2017 on takes ServVali whatever the model, and before 2017 the model decides, so a
        ' model in neither list leaves lsURL empty.
        If psAnoFiscal = 2017 And piModelo = 349 Then
            'Solo para el modelo 349 del 2017 se modificaron los servidores de validacion y mensajes
            lsURL = "https://www6.aeat.es/es13/l/zi22zilk0022"
        ElseIf psAnoFiscal >= 2017 Then
            'Para el 2017 y posteriores se utilizan los servidores nuevos
            lsURL = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
        Else
            'Para el resto de modelos y ejercicios
            Select Case piModelo
                Case 184, 190, 347 'Solo utilizamos la plataforma VALIDACION en pruebas
                    lsURL = "https://www6.aeat.es/es13/l/zi22zilk0022"
                Case 180, 182, 188, 193, 198, 280, 296, 345
                    lsURL = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
            End Select
        End If

        ' The lookup covers only 2016, 2017 and, for model 349 alone, 2018; any other year or
        ' model leaves lsHID as "".
        Select Case psAnoFiscal
            Case 2016
                Select Case piModelo
                    Case 180
                        lsHID = "IE6180A"
                    Case 182
                        lsHID = "IE6182A"
                    Case 184
                        lsHID = "INV6184A"
                    Case 188
                        lsHID = "IE6188A"
                    Case 190
                        lsHID = "INV6190A"
                    Case 193
                        lsHID = "IE6193A"
                    Case 198
                        lsHID = "IE6198A"
                    Case 296
                        lsHID = "IE6296A"
                    Case 345
                        lsHID = "IE6345A"
                    Case 347
                        lsHID = "INV6347A"
                End Select
            Case 2017
                Select Case piModelo
                    Case 180
                        lsHID = "IE7180A"
                    Case 182
                        lsHID = "IE7182A"
                    Case 184
                        lsHID = "IE7184A"
                    Case 188
                        lsHID = "IE7188A"
                    Case 190
                        lsHID = "IE7190A"
                    Case 193
                        lsHID = "IE7193A"
                    Case 198
                        lsHID = "IE7198A"
                    Case 296
                        lsHID = "IE7296A"
                    Case 345
                        lsHID = "IE7345A"
                    Case 347
                        lsHID = "IE7347A"
                    Case 349
                        lsHID = "INV7349A"
                End Select
            Case 2018
                Select Case piModelo
                    Case 349
                        lsHID = "INV8349A"
                End Select
        End Select

        lo_RemotePost = New RemotePost

        Try
            ' The file is read as ISO-8859-15 and every CRLF is removed, so all records travel as
            ' one continuous string in FIC. A read failure logs the path and ends the process with
            ' -1 before any request is made.
            objReader = New System.IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsFic = objReader.ReadToEnd().Replace(vbCrLf, "")
            objReader.Close()
        Catch exc As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(exc.ToString())
            Environment.Exit(-1)
        End Try

        lo_RemotePost.Url = lsURL
        If psAnoFiscal <= 2017 Then lo_RemotePost.AddParamEncoded("HID", lsHID)
        lo_RemotePost.AddParamEncoded("IDI", "ES")
        lo_RemotePost.AddParamEncoded("LEV", "000000000000")
        lo_RemotePost.AddParamEncoded("FIC", lsFic)
        lo_RemotePost.AddParamEncoded("RUT", "")
        ' PRG depends on year and model: from 2017 on it is always empty; before 2017 models 184,
        ' 190 and 347 send PTLINKG2, the second list sends an empty value, and any other model
        ' sends no PRG at all.
        If psAnoFiscal >= 2017 Then
            lo_RemotePost.AddParamEncoded("PRG", "")
        Else
            Select Case piModelo
                Case 184, 190, 347
                    lo_RemotePost.AddParamEncoded("PRG", "PTLINKG2")
                Case 180, 182, 188, 193, 198, 280, 296, 345
                    lo_RemotePost.AddParamEncoded("PRG", "")
            End Select
        End If
        lo_RemotePost.AddParamEncoded("FIN", "")
        lo_RemotePost.AddParamEncoded("EJF", psAnoFiscal)
        lo_RemotePost.AddParamEncoded("MOD", piModelo)

        Dim lsErrores As String = ""
        Try
            lo_RemotePost.Post()
            ' An HTML reply is treated as a rejection and a PDF reply as the validation report.
            ' HTML containing an "<errores>" tag goes to the XML parser, any other HTML to the
            ' generic one. Any other TipoDevuelto leaves the Select, and the Sub returns without
            ' writing a result file or setting an exit code.
            Select Case lo_RemotePost.TipoDevuelto
                Case "HTML"
                    If lo_RemotePost.RespuestaPostString.IndexOf("<errores>") = -1 Then
                        lsErrores = ParseErroresValidacionGenerico(lo_RemotePost.RespuestaPostString, 99)
                    Else
                        lsErrores = ParseErroresValidacionXML(lo_RemotePost.RespuestaPostString)
                    End If
                    ' The error text is saved in the input file's folder under its base name, e.g.
                    ' datos\m347.txt gives folder datos and name m347; the process then exits with
                    ' -1.
                    GuardaFicheroError(lsErrores, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    ' The PDF gets the VAL_ prefix, e.g. VAL_m347, so it does not clash with the
                    ' error file name used for the same input.
                    GuardaFicheroPDF(lo_RemotePost.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch exc As Exception
            EscribirLog(exc.ToString())
            Environment.Exit(-1)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same read, post and save flow as Validar but against the preview endpoint, with
    ''' the host chosen by psServidores. The PDF is saved with the IMP_ prefix, and HTML replies
    ''' always go through the generic error parser.
    ''' </summary>
    Public Sub Imprimir(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal psServidores As String, ByVal piModelo As Integer)

        Dim lsURL As String = "https://"
        Dim lsFic As String
        Dim lsHID As String = ""
        Dim lo_RemotePost As RemotePost
        Dim objReader As System.IO.StreamReader

        Select Case psServidores
            Case "TEST"
                lsURL &= "www6.aeat.es"
            Case "REAL"
                lsURL &= "www2.agenciatributaria.gob.es"
        End Select

        ' From 2017 on every model uses vistaprevia. Before 2017, models 184, 190 and 347 use the
        ' zi22zilk0022 path and any model outside both lists gets no path.
        If psAnoFiscal >= 2017 Then
            lsURL &= "/wlpl/OVCT-IPDF/ovweb/vistaprevia"
        Else
            Select Case piModelo
                Case 184, 190, 347 'Solo utilizamos la plataforma VALIDACION en pruebas
                    lsURL &= "/l/zi22zilk0022"
                Case 180, 182, 188, 193, 198, 296, 345
                    lsURL &= "/wlpl/OVCT-IPDF/ovweb/vistaprevia"
            End Select
        End If

        ' There are no 2018 entries here, so lsHID stays "" for 2018; the 2018 branch below does
        ' not send HID.
        Select Case psAnoFiscal
            Case 2016
                Select Case piModelo
                    Case 180
                        lsHID = "IE6180A"
                    Case 182
                        lsHID = "IE6182A"
                    Case 184
                        lsHID = "INV6184A"
                    Case 188
                        lsHID = "IE6188A"
                    Case 190
                        lsHID = "INV6190A"
                    Case 193
                        lsHID = "IE6193A"
                    Case 198
                        lsHID = "IE6198A"
                    Case 296
                        lsHID = "IE6296A"
                    Case 345
                        lsHID = "IE6345A"
                    Case 347
                        lsHID = "INV6347A"
                End Select
            Case 2017
                Select Case piModelo
                    Case 180
                        lsHID = "IE7180A"
                    Case 182
                        lsHID = "IE7182A"
                    Case 184
                        lsHID = "IE7184A"
                    Case 188
                        lsHID = "IE7188A"
                    Case 190
                        lsHID = "IE7190A"
                    Case 193
                        lsHID = "IE7193A"
                    Case 198
                        lsHID = "IE7198A"
                    Case 296
                        lsHID = "IE7296A"
                    Case 345
                        lsHID = "IE7345A"
                    Case 347
                        lsHID = "IE7347A"
                End Select
        End Select

        lo_RemotePost = New RemotePost
        Try
            objReader = New System.IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsFic = objReader.ReadToEnd().Replace(vbCrLf, "")
            objReader.Close()
        Catch exc As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(exc.ToString())
            Environment.Exit(-1)
        End Try

        lo_RemotePost.Url = lsURL

        ' For 2018 only IDI and FIC are posted before EJF and MOD. Every other year posts the full
        ' Validar-style set with HID and empty RUT, PRG and FIN.
        If psAnoFiscal = 2018 Then
            lo_RemotePost.AddParamEncoded("IDI", "ES")
            lo_RemotePost.AddParamEncoded("FIC", lsFic)
        Else
            lo_RemotePost.AddParamEncoded("HID", lsHID)
            lo_RemotePost.AddParamEncoded("IDI", "ES")
            lo_RemotePost.AddParamEncoded("FIC", lsFic)
            lo_RemotePost.AddParamEncoded("RUT", "")
            lo_RemotePost.AddParamEncoded("PRG", "")
            lo_RemotePost.AddParamEncoded("FIN", "")
        End If

        lo_RemotePost.AddParamEncoded("EJF", psAnoFiscal)
        lo_RemotePost.AddParamEncoded("MOD", piModelo)

        Try
            lo_RemotePost.Post()
            ' Handling mirrors Validar. A TipoDevuelto other than HTML or PDF returns from the Sub
            ' without a result file.
            Select Case lo_RemotePost.TipoDevuelto
                Case "HTML"
                    Dim lsErrores As String
                    lsErrores = ParseErroresValidacionGenerico(lo_RemotePost.RespuestaPostString, 99)
                    GuardaFicheroError(lsErrores, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(lo_RemotePost.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "IMP_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch exc As Exception
            EscribirLog(exc.ToString)
            Environment.Exit(-1)
        End Try

    End Sub

    ''' <summary>
    ''' Files the whole file in one certificate post. psFicheroParam supplies, one per line, the
    ''' signer NIF, the declarant NIF and the declarant name. After confirmation it parses the reply
    ''' with ParsePresentacion. On OK it downloads the receipt PDF and writes the receipt fields
    ''' plus the download URL with GuardaFicheroOK. A non-empty psSerieCert makes each exit path
    ''' return from the Sub instead of ending the process.
    ''' </summary>
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim lo_RemotePost As New RemotePost
        Dim objReader As System.IO.StreamReader

        ' Any psServidores other than "TEST" or "REAL" leaves Url unset.
        Select Case psServidores
            Case "TEST"
                lo_RemotePost.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                lo_RemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Dim lsFic As String = ""
        Try
            objReader = New System.IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' As in Validar, the content is read as ISO-8859-15 with CRLFs removed; here it is
            ' sent as F01.
            lsFic = objReader.ReadToEnd().Replace(vbCrLf, "")
            objReader.Close()
        Catch exc As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(exc.ToString())
            ' Without a serial the process ends with -1. With a serial the Sub returns without
            ' writing any result file.
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If
        End Try

        Dim lsFirNIF As String = ""
        Dim lsNDe As String = ""
        Dim lsNomDe As String = ""
        Try
            objReader = New System.IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' The three lines are read in fixed order; a shorter file gives Nothing for the
            ' missing lines rather than an exception.
            lsFirNIF = objReader.ReadLine
            lsNDe = objReader.ReadLine
            lsNomDe = objReader.ReadLine()

            lo_RemotePost.AddParamEncoded("FIRNIF", lsFirNIF)
            ' FIRNOMBRE is looked up from the same NIF that is sent as FIRNIF, so the two fields
            ' always refer to one NIF.
            lo_RemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(lsFirNIF))
            lo_RemotePost.AddParamEncoded("FIR", "FirmaBasica")
            lo_RemotePost.AddParamEncoded("IDI", "ES")
            lo_RemotePost.AddParamEncoded("F01", lsFic)
            objReader.Close()
        Catch exc As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(exc.ToString())
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If
        End Try

        ' Starting at DialogResult.OK means filing proceeds when gbSaltarConfirmPresentacion
        ' skips the dialog. Any other dialog result takes the cancel path.
        Dim lirespConfirm As Integer = DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            Dim lo_confirm As New ConfirmPresentacion
            lo_confirm.Modelo = "Informativas"
            ' Preproduccion is True only when psServidores is exactly "TEST".
            lo_confirm.Preproduccion = psServidores = "TEST"
            lo_confirm.PresentadorNIF = lsFirNIF
            lo_confirm.DeclaranteNIF = lsNDe
            lo_confirm.DeclaranteNombre = lsNomDe
            lirespConfirm = lo_confirm.ShowDialog()
        End If

        If lirespConfirm = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    lo_RemotePost.PostWithCert_Modelos(lsFirNIF, psSerieCert)
                Else
                    lo_RemotePost.PostWithCert_Modelos(lsFirNIF, "")
                End If
                ' ParsePresentacion returns "OK#" or "ERROR#" followed by its payload, so
                ' splitting on "#" puts the status in larrRes(0) and the payload in larrRes(1). A
                ' status that is neither leaves the Try without writing anything.
                Dim lsresParse As String = ParsePresentacion(lo_RemotePost.RespuestaPostString)

                Dim larrRes() As String
                larrRes = lsresParse.Split("#")
                If larrRes(0) = "ERROR" Then
                    ' For ERROR the payload is the CRLF-separated list of error texts, written
                    ' as-is to the error file.
                    GuardaFicheroError(larrRes(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert = "" Then
                        Environment.Exit(-1)
                    Else
                        Exit Sub
                    End If
                ElseIf larrRes(0) = "OK" Then

                    'LLamamos directamente a la servlet

                    Dim lo_DownloadPost As New RemotePost
                    Dim lsURL As String = "https://"

                    Select Case psServidores
                        Case "TEST"
                            lsURL += "www6.aeat.es"
                        Case "REAL"
                            lsURL += "www1.agenciatributaria.gob.es"
                    End Select
                    ' The receipt URL uses the host for the chosen servers, ORIGEN=E, the signer
                    ' NIF, and the first pipe field of the OK payload (the CEL value) as CSV.
                    ' Example: a payload of "ABC|01-02|10:00|R1|J1|" gives CSV=ABC.
                    lo_DownloadPost.Url = lsURL & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & lsFirNIF & "&CSV=" & larrRes(1).Split("|")(0)

                    If psSerieCert <> "" Then
                        lo_DownloadPost.PostWithCert_DownloadPDF(lsFirNIF, psSerieCert)
                    Else
                        lo_DownloadPost.PostWithCert_DownloadPDF(lsFirNIF, "")
                    End If

                    ' Only a PDF reply is saved, with the PRE_ prefix. Otherwise the filing still
                    ' counts as successful and the OK file is still written.
                    If lo_DownloadPost.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(lo_DownloadPost.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The payload already ends with "|", so the appended URL becomes its sixth
                    ' field: "ABC|01-02|10:00|R1|J1|" followed by the URL.
                    larrRes(1) &= lo_DownloadPost.Url

                    GuardaFicheroOK(larrRes(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert = "" Then
                        Environment.Exit(0)
                    Else
                        Exit Sub
                    End If
                End If
            Catch exc As Exception
                EscribirLog(exc.ToString())
                If psSerieCert = "" Then
                    Environment.Exit(-1)
                Else
                    Exit Sub
                End If
            End Try
        Else
            ' A cancel ends the process with -3 only when no serial was given; with a serial the
            ' Sub just returns.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then
                Environment.Exit(-3)
            Else
                Exit Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns the filing reply into text for Presentar. With no &lt;E00&gt; tag the reply counts as
    ''' success, and the inner text of CEL, FEC, HOR, REG and JUS is joined in that order, each
    ''' followed by "|", after "OK#". Otherwise the texts of E00, E01 and so on are joined after
    ''' "ERROR#".
    ''' </summary>
    Private Function ParsePresentacion(psHtmlToParse As String) As String

        Dim lsElemento As String

        Dim lsHTMLAuxParse As String
        Dim lsHTMLParseRes As String = ""
        Dim liPosC, liPosF As Integer

        Dim i As Integer

        If psHtmlToParse.IndexOf("<E00>") = -1 Then

            Dim larrCampos As New ArrayList
            larrCampos.Add("CEL")
            larrCampos.Add("FEC")
            larrCampos.Add("HOR")
            larrCampos.Add("REG")
            larrCampos.Add("JUS")

            lsHTMLParseRes = "OK#"

            For Each lsElemento In larrCampos

                ' Each field name has three letters, so +5 skips the whole opening tag; e.g.
                ' "<FEC>" found at index 20 gives content from index 25. The closing tag is then
                ' searched only in the remainder, so it is the one after this opening tag.
                liPosC = psHtmlToParse.IndexOf("<" & lsElemento & ">") + 5
                lsHTMLAuxParse = psHtmlToParse.Substring(liPosC)
                liPosF = lsHTMLAuxParse.IndexOf("</" & lsElemento & ">")
                lsHTMLParseRes &= lsHTMLAuxParse.Substring(0, liPosF) & "|"

            Next

        Else

            lsHTMLParseRes = "ERROR#"

            ' At most 100 error entries, E00 to E99, are collected.
            For i = 0 To 99

                ' Format(i, "00") gives two digits, e.g. i = 7 gives "<E07>", so +5 skips that
                ' five-character tag. Each error text ends with CRLF, and the first missing tag
                ' ends the list.
                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then Exit For
                liPosC = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                lsHTMLAuxParse = psHtmlToParse.Substring(liPosC)
                liPosF = lsHTMLAuxParse.IndexOf("</E" & Format(i, "00") & ">")
                lsHTMLParseRes &= lsHTMLAuxParse.Substring(0, liPosF) & vbCrLf

            Next

        End If

        Return lsHTMLParseRes

    End Function

    'Presentaciones a traves de TicketGOV
    Public Sub PresentarTGVI(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        ' Files through SecureWebClient in three requests. The first carries the declaration
        ' headers and the file's first line, and its reply gives IDENVIO and SIGBLOQUE. The second
        ' sends the remaining lines under that IDENVIO. The third, sent after confirmation with
        ' FIRNIF, FIRNOMBRE and FIR headers, returns CSV, EXPEDIENTE and NUMEROREGISTROS, and the
        ' receipt PDF is then downloaded. Each request is checked through the CODIGO reply header,
        ' and a non-empty psSerieCert makes every exit a return instead of a process exit.
        Dim lsHost As String = ""
        Dim lsNDe As String = ""
        Dim lsNomDe As String = ""
        Dim lsFirNif As String = ""
        Dim li_modelo As Int16
        Dim li_ejercicio As Int16

        Try
            ' Param file lines in order: model, year, signer NIF, declarant NIF, declarant name.
            ' The reader detects the encoding from a byte order mark. CShort throws on non-numeric
            ' or out-of-Int16 text, and that is caught and logged like a missing file.
            Dim lo_ReaderParam As New StreamReader(psFicheroParam, True)

            li_modelo = CShort(lo_ReaderParam.ReadLine())
            li_ejercicio = CShort(lo_ReaderParam.ReadLine())
            lsFirNif = lo_ReaderParam.ReadLine()
            lsNDe = lo_ReaderParam.ReadLine()
            lsNomDe = lo_ReaderParam.ReadLine()
            lo_ReaderParam.Close()


        Catch exc As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(exc.ToString())
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If
        End Try

        'Comprobaciones iniciales de datos....
        Dim lo_SecureWebClient As New SecureWebClient

        ' The client uses the system default proxy and the current user's default credentials,
        ' both for itself and for the proxy.
        lo_SecureWebClient.Proxy = WebRequest.DefaultWebProxy
        lo_SecureWebClient.Credentials = CredentialCache.DefaultCredentials
        lo_SecureWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials

        ' definir el certificado a utilizar
        lo_SecureWebClient.NIFCIF = lsFirNif

        lo_SecureWebClient.Headers.Set("Content-Type", "text/plain")
        lo_SecureWebClient.Headers.Set("MODELO", li_modelo.ToString())
        lo_SecureWebClient.Headers.Set("EJERCICIO", li_ejercicio.ToString())

        Dim lsCodigo As String
        Dim lsMensaje As String
        Dim lsIDEnvio As String
        Dim lsSigBloque As String
        Dim lsEstado As String
        Dim lsContenido As String
        Dim lsContenidoMas As String
        Dim lsRespuesta As String
        Dim lsPeriodo As String

        ' gsUrl is module-level state. It is reassigned before each UploadString to the REAL or
        ' test variant of the endpoint for that step.
        If psServidores = "REAL" Then
            gsUrl = gsUrlIniEnv
        Else
            gsUrl = gsUrlIniEnvT
        End If

        Dim liPos As Integer
        Dim lsFicAux As String

        ' PERIODO is the two characters after the first hyphen in the file's base name. E.g.
        ' "347-0A_datos" gives "0A", and "347-00x" gives "00", which is sent as "0A". With no
        ' hyphen IndexOf returns -1, so the first two characters are used; fewer than two
        ' characters after that point make Substring throw.
        lsFicAux = Path.GetFileNameWithoutExtension(psFicheroValidar)
        liPos = lsFicAux.IndexOf("-") + 1
        lsPeriodo = lsFicAux.Substring(liPos, 2)
        If lsPeriodo = "0" Or lsPeriodo = "00" Then
            lsPeriodo = "0A"
        End If

        lo_SecureWebClient.Headers.Set("PERIODO", lsPeriodo)

        'Cabecera
        '"MODELO"		Modelo de declaración.

        '"EJERCICIO"	Ejercicio fiscal objeto de la declaración (AAAA).

        '"PERIODO"		Periodo de la declaración (1T, 2T, 3T, 4T, A1, A2, A3, AA, 01, 02, …, 12, 0A).

        '"NIF"			NIF del obligado tributario.
        '				Alfanumérico de longitud 9.
        '				Sólo se permiten los siguientes caracteres: "A" a "Z", "0" a "9".
        '				Sólo puede contener caracteres alfabéticos los 3 últimos caracteres.
        '				El NIF "00000000T", y todos aquellos NIF que contengan únicamente caracteres numéricos no de usuario.

        '"NOMBRE"		Nombre o razón social del obligado tributario.
        '				Carácter.
        '				Longitud mínima de 4 caracteres.
        '				No pueden contener los caracteres '/' ó '|'.
        '				No contendrá caracteres especiales, exceptuando la virgulilla o tilde '~'.
        '				No deberá comenzar por los caracteres INTERESADO o ESPONTANEA.

        '"NDC"			Número de justificante de la declaración a complementar.
        '				- Longitud mínima: 13.
        '				- Longitud máxima: 22.
        '				- Caracteres permitidos:
        '					- Los números "0" hasta el "9".
        '					- Los caracteres "." y "-".
        '				Este campo sólo es de cumplimentación obligatoria cuando el tipo de envío es
        '				complementario o sustitutivo ("DC" = "C" ó "S").
        '				Ejemplo: 3159913455339

        '"DC"			Tipo de envío.
        '				Carácter.
        '				Posibles valores:
        '					"C"	Envío complementario.
        '					"S"	Envío sustitutivo.
        '				Si el campo es distinto de los valores antes especificados, el sistema supondrá
        '				que se trata de un envío ordinario (equivale a “dejar el campo vacío”).
        '				Ejemplo: C

        Dim lsNDC As String

        ' NDC is always sent empty and DC is never set.
        lsNDC = ""

        lo_SecureWebClient.Headers.Set("NDC", lsNDC)

        'definimos por defecto espanol
        lo_SecureWebClient.Headers.Set("IDIOMA", "ES")


        '"NUMBLOQUES"	Número de bloques a enviar (para el caso de dividir el fichero del envío en bloques).
        '				No es necesario enviar los cabeceros hasta el último bloque.
        '				El dato debe ser numérico.

        '"CODIFICACION" Codificación del contenido que se envía.
        '				Sólo será “UTF8”, “UNICODE” o “ISO8859-1”.
        '				Cuando no se incluye esta cabecera, se supondrá por defecto la codificación ISO8859-1.

        Dim licontBloques As Double
        Dim liLineasProcesar As Double

        'Calculamos los bloques....
        Try
            ' The line count minus one leaves out the first line, which the initial request sends
            ' separately. Only the count is used here, so the default encoding of ReadAllLines
            ' does not matter.
            liLineasProcesar = System.IO.File.ReadAllLines(psFicheroValidar).Length() - 1
        Catch exc As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(exc.ToString())
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If
        End Try

        ' NUMBLOQUES comes from remaining lines divided by 40000: no remaining lines gives "0", up
        ' to 40000 gives "1", and above that the ceiling, e.g. 90000 gives 2.25 and "3". The value
        ' only fills the header; all remaining lines are still sent in one data request below.
        licontBloques = liLineasProcesar / 40000

        Select Case licontBloques
            Case 0
                lo_SecureWebClient.Headers.Set("NUMBLOQUES", "0")
            Case Is <= 1
                lo_SecureWebClient.Headers.Set("NUMBLOQUES", "1")
            Case Else  'En caso de que el pentium pudiera con mas bloques...
                lo_SecureWebClient.Headers.Set("NUMBLOQUES", Math.Ceiling(licontBloques).ToString())
        End Select

        lo_SecureWebClient.Headers.Set("CODIFICACION", "ISO8859-1")

        'Procesamiento
        Dim lo_ReaderEnvio As New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
        ' Only the first line goes in the initial request body. The reader stays open, so the data
        ' step continues from the second line.
        Dim lsRecord As String = lo_ReaderEnvio.ReadLine()

        If psServidores = "REAL" Then
            gsUrl = gsUrlIniEnv
        Else
            gsUrl = gsUrlIniEnvT
        End If

        Try
            lsRespuesta = lo_SecureWebClient.UploadString(gsUrl, "POST", lsRecord)

            lsCodigo = lo_SecureWebClient.ResponseHeaders("CODIGO")
            lsMensaje = lo_SecureWebClient.ResponseHeaders("MENSAJE")
            ' Any CODIGO other than "0" writes "CODIGO - MENSAJE" to the error file and closes the
            ' reader and client before leaving.
            If lsCodigo <> "0" Then
                Dim lsError As String
                lsError = lsCodigo & " - " & lsMensaje
                GuardaFicheroError(lsError, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                lo_ReaderEnvio.Close()
                lo_SecureWebClient.Dispose()
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End If

            lsIDEnvio = lo_SecureWebClient.ResponseHeaders("IDENVIO")
            lsEstado = lo_SecureWebClient.ResponseHeaders("ESTADO")
            lsSigBloque = lo_SecureWebClient.ResponseHeaders("SIGBLOQUE")

            'Ahora enviamos los datos
            lo_SecureWebClient.Headers.Clear()
            ' Headers were cleared first, so MODELO, EJERCICIO, PERIODO and the other declaration
            ' headers are not resent. The data request identifies the submission only by IDENVIO
            ' and uses SIGBLOQUE from the initial reply as its block number.
            lo_SecureWebClient.Headers.Set("Content-Type", "text/plain")
            lo_SecureWebClient.Headers.Set("IDENVIO", lsIDEnvio)
            lo_SecureWebClient.Headers.Set("NUMBLOQUE", lsSigBloque)
            lo_SecureWebClient.Headers.Set("CODIFICACION", "ISO8859-1")

            'Enviamos el bloque
            lsContenido = ""
            ' ReadLine drops line endings, so the remaining lines are joined with no separator,
            ' the same way Presentar strips CRLF before posting.
            While Not lo_ReaderEnvio.EndOfStream
                lsContenidoMas = lo_ReaderEnvio.ReadLine()
                lsContenido = lsContenido + lsContenidoMas
            End While
            lo_ReaderEnvio.Close()

            If psServidores = "REAL" Then
                gsUrl = gsUrlEnvDat
            Else
                gsUrl = gsUrlEnvDatT
            End If

            lsRespuesta = lo_SecureWebClient.UploadString(gsUrl, "POST", lsContenido)
            lsCodigo = lo_SecureWebClient.ResponseHeaders("CODIGO")
            lsMensaje = lo_SecureWebClient.ResponseHeaders("MENSAJE")
            lsEstado = lo_SecureWebClient.ResponseHeaders("ESTADO")
            ' This check fails only when CODIGO is not "0" and ESTADO is not "FINALIZADO" at once;
            ' e.g. CODIGO "3" with ESTADO "FINALIZADO" goes on to confirmation.
            If lsCodigo <> "0" And lsEstado <> "FINALIZADO" Then
                Dim lsError As String
                lsError = lsCodigo & " - " & lsMensaje
                GuardaFicheroError(lsError, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                lo_ReaderEnvio.Close()
                lo_SecureWebClient.Dispose()
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End If
        Catch exc As Exception
            EscribirLog(exc.ToString())
            lo_ReaderEnvio.Close()
            lo_SecureWebClient.Dispose()
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End Try

        ' The dialog appears only after both uploads have succeeded, so a cancel skips just the
        ' presentation request.
        Dim lirespConfirm As Integer = DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            Dim lo_confirm As New ConfirmPresentacion
            ' The dialog label carries the model number, e.g. "Informativas 347" for model 347.
            lo_confirm.Modelo = "Informativas " & li_modelo.ToString
            lo_confirm.Preproduccion = psServidores = "TEST"
            lo_confirm.PresentadorNIF = lsFirNif
            lo_confirm.DeclaranteNIF = lsNDe
            lo_confirm.DeclaranteNombre = lsNomDe
            lirespConfirm = lo_confirm.ShowDialog()
        End If


        If lirespConfirm = DialogResult.OK Then
            Try
                ' Headers are cleared again so that only IDENVIO and the signer fields go with the
                ' presentation request.
                lo_SecureWebClient.Headers.Clear()
                lo_SecureWebClient.Headers.Set("Content-Type", "text/plain")
                lo_SecureWebClient.Headers.Set("IDENVIO", lsIDEnvio)
                lo_SecureWebClient.Headers.Set("FIRNIF", lsFirNif)
                lo_SecureWebClient.Headers.Set("FIRNOMBRE", ObtenerNombreCertificado(lsFirNif))
                lo_SecureWebClient.Headers.Set("FIR", "FirmaBasica")

                If psServidores = "REAL" Then
                    gsUrl = gsUrlPresEnv
                Else
                    gsUrl = gsUrlPresEnvT
                End If

                'Aquí no paso contenido.
                lsRespuesta = lo_SecureWebClient.UploadString(gsUrl, "POST", "")
                lsCodigo = lo_SecureWebClient.ResponseHeaders("CODIGO")
                lsMensaje = lo_SecureWebClient.ResponseHeaders("MENSAJE")
                lsEstado = lo_SecureWebClient.ResponseHeaders("ESTADO")

                ' Same two-part rule as the data step: either CODIGO "0" or ESTADO "PRESENTADO" is
                ' enough to continue.
                If lsCodigo <> "0" And lsEstado <> "PRESENTADO" Then
                    Dim lsError As String
                    lsError = lsCodigo & " - " & lsMensaje
                    GuardaFicheroError(lsError, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    lo_ReaderEnvio.Close()
                    lo_SecureWebClient.Dispose()
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(-1)
                    End If
                End If

                Dim lsCSV As String
                Dim lsExpediente As String
                Dim lsNRegistros As String

                ' The three receipt values are read from the presentation reply before the client
                ' is disposed.
                lsCSV = lo_SecureWebClient.ResponseHeaders("CSV")
                lsExpediente = lo_SecureWebClient.ResponseHeaders("EXPEDIENTE")
                lsNRegistros = lo_SecureWebClient.ResponseHeaders("NUMEROREGISTROS")
                lo_SecureWebClient.Dispose()


                'Si no da ningun error, llamamos a la servlet de descarga
                Dim lo_DownloadPost As New RemotePost
                Dim lsURL As String = "https://"
                ' The www1 host is used only for "REAL"; any other psServidores value, not just
                ' "TEST", gets the test host.
                lsURL += If(psServidores = "REAL", "www1.agenciatributaria.gob.es", "www6.aeat.es")

                ' The receipt is looked up with ORIGEN=D and the CSV alone, with no NIF in the
                ' query. The download below always passes an empty serial.
                lo_DownloadPost.Url = lsURL & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=D&CSV=" & lsCSV

                lo_DownloadPost.PostWithCert_DownloadPDF(lsFirNif, "")

                If lo_DownloadPost.TipoDevuelto = "PDF" Then
                    GuardaFicheroPDF(lo_DownloadPost.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                End If

                ' lsPeriodo is reused to hold the OK text: CSV, EXPEDIENTE, NUMEROREGISTROS and
                ' the download URL, joined with "|".
                lsPeriodo = lsCSV & "|" & lsExpediente & "|" & lsNRegistros & "|" & lo_DownloadPost.Url

                GuardaFicheroOK(lsPeriodo, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(0)
                End If

            Catch exc As Exception
                EscribirLog(exc.ToString())
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End Try
        Else
            ' The cancel is logged. Without a serial the process ends with -3; with one the Sub
            ' returns.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-3)
            End If
        End If

    End Sub

End Module
