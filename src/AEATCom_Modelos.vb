' Sends declaration files for forms 100 and 111 to the Agencia Tributaria web services and turns
' each reply into files on disk and a process exit code. Each entry point reads the declaration
' with CRLF pairs removed, fills a RemotePost with form fields, posts it, and hands the reply to a
' parser and to the GuardaFichero helpers, which write results beside the input file. Submission
' runs in a fixed order: a confirmation dialog, a certificate-signed post, ParsePresentacion to
' sort the reply into OK or ERROR, then a second signed request that downloads the receipt PDF by
' its CSV. Outcomes end the process with Environment.Exit: 0 for success, -1 for errors, -3 for a
' cancelled dialog, and -4 or -5 from the address check. Modelo111.Presentar instead returns to
' its caller when a certificate serial is passed.
Imports System.IO

Module Modelo100
    ''' <summary>
    ''' Posts the declaration to the validation service and exits the process. It exits 0 after
    ''' saving the returned PDF, or -1 after writing the parsed HTML errors. pbValida controls the
    ''' checks: for 2014 a true value sets PRG to PTLINK7A, and from 2015 a false value adds SINVL.
    ''' psServidores only matters from 2015, because 2014 always uses the fixed www6 address.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Int32, ByVal psFicheroValidar As String, ByVal pbValida As Boolean, ByVal psServidores As String)
        Dim mrFicheroEntrada As StreamReader
        Dim miRemote As New RemotePost
        Dim msRetorno As String
        Dim msFichero As String = ""

        Try
            ' The file is read as ISO-8859-15 and every CRLF pair is stripped, so the whole
            ' declaration goes out as one line in the FIC field. A read failure logs the path and
            ' ends the process with -1 before any network call.
            mrFicheroEntrada = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            msFichero = mrFicheroEntrada.ReadToEnd.Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        ' The URL depends on the year: 2014 has a fixed address, and 2015 and later pick test or
        ' production from psServidores. For years below 2014, or for a server value other than
        ' TEST or REAL, no URL is assigned here.
        Select Case psAnoFiscal
            Case 2014
                miRemote.Url = "https://www6.aeat.es/l/zi22zilk0022"
            Case Is >= 2015
                Select Case psServidores
                    Case "TEST"
                        miRemote.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
                    Case "REAL"
                        miRemote.Url = "https://www2.agenciatributaria.gob.es/wlpl/PFTW-PICW/ServVali"
                End Select
        End Select
        ' HID, IDI and LEV carry constant values that are the same for every year.
        miRemote.AddParamEncoded("HID", "IEV1000A")
        miRemote.AddParamEncoded("IDI", "ES")
        miRemote.AddParamEncoded("LEV", "000000000000")

        'Resto de parametros.
        miRemote.AddParamEncoded("FIC", msFichero)
        miRemote.AddParamEncoded("RUT", "")
        ' PRG is always sent, but only a 2014 call with pbValida true gives it a value.
        Select Case psAnoFiscal
            Case 2014
                If pbValida Then
                    miRemote.AddParamEncoded("PRG", "PTLINK7A")
                Else
                    miRemote.AddParamEncoded("PRG", "")
                End If
            Case Is >= 2015
                miRemote.AddParamEncoded("PRG", "")
        End Select
        miRemote.AddParamEncoded("FIN", "")
        ' EJF carries the fiscal year exactly as passed, for example 2016, next to the form number
        ' 100.
        miRemote.AddParamEncoded("EJF", psAnoFiscal)
        miRemote.AddParamEncoded("MOD", "100")

        ' From 2015 the switch that skips logical checks is the presence of SINVL with an empty
        ' value, not the PRG field.
        If psAnoFiscal >= 2015 AndAlso pbValida = False Then
            miRemote.AddParamEncoded("SINVL", "") ' SIN VALIDACIONES LOGICAS
        End If

        Try
            miRemote.Post()
            ' TipoDevuelto decides the outcome. Any other value matches neither case, so the
            ' method returns normally without exiting. Error text is written under the input's
            ' directory and base name: C:\dec\m100.txt gives directory C:\dec and name m100.
            Select Case miRemote.TipoDevuelto
                Case "HTML"
                    msRetorno = ParseErroresValidacionGenerico(miRemote.RespuestaPostString, 99)
                    GuardaFicheroError(msRetorno, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    ' The PDF name is the input base name with a VAL_ prefix, for example VAL_m100
                    ' for m100.txt.
                    GuardaFicheroPDF(miRemote.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Signs and submits a form 100 declaration after the user confirms, then saves the receipt.
    ''' psFicheroParam is a text file read line by line: presenter NIF, declarant NIF, name, then
    ''' whatever extra lines each year branch consumes. Test submissions go to www7 and production
    ''' submissions go to www1.
    ''' </summary>
    Public Sub Presentar(ByVal psAnoFiscal As Int32, ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String)
        Dim mfrmConfirm As ConfirmPresentacion
        Dim miRemote As New RemotePost
        Dim mrFicheroEntrada As StreamReader
        Dim msFichero As String
        Dim msPresentadorNIF As String = ""
        Dim msDeclaranteNIF As String = ""
        Dim msNombre As String = ""

        Select Case psServidores
            Case "TEST"
                miRemote.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                miRemote.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        ' FICHERO A PRESENTAR

        msFichero = ""
        Try
            ' This is the same read as in Validar, and a failure exits with -1 before the
            ' parameter file is opened.
            mrFicheroEntrada = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            msFichero = mrFicheroEntrada.ReadToEnd.Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        msPresentadorNIF = ""
        msDeclaranteNIF = ""
        msNombre = ""

        ' The order of the ReadLine calls fixes the layout of the parameter file. Each
        ' AddParamEncoded call that reads a line consumes the next one, so reordering these calls
        ' changes which value lands in which field.
        Try
            mrFicheroEntrada = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            msPresentadorNIF = mrFicheroEntrada.ReadLine
            msDeclaranteNIF = mrFicheroEntrada.ReadLine
            msNombre = mrFicheroEntrada.ReadLine
            ' HID is added only for 2017 and 2018; every other year sends no HID at all.
            Select Case psAnoFiscal
                Case 2017
                    miRemote.AddParamEncoded("HID", "IE7100LA")
                Case 2018
                    miRemote.AddParamEncoded("HID", "IE8100LA")
            End Select
            ' Before 2019 the longer field set is sent, and the fourth to seventh lines of the
            ' parameter file fill NRC, TIA, ENT and RTF in that order. From 2019 only the fourth
            ' line is read, for NRC, and the signer name goes under FIRNOMBRE instead of FIRNOM.
            If psAnoFiscal < 2019 Then
                miRemote.AddParamEncoded("FIRNIF", msPresentadorNIF)
                ' The signer name is looked up from the presenter NIF, which is the same NIF later
                ' used to choose the signing certificate.
                miRemote.AddParamEncoded("FIRNOM", ObtenerNombreCertificado(msPresentadorNIF))
                miRemote.AddParamEncoded("TPF", "")
                miRemote.AddParamEncoded("USU", "")
                miRemote.AddParamEncoded("CMN", "")
                miRemote.AddParamEncoded("LOT", "0")

                miRemote.AddParamEncoded("IDI", "ES")
                miRemote.AddParamEncoded("LEV", "000000000000")

                'Resto de parametros.
                miRemote.AddParamEncoded("F01", msFichero)
                miRemote.AddParamEncoded("PUN", "00000000")
                miRemote.AddParamEncoded("RFD", "")
                miRemote.AddParamEncoded("RFC", "")
                miRemote.AddParamEncoded("TXT", "")
                miRemote.AddParamEncoded("FD1", "FirmaBasica")
                miRemote.AddParamEncoded("FD2", "")
                miRemote.AddParamEncoded("NRC", mrFicheroEntrada.ReadLine)
                miRemote.AddParamEncoded("TIA", mrFicheroEntrada.ReadLine)
                miRemote.AddParamEncoded("ING", "")
                miRemote.AddParamEncoded("ICO", "")
                miRemote.AddParamEncoded("ENT", mrFicheroEntrada.ReadLine)
                miRemote.AddParamEncoded("RTF", mrFicheroEntrada.ReadLine)
                miRemote.AddParamEncoded("FIN", "")
            Else
                miRemote.AddParamEncoded("FIRNIF", msPresentadorNIF)
                miRemote.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(msPresentadorNIF))
                miRemote.AddParamEncoded("NRC", mrFicheroEntrada.ReadLine)
                miRemote.AddParamEncoded("IDI", "ES")
                miRemote.AddParamEncoded("F01", msFichero)
                miRemote.AddParamEncoded("FIR", "FirmaBasica")
            End If

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        ' The dialog shows the form, the environment and the three values read above. Only OK
        ' proceeds; any other result logs a cancellation and exits with -3.
        mfrmConfirm = New ConfirmPresentacion
        mfrmConfirm.Modelo = "100"
        mfrmConfirm.Preproduccion = (psServidores = "TEST")
        mfrmConfirm.PresentadorNIF = msPresentadorNIF
        mfrmConfirm.DeclaranteNIF = msDeclaranteNIF
        mfrmConfirm.DeclaranteNombre = msNombre

        If mfrmConfirm.ShowDialog() = Windows.Forms.DialogResult.OK Then

            Try
                ' The post is signed with the presenter's certificate. The empty second argument
                ' is the certificate serial, which Modelo111.Presentar can fill in.
                miRemote.PostWithCert_Modelos(msPresentadorNIF, "")
                Dim msResultado As String

                msResultado = ParsePresentacion(miRemote.RespuestaPostString)
                Dim miListaRetorno As String()

                ' ParsePresentacion always returns STATUS#payload, so index 0 is OK or ERROR and
                ' index 1 holds the payload.
                miListaRetorno = msResultado.Split("#")

                If miListaRetorno(0) = "ERROR" Then
                    GuardaFicheroError(miListaRetorno(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                ElseIf miListaRetorno(0) = "OK" Then
                    Dim miRemotePDF As New RemotePost
                    Dim msBaseUrl As String
                    msBaseUrl = "https://"
                    Select Case psServidores
                        Case "TEST"
                            msBaseUrl &= "www6.aeat.es"
                        Case "REAL"
                            msBaseUrl &= "www1.agenciatributaria.gob.es"
                    End Select
                    ' The CSV is the first pipe-separated field of the payload, which is the CEL
                    ' value. For example, a payload ABC123|f|h|r|j| gives CSV=ABC123. The test PDF
                    ' host is www6, while the test submission went to www7.
                    miRemotePDF.Url = msBaseUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & msPresentadorNIF & "&CSV=" & miListaRetorno(1).Split("|")(0)
                    miRemotePDF.PostWithCert_DownloadPDF(msPresentadorNIF, "")
                    ' The receipt PDF is saved only when the reply really is a PDF, but the OK
                    ' file is written either way.
                    If miRemotePDF.TipoDevuelto = "PDF" Then GuardaFicheroPDF(miRemotePDF.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))

                    ' The payload already ends with a pipe, so appending the URL stores it as a
                    ' sixth field after JUS.
                    miListaRetorno(1) &= miRemotePDF.Url
                    GuardaFicheroOK(miListaRetorno(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                End If

            Catch ex As Exception
                EscribirLog(ex.ToString)
                Environment.Exit(-1)
            End Try
        Else
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            Environment.Exit(-3)
        End If

    End Sub

    ''' <summary>
    ''' Extracts values by plain text search rather than HTML parsing. Without an &lt;E00&gt; tag
    ''' the reply counts as a success, and the five tags CEL, FEC, HOR, REG and JUS are read in that
    ''' order, each followed by a pipe. With &lt;E00&gt; present it collects E00, E01 and so on up
    ''' to E99, each followed by a new line.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim miniIndice As Int32
        Dim imaxiIndice As Int32
        Dim msRetorno As String = ""
        Dim msBloque As String
        Dim miListaClaves As ArrayList
        Dim msClave As String
        Dim miIndice As Int32

        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            miListaClaves = New ArrayList
            miListaClaves.Add("CEL")
            miListaClaves.Add("FEC")
            miListaClaves.Add("HOR")
            miListaClaves.Add("REG")
            miListaClaves.Add("JUS")

            msRetorno = "OK#"
            For Each msClave In miListaClaves
                ' Adding 5 skips the opening tag, because every tag searched here, such as <CEL>
                ' or <E07>, is five characters long. Example: <CEL>X1</CEL> found at index 10
                ' gives a start of 15 and the block X1</CEL>…; the closing tag is at 2, so the
                ' value is X1. Only the first occurrence of each tag is used.
                miniIndice = psHtmlToParse.IndexOf("<" & msClave & ">") + 5
                msBloque = psHtmlToParse.Substring(miniIndice)
                imaxiIndice = msBloque.IndexOf("</" & msClave & ">")
                msRetorno &= msBloque.Substring(0, imaxiIndice) & "|"
            Next
        Else
            msRetorno = "ERROR#"
            For miIndice = 0 To 99
                ' Format pads the counter to two digits, so the tags run from <E00> to <E99>. The
                ' first missing number ends the loop: with E00 and E02 present but no E01, only
                ' E00's text is returned.
                If psHtmlToParse.IndexOf("<E" & Format(miIndice, "00") & ">") = -1 Then Exit For
                miniIndice = psHtmlToParse.IndexOf("<E" & Format(miIndice, "00") & ">") + 5
                msBloque = psHtmlToParse.Substring(miniIndice)
                imaxiIndice = msBloque.IndexOf("</E" & Format(miIndice, "00") & ">")
                msRetorno &= msBloque.Substring(0, imaxiIndice) & vbNewLine
            Next
        End If

        Return msRetorno
    End Function

    ''' <summary>
    ''' Asks the service whether the taxpayer's address is ratified for the year, signing with the
    ''' advisor's certificate. A ratified address exits 0, an unratified one exits -4, and a KO
    ''' reply exits -5. Any exception, including JSON that fails to parse, exits -1. Messages go to
    ''' a file named after psNIF in the RATDOM folder.
    ''' </summary>
    Public Sub RatificacionDomicilio(ByVal psAnoFiscal As Int32, ByVal psNIFAsesor As String, psNIF As String, ByVal psANR As String, ByVal psServidores As String, ByVal psAviso As Boolean)
        Dim miRemote As New RemotePost
        Dim msJSON As String = ""
        Dim miJson As Newtonsoft.Json.Linq.JObject
        ' The folder is built from the HOMEDRIVE variable, so C: gives C:\AEAT\RATDOM. The
        ' CreateDirectory call below leaves an existing folder as it is.
        Dim msRatDomPath As String = My.Application.GetEnvironmentVariable("HOMEDRIVE") & "\AEAT\RATDOM"

        Dim mfrmAvisoRatDom As AvisoRatDom
        Dim msURLAccesoSEDE As String
        Dim mProceso As Process

        System.IO.Directory.CreateDirectory(msRatDomPath)

        Select Case psServidores
            Case "TEST"
                miRemote.Url = "https://www7.aeat.es/wlpl/TOAG-JDIT/IsRatificadoExJson"
            Case "REAL"
                miRemote.Url = "https://www1.agenciatributaria.gob.es/wlpl/TOAG-JDIT/IsRatificadoExJson"
        End Select
        miRemote.AddParamEncoded("EJERCICIO", psAnoFiscal)
        miRemote.AddParamEncoded("NIF", psNIF)
        miRemote.AddParamEncoded("ANR", psANR)

        Try
            miRemote.PostWithCert(psNIFAsesor)
            msJSON = miRemote.RespuestaPostString

            miJson = Newtonsoft.Json.Linq.JObject.Parse(msJSON)

            ' A status other than OK or KO matches no case, and the method then returns without
            ' exiting.
            Select Case miJson("status")
                Case "OK"
                    EscribirLog("OK")
                    If miJson("respuesta")("domicilioRatificado") Then
                        EscribirLog("DOMICILIO RATIFICADO")
                        Environment.Exit(0)
                    Else
                        EscribirLog("DOMICILIO NO RATIFICADO. Cargando Servicio de ratificación de domicilios en navegador")
                        ' psAviso decides whether the user sees the dialog; without it, only a
                        ' different message is written. Both paths end with exit code -4, whatever
                        ' the dialog returns.
                        If psAviso Then
                            GuardaFicheroError("DOMICILIO NO RATIFICADO. Cargando Servicio de ratificación de domicilios en navegador", msRatDomPath, psNIF)
                            mfrmAvisoRatDom = New AvisoRatDom
                            mfrmAvisoRatDom.Preproduccion = (psServidores = "TEST")
                            mfrmAvisoRatDom.Contribuyente = psNIF & " - " & psANR
                            If mfrmAvisoRatDom.ShowDialog = Windows.Forms.DialogResult.OK Then
                                msURLAccesoSEDE = ""
                                ' The test environment always uses the www7 page. In production,
                                ' the dialog's TipoAcceso picks the www1 host for CERTIFICADO or
                                ' the www9 host for REFERENCIA.
                                If psServidores = "TEST" Then
                                    msURLAccesoSEDE = "https://www7.aeat.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL"
                                Else
                                    Select Case mfrmAvisoRatDom.TipoAcceso
                                        Case "CERTIFICADO"
                                            msURLAccesoSEDE = "https://www1.agenciatributaria.gob.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL"
                                        Case "REFERENCIA"
                                            msURLAccesoSEDE = "https://www9.agenciatributaria.gob.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL"
                                    End Select

                                End If
                                mProceso = New Process
                                ' UseShellExecute lets the URL open in the default browser instead
                                ' of being run as a program.
                                mProceso.StartInfo.UseShellExecute = True
                                mProceso.StartInfo.FileName = msURLAccesoSEDE
                                mProceso.Start()
                            End If
                        Else
                            GuardaFicheroError("DOMICILIO NO RATIFICADO. NO se carga Servicio de ratificación de domicilios en navegador", msRatDomPath, psNIF)
                        End If

                        Environment.Exit(-4)
                    End If

                Case "KO"
                    Dim msMensaje As String
                    ' The error file holds code and message joined by a dash, so a codigo_error of
                    ' 12 with mensaje X gives 12-X.
                    msMensaje = miJson("codigo_error").ToString & "-" & miJson("mensaje").ToString
                    GuardaFicheroError(msMensaje, msRatDomPath, psNIF)
                    EscribirLog("ERROR. " & Environment.NewLine & msMensaje)
                    Environment.Exit(-5)
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub

