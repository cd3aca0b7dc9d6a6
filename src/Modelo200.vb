' Submits a model 200 declaration file to the tax agency's web service in two steps chosen by the
' caller. Validar posts the file contents for checking and writes either an error file or a VAL_
' PDF next to the input. Presentar posts the same contents with signer data from a parameter file,
' asks the user to confirm, and writes an error file, or an OK file plus a PRE_ receipt PDF. Both
' read the declaration as ISO-8859-15 with CRLF pairs removed, and most outcomes end the process
' through Environment.Exit with 0, -1 or -3. ParsePresentacion turns the signing response into an
' OK# or ERROR# string that Presentar splits on "#".
Imports System.IO

Module Modelo200

    ''' <summary>
    ''' Validacion del fichero
    ''' </summary>
    ''' <param name="psAnoFiscal">Año del ejercicio fiscal</param>
    ''' <param name="psFicheroValidar">El path del fichero con la presentacion</param>
    ''' <param name="pbValida">Solo validacion = true Validacion y Presentacion = false</param>
    ''' <param name="psServidores">REAL o TEST</param>
    ''' <remarks>Parte 1 de la presentacion de la declaracion</remarks>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean, ByVal psServidores As String)

        Dim sMensajeError As String
        Dim rpParams As New RemotePost
        Dim srFichero As StreamReader
        Dim sContenidoFichero As String = ""
        Try
            ' Reads the whole declaration as ISO-8859-15 and removes every CRLF pair, so the text
            ' goes out as one line in the FIC field; a lone CR or LF is kept. Any read error is
            ' logged with the path and ends the process with -1 before anything is posted.
            srFichero = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sContenidoFichero = srFichero.ReadToEnd.Replace(vbCrLf, "")
            srFichero.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        ' ************************************************************************
        ' Validamos el fichero de la decalraccion
        ' ************************************************************************

        Select Case psAnoFiscal
            ' Years 2013 to 2015 use a fixed host whatever psServidores says, and from 2016 REAL
            ' or TEST picks the host. From 2018 a different validation endpoint is used and no HID
            ' field is sent. A year below 2013 matches no case, so no URL or HID is set here.
            Case 2013
                rpParams.Url = "https://www2.agenciatributaria.gob.es/l/zi22zilk0022"
                rpParams.AddParamEncoded(theParamName:="HID", theParamValue:="SOV3200A")
            Case 2014
                rpParams.Url = "https://www6.aeat.es/l/zi22zilk0022"
                rpParams.AddParamEncoded(theParamName:="HID", theParamValue:="SOV4200A")
            Case 2015
                rpParams.Url = "https://www2.agenciatributaria.gob.es/l/zi22zilk0022"
                rpParams.AddParamEncoded(theParamName:="HID", theParamValue:="SOV5200A")
            Case 2016
                rpParams.Url = If(psServidores = "REAL", "https://www2.agenciatributaria.gob.es/l/zi22zilk0022", "https://www6.aeat.es/l/zi22zilk0022")
                rpParams.AddParamEncoded(theParamName:="HID", theParamValue:="SOV6200A")
            Case 2017
                rpParams.Url = If(psServidores = "REAL", "https://www2.agenciatributaria.gob.es/l/zi22zilk0022", "https://www6.aeat.es/l/zi22zilk0022")
                rpParams.AddParamEncoded(theParamName:="HID", theParamValue:="SOV7200A")
            Case Is >= 2018
                rpParams.Url = If(psServidores = "REAL", "https://www2.agenciatributaria.gob.es/wlpl/PFTW-PICW/ServVali",
                                  "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali")
        End Select

        rpParams.AddParamEncoded(theParamName:="IDI", theParamValue:="ES")
        rpParams.AddParamEncoded(theParamName:="LEV", theParamValue:="000000000000")

        ' FIC carries the flattened declaration text read above; these common fields are appended
        ' after the year-specific ones for every year.
        rpParams.AddParamEncoded(theParamName:="FIC", theParamValue:=sContenidoFichero)

        rpParams.AddParamEncoded(theParamName:="RUT", theParamValue:="")
        ' PRG is filled only for 2013 to 2017, and only when pbValida is True (validation only). A
        ' validate-and-present run sends it empty, and from 2018 it is always empty. Below 2013 no
        ' PRG field is added at all.
        Select Case psAnoFiscal
            Case 2013
                If pbValida Then
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="PTLINK3X")
                Else
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="")
                End If
            Case 2014
                If pbValida Then
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="PTLINK7J")
                Else
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="")
                End If
            Case 2015
                If pbValida Then
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="PTLINKA7")
                Else
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="")
                End If
            Case 2016
                If pbValida Then
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="PTLINKI7")
                Else
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="")
                End If
            Case 2017
                If pbValida Then
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="PTLINKP0")
                Else
                    rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="")
                End If
            Case Is >= 2018
                rpParams.AddParamEncoded(theParamName:="PRG", theParamValue:="")
        End Select
        rpParams.AddParamEncoded(theParamName:="FIN", theParamValue:="")

        ' 20110321 Parametros nuevos para la validacion, vienen de la pagina del DR200 y del validador.
        rpParams.AddParamEncoded(theParamName:="EJF", theParamValue:=CStr(psAnoFiscal))
        ' The year in EJF and this fixed model number are sent for every year.
        rpParams.AddParamEncoded(theParamName:="MOD", theParamValue:="200")

        ' From 2018 PRG is always empty, so the validate-and-present mode is told apart only by
        ' this extra empty SINVL field.
        If psAnoFiscal >= 2018 And pbValida = False Then
            rpParams.AddParamEncoded(theParamName:="SINVL", theParamValue:="")
        End If

        Try
            ' After Post, TipoDevuelto decides the outcome: HTML is handled as an error listing
            ' and PDF as the validation report.
            rpParams.Post()

            Select Case rpParams.TipoDevuelto
                Case "HTML"
                    ' The HTML is reduced to error text by ParseErroresValidacionGenerico with 99
                    ' as its second argument. GuardaFicheroError saves it in the input's folder
                    ' under its base name, e.g. C:\dec\a.txt gives folder C:\dec and name a, and
                    ' the process then exits with -1.
                    sMensajeError = ParseErroresValidacionGenerico(rpParams.RespuestaPostString, 99)

                    GuardaFicheroError(sMensajeError, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))

                    Environment.Exit(-1)
                Case "PDF"
                    ' The PDF bytes go to the same folder as VAL_ plus the base name, e.g. VAL_a,
                    ' and the process exits with 0. Any other TipoDevuelto value matches neither
                    ' case, and the sub simply returns.
                    GuardaFicheroPDF(rpParams.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch ex As Exception
            ' Failures while posting or saving the result are logged and end the process with -1.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub


    ''' <summary>
    ''' Presentacion del fichero 2010
    ''' </summary>
    ''' <param name="psFicheroParam">el path del fichero con los parametros</param>
    ''' <param name="psFicheroValidar">El path del fichero con la presentacion</param>
    ''' <param name="psServidores">REAL o TEST</param>
    ''' <remarks>Paso 2 de la presentacion, aqui es donde se firma e incorpora la firma al modelo</remarks>
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        '05072011-Nuevas URL para certificacion en pre
        Dim rpParams As New RemotePost
        ' Only TEST and REAL choose the signing endpoint; any other value leaves Url unassigned
        ' here.
        Select Case psServidores
            Case "TEST"
                rpParams.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                rpParams.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        ' ************************************************************************
        ' Leemos el fichero de la declaraccion
        ' ************************************************************************
        Dim srFichero As StreamReader
        Dim sContenidoFichero As String = ""
        Try
            ' This is the same ISO-8859-15 read and CRLF removal as in Validar. When psSerieCert
            ' is given, a failure returns to the caller instead of ending the process, and this
            ' return-or-exit rule repeats on every failure, success and cancel path below.
            srFichero = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sContenidoFichero = srFichero.ReadToEnd.Replace(vbCrLf, "")
            srFichero.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        ' ************************************************************************
        ' Leemos el fichero de parametros
        ' ************************************************************************
        Dim srFicheroParam As StreamReader
        Dim sFirNIF As String = ""
        Dim sDeclaranteNIF As String = ""
        Dim sDeclaranteNombre As String = ""
        Try
            ' The parameter file is read line by line in a fixed order: signer NIF, declarant NIF,
            ' declarant name, then the NRC value. Moving a ReadLine shifts every later field, and
            ' a short file yields Nothing for the missing lines.
            srFicheroParam = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFirNIF = srFicheroParam.ReadLine
            sDeclaranteNIF = srFicheroParam.ReadLine
            sDeclaranteNombre = srFicheroParam.ReadLine
            rpParams.AddParamEncoded(theParamName:="FIRNIF", theParamValue:=sFirNIF)
            ' FIRNOMBRE is whatever ObtenerNombreCertificado returns for the signer NIF read on
            ' the first line.
            rpParams.AddParamEncoded(theParamName:="FIRNOMBRE", theParamValue:=ObtenerNombreCertificado(sFirNIF))

            rpParams.AddParamEncoded(theParamName:="NRC", theParamValue:=srFicheroParam.ReadLine)
            rpParams.AddParamEncoded(theParamName:="IDI", theParamValue:="ES")
            rpParams.AddParamEncoded(theParamName:="F01", theParamValue:=sContenidoFichero)
            rpParams.AddParamEncoded(theParamName:="FIR", theParamValue:="FirmaBasica")
            srFicheroParam.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        ' This starts at DialogResult.OK, so with gbSaltarConfirmPresentacion set
        ' the submission goes ahead as if the user had confirmed.
        Dim iAccionConfirmar As Integer = Windows.Forms.DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            ' Despos de realizar todas las inicializaciones y comprobaciones, llamamos a la rutina de confirmacion del usuario
            Dim fmConfirm As New ConfirmPresentacion
            With fmConfirm
                .Modelo = "200"
                .Preproduccion = (psServidores = "TEST")
                .PresentadorNIF = sFirNIF
                .DeclaranteNIF = sDeclaranteNIF
                .DeclaranteNombre = sDeclaranteNombre
            End With
            ' ShowDialog blocks until the form closes. The dialog shows the signer and declarant
            ' read from the parameter file and marks TEST runs as pre-production, and any result
            ' other than OK goes to the cancel branch.
            iAccionConfirmar = fmConfirm.ShowDialog
        End If

        If iAccionConfirmar = Windows.Forms.DialogResult.OK Then
            Dim sResultadoPresentacion As String
            Dim arRes() As String
            Try
                If psSerieCert <> "" Then
                    rpParams.PostWithCert_Modelos(sFirNIF, psSerieCert)
                Else
                    rpParams.PostWithCert_Modelos(sFirNIF, "")
                End If
                ' ParsePresentacion returns "OK#" plus five receipt fields each ending in "|", or
                ' "ERROR#" plus the error lines. Splitting on "#" therefore puts the status in
                ' arRes(0) and the payload in arRes(1).
                sResultadoPresentacion = ParsePresentacion(rpParams.RespuestaPostString)

                ' Miramos si la presentacion ha ido OK
                arRes = sResultadoPresentacion.Split("#"c)

                If arRes(0) = "ERROR" Then
                    ' The error text is saved under the declaration's base name in its folder, and
                    ' then the run ends with -1.
                    GuardaFicheroError(arRes(1), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    ' Sacamos fichero con los errores
                    If psSerieCert <> "" Then
                        Exit Sub
                    End If
                    Environment.Exit(-1)
                    Exit Sub
                End If

                If arRes(0) = "OK" Then
                    Dim rpParamsPDF As New RemotePost
                    ' The receipt host follows psServidores, and TEST uses a different host here
                    ' than the signing post above. Any other value leaves only the scheme.
                    Dim sUrl As String = "https://"
                    Select Case psServidores
                        Case "TEST"
                            sUrl = sUrl & "www6.aeat.es"
                        Case "REAL"
                            sUrl = sUrl & "www1.agenciatributaria.gob.es"
                    End Select
                    ' The CSV query value is the first "|"-separated payload field, which is the
                    ' CEL value. For example, the payload "X1|f|h|r|j|" sends CSV=X1, with the
                    ' signer NIF as NIF.
                    rpParamsPDF.Url = sUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sFirNIF & "&CSV=" & arRes(1).Split("|"c)(0)
                    If psSerieCert <> "" Then
                        rpParamsPDF.PostWithCert_DownloadPDF(sFirNIF, psSerieCert)
                    Else
                        rpParamsPDF.PostWithCert_DownloadPDF(sFirNIF, "")
                    End If
                    ' The receipt is saved as PRE_ plus the base name only when the server
                    ' answered with a PDF. Otherwise the run still goes on to write the OK file.
                    If rpParamsPDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(rpParamsPDF.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The parsed payload already ends with "|", so appending the receipt URL makes
                    ' it a sixth field, e.g. "X1|f|h|r|j|" followed by the URL. GuardaFicheroOK
                    ' writes this under the base name, and the process exits with 0.
                    arRes(1) += rpParamsPDF.Url
                    GuardaFicheroOK(arRes(1), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    ' Sacamos fichero con el OK y la url del justificante
                    If psSerieCert <> "" Then
                        Exit Sub
                    End If
                    Environment.Exit(0)
                End If

            Catch ex As Exception
                ' Any exception from posting, parsing, indexing arRes or saving is logged and ends
                ' the run with -1.
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Exit Sub
                End If
                Environment.Exit(-1)
            End Try
        Else
            ' This is reached when the dialog returns anything but OK; exit code -3 sets
            ' cancellation apart from the -1 used for failures.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-3)
        End If

    End Sub

    ''' <summary>
    ''' Reads the signing response by plain substring search. If there is no &lt;E00&gt; tag, it
    ''' collects the CEL, FEC, HOR, REG and JUS values in that order, each followed by "|".
    ''' Otherwise it reads &lt;E00&gt;, &lt;E01&gt; and so on in number order, stopping at the first
    ''' missing number, so at most 100 messages are collected, each followed by CRLF.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim iStartPosition As Integer
        Dim iFinPosition As Integer
        Dim sResult As String = ""
        Dim stAuxiliar As String

        ' Obtenemos si está presentada o hay errores
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            Dim arCampos As New ArrayList()
            arCampos.Add("CEL")
            arCampos.Add("FEC")
            arCampos.Add("HOR")
            arCampos.Add("REG")
            arCampos.Add("JUS")

            sResult = "OK#"
            For Each stCampo As String In arCampos
                ' Inicio mientras..
                iStartPosition = (psHtmlToParse.IndexOf("<" & stCampo & ">") + 5)
                stAuxiliar = psHtmlToParse.Substring(iStartPosition)
                iFinPosition = stAuxiliar.IndexOf("</" & stCampo & ">")
                sResult += stAuxiliar.Substring(0, iFinPosition) & "|"
            Next
        Else
            sResult = "ERROR#"
            Dim iIndex As Integer
            For iIndex = 0 To 99
                ' Inicio mientras..
                If psHtmlToParse.IndexOf("<E" & Format(iIndex, "00") & ">") = -1 Then
                    Exit For
                End If
                ' An <Enn> tag is also five characters, so the same +5 offset lands on the message
                ' text.
                iStartPosition = (psHtmlToParse.IndexOf("<E" & Format(iIndex, "00") & ">") + 5)
                stAuxiliar = psHtmlToParse.Substring(iStartPosition)
                iFinPosition = stAuxiliar.IndexOf("</E" & Format(iIndex, "00") & ">")
                sResult += stAuxiliar.Substring(0, iFinPosition) & vbCrLf
                ' fin mientras..
            Next
        End If

        ' The result always begins with "OK#" or "ERROR#", which Presentar relies on when it
        ' splits on "#".
        Return sResult

    End Function
End Module
