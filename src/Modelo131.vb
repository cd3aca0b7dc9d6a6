' Validates and submits a form 131 tax return through the AEAT web services, and signals the
' result with files placed next to the input and with the process exit code. Validar posts the
' return file to the validation service with an extra LEV field and saves either the parsed errors
' or a VAL_ PDF. Presentar combines the return file with a four-line parameter file, may ask for
' confirmation, and posts a signed submission. ParsePresentacion turns the reply into an OK# or
' ERROR# string, which drives the receipt download and the OK file. A non-empty psSerieCert makes
' Presentar return instead of ending the process.
Option Explicit On

Module Modelo131

    ''' <summary>
    ''' Every handled path ends the process, with 0 after a VAL_ PDF and -1 after a read failure,
    ''' validation errors or an exception. A TipoDevuelto other than HTML or PDF matches no case,
    ''' and the sub returns normally.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)

        Dim oSR As System.IO.StreamReader
        Dim oRemotePost As New RemotePost
        Dim sErrores As String
        Dim sQuery As String = ""

        Try
            'Obtenemos los datos de fichero para enviar al servidor
            oSR = New System.IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))

            ' The whole file becomes one string with its CRLF pairs removed, ready for FIC; a
            ' stray CR or LF survives. The ISO-8859-15 encoding preserves accented characters.
            sQuery = oSR.ReadToEnd.Replace(vbCrLf, "")
            oSR.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            ' Ending the process here means the validation post is never sent without file
            ' content.
            Environment.Exit(-1)
        End Try

        oRemotePost.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
        oRemotePost.AddParamEncoded("IDI", "ES")

        ' LEV is sent with a fixed value, and only for form 131; Modelo130 posts the same request
        ' without it.
        oRemotePost.AddParamEncoded("LEV", "000000000000")

        oRemotePost.AddParamEncoded("FIC", sQuery)
        oRemotePost.AddParamEncoded("RUT", "")
        oRemotePost.AddParamEncoded("PRG", "")
        oRemotePost.AddParamEncoded("FIN", "")

        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)

        ' The endpoint is shared with Modelo130, and only MOD and LEV differ between the two
        ' requests.
        oRemotePost.AddParamEncoded("MOD", "131")

        Try
            oRemotePost.Post()
            Select Case oRemotePost.TipoDevuelto
                Case "HTML"
                    'En caso de ser errores de validacion se ha generado un HTML
                    sErrores = ParseErroresValidacionGenerico(oRemotePost.RespuestaPostString, 99)

                    ' The errors are saved in the input's folder under its base name, so
                    ' D:\in\r131.txt gives D:\in and r131.
                    GuardaFicheroError(sErrores, System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                ' A PDF reply means validation passed, and the file is stored as VAL_ plus the
                ' base name, so r131.txt gives VAL_r131.
                Case "PDF"
                    'En caso de OK se guarda el PDF
                    GuardaFicheroPDF(oRemotePost.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    'No hubo errores. Retornamos 0 indicando validación correcta
                    Environment.Exit(0)
            End Select
        Catch ex As Exception
            ' A failure in the post or in saving is logged, and the process ends with -1.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter file lists the presenter NIF, the declarant NIF, the declarant name and the
    ''' NRC, one per line. When psSerieCert is empty, every ending calls Environment.Exit (0
    ''' success, -1 failure, -3 cancelled); when it is set, each of those points returns instead.
    ''' </summary>
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")
        Dim oRemotePost As New RemotePost
        Dim oSR As System.IO.StreamReader
        Dim sFicheroPresentar As String
        Dim sNIFPresentador As String, sNIFDeclarante As String, sNombreDeclarante As String
        Dim sResultado As String
        Dim Miconfirm As ConfirmPresentacion
        Dim iConfirm As Integer


        ' Only TEST and REAL assign a submission URL, and TEST goes to the preproduction host.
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

            ' This matches the read in Validar; the joined content later becomes F01.
            sFicheroPresentar = oSR.ReadToEnd.Replace(vbCrLf, "")
            oSR.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            ' A given certificate serial turns failures into a plain return; the same choice is
            ' made at each later exit.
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

            ' These three reads must come first, since the NRC value is whatever line the reader
            ' reaches next. ReadLine yields Nothing at the end of the file instead of throwing.
            sNIFPresentador = oSR.ReadLine()
            sNIFDeclarante = oSR.ReadLine()
            sNombreDeclarante = oSR.ReadLine()

            oRemotePost.AddParamEncoded("FIRNIF", sNIFPresentador)

            ' The signer name is looked up by the presenter NIF through ObtenerNombreCertificado,
            ' not read from the file.
            oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sNIFPresentador))



            ' Here NRC is added right after the signer fields, while Modelo130 adds it last; only
            ' the position in the request differs.
            oRemotePost.AddParamEncoded("NRC", oSR.ReadLine())


            oRemotePost.AddParamEncoded("IDI", "ES")
            oRemotePost.AddParamEncoded("F01", sFicheroPresentar)

            oRemotePost.AddParamEncoded("FIR", "FirmaBasica")
            ' The reader stays open until every field that uses it has been added.
            oSR.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        ' Starting at DialogResult.OK, skipping confirmation sends straight away.
        iConfirm = DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            Miconfirm = New ConfirmPresentacion
            Miconfirm.Modelo = "131"
            ' The dialog marks preproduction for TEST and shows the values read from the parameter
            ' file.
            Miconfirm.Preproduccion = (psServidores = "TEST")
            Miconfirm.PresentadorNIF = sNIFPresentador
            Miconfirm.DeclaranteNIF = sNIFDeclarante
            Miconfirm.DeclaranteNombre = sNombreDeclarante
            ' The DialogResult is kept as an Integer; anything but OK leads to the cancel branch
            ' with exit -3.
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

                ' The parser output always begins with OK# or ERROR#, so element 0 decides the
                ' branch; ERROR#a CRLF b CRLF gives ERROR and the message list.
                MisParams = sResultado.Split("#")

                If MisParams(0) = "ERROR" Then
                    ' The message list is written as the error file next to the input.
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

                    Miurl = "https://"
                    Select Case psServidores
                        Case "TEST"
                            ' The receipt download uses www6 for TEST, although the submission
                            ' went to www7; REAL uses one host for both.
                            Miurl = Miurl & "www6.aeat.es"
                        Case "REAL"
                            Miurl = Miurl & "www1.agenciatributaria.gob.es"
                    End Select

                    ' The CSV is the CEL value, the first field before a pipe, so from c|f|h|r|j|
                    ' it takes c. The NIF and the CSV are concatenated into the URL unchanged.
                    MIRemotePost.Url = Miurl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sNIFPresentador & "&CSV=" & MisParams(1).Split("|")(0)


                    If psSerieCert <> "" Then
                        MIRemotePost.PostWithCert_DownloadPDF(sNIFPresentador, psSerieCert)
                    Else
                        MIRemotePost.PostWithCert_DownloadPDF(sNIFPresentador, "")
                    End If


                    ' The PRE_ receipt is saved only when the reply is a PDF, and the OK file
                    ' follows in either case.
                    If MIRemotePost.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(MIRemotePost.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' Because the payload ends with a pipe, appending the URL makes it a sixth
                    ' field: c|f|h|r|j| followed by the address.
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
                ' An exception during signing, parsing or the download is logged; without a
                ' certificate serial the process exits with -1.
                EscribirLog(ex.ToString)
                If (psSerieCert = "") Then
                    Environment.Exit(-1)
                Else
                    Exit Sub
                End If
            End Try
        Else
            ' Only reached when the confirmation result is not OK.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If (psSerieCert = "") Then
                Environment.Exit(-3)
            Else
                Exit Sub
            End If
        End If

    End Sub



    ''' <summary>
    ''' Builds OK# plus five pipe-terminated values (CEL, FEC, HOR, REG, JUS) from a reply without
    ''' &lt;E00&gt;, or ERROR# plus CRLF-terminated Exx messages otherwise.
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
                ' Each opening tag, such as <CEL>, is five characters long, so adding 5 moves past
                ' it; if the tag starts at 20, the value starts at 25. The value runs up to the
                ' matching closing tag in the remaining text.
                iScan = psHtmlToParse.IndexOf("<" & sParam & ">") + 5
                sTempToParse = psHtmlToParse.Substring(iScan)
                iCurrentScan = sTempToParse.IndexOf("</" & sParam & ">")
                sRetorno &= sTempToParse.Substring(0, iCurrentScan) & "|"
            Next
        Else
            Dim sTempToParse As String, iScan As Integer, iCurrentScan As Integer
            sRetorno = "ERROR#"
            ' Error tags are taken in numeric order, and scanning stops at the first gap; E00 to
            ' E03 with no E04 gives four messages.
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