End Module

Module Modelo111
    ''' <summary>
    ''' Validates a form 111 file inside one Try block, so read failures and network failures both
    ''' exit -1. It always uses the www6 validation address, has no server or check-level switch,
    ''' sends FIN as F and leaves out HID and LEV. Reply handling matches Modelo100.Validar.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Int32, ByVal psFicheroValidar As String)
        Dim mrFicheroEntrada As StreamReader
        Dim miRemote As New RemotePost
        Dim msRetorno As String
        Try
            mrFicheroEntrada = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            Dim msFichero As String = mrFicheroEntrada.ReadToEnd.Replace(vbCrLf, "")

            miRemote.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"

            miRemote.AddParamEncoded("IDI", "ES")
            miRemote.AddParamEncoded("FIC", msFichero)

            'Resto de parametros.
            miRemote.AddParamEncoded("RUT", "")
            miRemote.AddParamEncoded("PRG", "")
            miRemote.AddParamEncoded("FIN", "F")
            miRemote.AddParamEncoded("EJF", psAnoFiscal)
            miRemote.AddParamEncoded("MOD", "111")

            miRemote.Post()
            Select Case miRemote.TipoDevuelto
                Case "HTML"
                    msRetorno = ParseErroresValidacionGenerico(miRemote.RespuestaPostString, 99)
                    GuardaFicheroError(msRetorno, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(miRemote.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub

    ''' <summary>
    ''' Submits a form 111 declaration with the reduced field set that form 100 also uses from 2019.
    ''' An empty psSerieCert makes it end the process with exit codes. A non-empty one selects that
    ''' certificate for both signed requests and turns every exit into a plain return, so one
    ''' process can submit several files.
    ''' </summary>
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")
        Dim miRemote As New RemotePost
        Dim mrFicheroEntrada As StreamReader
        Dim msFichero As String = ""

        Select Case psServidores
            Case "TEST"
                miRemote.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                miRemote.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        ' FICHERO A PRESENTAR

        msFichero = ""
        Try
            mrFicheroEntrada = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))

            msFichero = mrFicheroEntrada.ReadToEnd.Replace(vbCrLf, "")
            ' Closing the reader here frees the declaration file before the parameter file is
            ' opened.
            mrFicheroEntrada.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If
        End Try

        Dim msPresentadorNIF As String = ""
        Dim msDeclaranteNIF As String = ""
        Dim msNombre As String = ""
        Try
            ' Only the first four lines are read: presenter NIF, declarant NIF, name and NRC.
            mrFicheroEntrada = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            msPresentadorNIF = mrFicheroEntrada.ReadLine
            msDeclaranteNIF = mrFicheroEntrada.ReadLine
            msNombre = mrFicheroEntrada.ReadLine
            miRemote.AddParamEncoded("FIRNIF", msPresentadorNIF)
            miRemote.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(msPresentadorNIF))
            miRemote.AddParamEncoded("FIR", "FirmaBasica")
            miRemote.AddParamEncoded("NRC", mrFicheroEntrada.ReadLine)

            miRemote.AddParamEncoded("IDI", "ES")
            miRemote.AddParamEncoded("F01", msFichero)
            mrFicheroEntrada.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If
        End Try

        ' Starting at OK means that when gbSaltarConfirmPresentacion is set, the dialog is skipped
        ' and the submission goes ahead as if confirmed.
        Dim miReturn As Int32 = Windows.Forms.DialogResult.OK
        If gbSaltarConfirmPresentacion = False Then
            Dim mfrmConfirm As New ConfirmPresentacion
            mfrmConfirm.Modelo = "111"
            mfrmConfirm.Preproduccion = (psServidores = "TEST")
            mfrmConfirm.PresentadorNIF = msPresentadorNIF
            mfrmConfirm.DeclaranteNIF = msDeclaranteNIF
            mfrmConfirm.DeclaranteNombre = msNombre
            miReturn = mfrmConfirm.ShowDialog()
        End If

        If miReturn = Windows.Forms.DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    miRemote.PostWithCert_Modelos(msPresentadorNIF, psSerieCert)
                Else
                    miRemote.PostWithCert_Modelos(msPresentadorNIF, "")
                End If
                Dim msResultado As String
                msResultado = ParsePresentacion(miRemote.RespuestaPostString)
                Dim miLista As String()

                miLista = msResultado.Split("#")

                If miLista(0) = "ERROR" Then
                    GuardaFicheroError(miLista(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(-1)
                    End If
                ElseIf miLista(0) = "OK" Then
                    Dim miRemotePDF As New RemotePost
                    Dim msBaseUrl As String
                    msBaseUrl = "https://"
                    Select Case psServidores
                        Case "TEST"
                            msBaseUrl &= "www6.aeat.es"
                        Case "REAL"
                            msBaseUrl &= "www1.agenciatributaria.gob.es"
                    End Select
                    ' The CSV extraction and the host choice are the same as in
                    ' Modelo100.Presentar.
                    miRemotePDF.Url = msBaseUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & msPresentadorNIF & "&CSV=" & miLista(1).Split("|")(0)
                    If psSerieCert = "" Then
                        miRemotePDF.PostWithCert_DownloadPDF(msPresentadorNIF, "")
                    Else
                        miRemotePDF.PostWithCert_DownloadPDF(msPresentadorNIF, psSerieCert)
                    End If

                    If miRemotePDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(miRemotePDF.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    miLista(1) &= miRemotePDF.Url
                    GuardaFicheroOK(miLista(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    ' With a serial the caller keeps running after the OK file and receipt are
                    ' written; without one the process ends with 0.
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(0)
                    End If
                End If

            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End Try
        Else
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-3)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Private copy of Modelo100.ParsePresentacion with identical logic, so any change to the reply
    ''' format has to be made in both modules.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim miniIndice As Int32
        Dim imaxiIndice As Int32
        Dim msRetorno As String = ""
        Dim msBloque As String
        Dim miListaClaves As ArrayList
        Dim msClave As String
        Dim miIndice As Int32

        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            miListaClaves = New ArrayList
            miListaClaves.Add("CEL")
            miListaClaves.Add("FEC")
            miListaClaves.Add("HOR")
            miListaClaves.Add("REG")
            miListaClaves.Add("JUS")

            msRetorno = "OK#"
            For Each msClave In miListaClaves
                miniIndice = psHtmlToParse.IndexOf("<" & msClave & ">") + 5
                msBloque = psHtmlToParse.Substring(miniIndice)
                imaxiIndice = msBloque.IndexOf("</" & msClave & ">")
                msRetorno &= msBloque.Substring(0, imaxiIndice) & "|"
            Next
        Else
            msRetorno = "ERROR#"
            For miIndice = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(miIndice, "00") & ">") = -1 Then Exit For
                miniIndice = psHtmlToParse.IndexOf("<E" & Format(miIndice, "00") & ">") + 5
                msBloque = psHtmlToParse.Substring(miniIndice)
                imaxiIndice = msBloque.IndexOf("</E" & Format(miIndice, "00") & ">")
                msRetorno &= msBloque.Substring(0, imaxiIndice) & vbNewLine
            Next
        End If


        Return msRetorno
    End Function

End Module
