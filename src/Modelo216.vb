' Signs and submits a model 216 declaration for a given fiscal year. Presentar reads the
' declaration as ISO-8859-15 with CRLF pairs removed and builds year-specific form fields from a
' line-based parameter file. It asks the user to confirm unless gbSaltarConfirmPresentacion is
' set, posts with the signer's certificate, and hands the response to ParsePresentacion. An OK
' result triggers a receipt PDF download and an OK file next to the declaration, and an ERROR
' result writes an error file. Each outcome ends the process with 0, -1 or -3, unless a
' certificate serial was passed, in which case Presentar returns to its caller.
Imports System.IO
Module Modelo216

    ''' <summary>
    ''' Presentacion del fichero 2010
    ''' </summary>
    ''' <param name="piAnoFiscal">Ano Fiscal</param>
    ''' <param name="psFicheroParam">el path del fichero con los parametros</param>
    ''' <param name="psFicheroValidar">El path del fichero con la presentacion</param>
    ''' <param name="psServidores">REAL o TEST</param>
    ''' <remarks>Paso 2 de la presentacion, aqui es donde se firma e incorpora la firma al modelo</remarks>
    Public Sub Presentar(ByVal piAnoFiscal As Short, ByVal psFicheroParam As String, ByVal psFicheroValidar As String,
                         ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        '05072011-Nuevas URL para certificacion en pre
        Dim rpParams As New RemotePost
        ' Only TEST and REAL choose a signing endpoint; any other value leaves Url unassigned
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
            ' A read failure is logged with the path. With a certificate serial the sub returns to
            ' its caller; otherwise the process exits with -1. The same split between returning
            ' and exiting applies on every later outcome.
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
            ' The first three lines of the parameter file are always signer NIF, declarant NIF and
            ' declarant name; what the following lines mean depends on the year.
            srFicheroParam = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFirNIF = srFicheroParam.ReadLine
            sDeclaranteNIF = srFicheroParam.ReadLine
            sDeclaranteNombre = srFicheroParam.ReadLine
            Select Case piAnoFiscal
                ' For 2018 and 2019 the fourth, fifth and sixth lines feed TIA, NRC and ING in
                ' that order, and the declarant NIF is sent again as NDC. The numbered slots go
                ' empty, with fixed LOT, LEV, PUN and FIN values. Reordering these ReadLine calls
                ' would send values under the wrong field names.
                Case 2018, 2019  'PARAMETROS MODELO 216 2018
                    rpParams.AddParamEncoded(theParamName:="HID", theParamValue:="IE52160A")
                    rpParams.AddParamEncoded(theParamName:="FIRNIF", theParamValue:=sFirNIF)
                    rpParams.AddParamEncoded(theParamName:="FIRNOMBRE", theParamValue:=ObtenerNombreCertificado(sFirNIF))
                    rpParams.AddParamEncoded(theParamName:="TIA", theParamValue:=srFicheroParam.ReadLine)
                    rpParams.AddParamEncoded(theParamName:="NDC", theParamValue:=sDeclaranteNIF)
                    rpParams.AddParamEncoded(theParamName:="NRC", theParamValue:=srFicheroParam.ReadLine)
                    rpParams.AddParamEncoded(theParamName:="ING", theParamValue:=srFicheroParam.ReadLine)
                    rpParams.AddParamEncoded(theParamName:="NRR", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="ICO", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="NR1", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="IN1", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="NR2", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="IN2", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="NR3", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="IN3", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="NR4", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="IN4", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="NR5", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="IN5", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="NR6", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="IN6", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="NR7", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="IN7", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="CMN", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="LOT", theParamValue:="0")
                    rpParams.AddParamEncoded(theParamName:="IDI", theParamValue:="ES")
                    rpParams.AddParamEncoded(theParamName:="LEV", theParamValue:="000000000000")
                    rpParams.AddParamEncoded(theParamName:="F01", theParamValue:=sContenidoFichero)
                    rpParams.AddParamEncoded(theParamName:="PUN", theParamValue:="00000000")
                    rpParams.AddParamEncoded(theParamName:="TXT", theParamValue:="")
                    rpParams.AddParamEncoded(theParamName:="FIR", theParamValue:="FirmaBasica")
                    rpParams.AddParamEncoded(theParamName:="FIN", theParamValue:="F")

                ' From 2020 only the fourth line is read, as NRC, and the form shrinks to signer,
                ' NRC, language, file content and signature type. A year below 2018 matches no
                ' case, so no fields are added before the file is closed.
                Case Is >= 2020  'PARAMETROS MODELO 216 2019
                    rpParams.AddParamEncoded(theParamName:="FIRNIF", theParamValue:=sFirNIF)
                    rpParams.AddParamEncoded(theParamName:="FIRNOMBRE", theParamValue:=ObtenerNombreCertificado(sFirNIF))
                    rpParams.AddParamEncoded(theParamName:="NRC", theParamValue:=srFicheroParam.ReadLine)
                    rpParams.AddParamEncoded(theParamName:="IDI", theParamValue:="ES")
                    rpParams.AddParamEncoded(theParamName:="F01", theParamValue:=sContenidoFichero)
                    rpParams.AddParamEncoded(theParamName:="FIR", theParamValue:="FirmaBasica")

            End Select
            srFicheroParam.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        ' Starting at DialogResult.OK, skipping confirmation through gbSaltarConfirmPresentacion
        ' proceeds as if the user had confirmed.
        Dim iAccionConfirmar As Integer = Windows.Forms.DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            ' Despos de realizar todas las inicializaciones y comprobaciones, llamamos a la rutina de confirmacion del usuario
            Dim fmConfirm As New ConfirmPresentacion
            ' The dialog shows model 216, the signer and declarant from the parameter file, and
            ' marks TEST runs as pre-production. Only an OK result goes on to sign and send.
            With fmConfirm
                .Modelo = "216"
                .Preproduccion = (psServidores = "TEST")
                .PresentadorNIF = sFirNIF
                .DeclaranteNIF = sDeclaranteNIF
                .DeclaranteNombre = sDeclaranteNombre
            End With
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
                ' The parsed result is "OK#" with five "|"-terminated receipt fields, or "ERROR#"
                ' with CRLF-terminated messages. Splitting on "#" puts the status in arRes(0) and
                ' the payload in arRes(1).
                sResultadoPresentacion = ParsePresentacion(rpParams.RespuestaPostString)

                ' Miramos si la presentacion ha ido OK
                arRes = sResultadoPresentacion.Split("#"c)

                If arRes(0) = "ERROR" Then
                    ' Errors are saved beside the declaration under its base name, e.g.
                    ' D:\m\q1.txt gives folder D:\m and name q1, and the run then ends with -1.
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
                    Dim sUrl As String = "https://"
                    ' The receipt host follows psServidores; an unexpected value leaves only the
                    ' scheme, so the URL has no host.
                    Select Case psServidores
                        Case "TEST"
                            sUrl = sUrl & "www6.aeat.es"
                        Case "REAL"
                            sUrl = sUrl & "www1.agenciatributaria.gob.es"
                    End Select
                    ' CSV is the first receipt field, the CEL value. For example, the payload
                    ' "Z9|f|h|r|j|" sends CSV=Z9 together with the signer NIF.
                    rpParamsPDF.Url = sUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sFirNIF & "&CSV=" & arRes(1).Split("|"c)(0)
                    If psSerieCert <> "" Then
                        rpParamsPDF.PostWithCert_DownloadPDF(sFirNIF, psSerieCert)
                    Else
                        rpParamsPDF.PostWithCert_DownloadPDF(sFirNIF, "")
                    End If
                    ' Only a PDF answer is stored, as PRE_ plus the base name; a non-PDF answer
                    ' still lets the OK file be written.
                    If rpParamsPDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(rpParamsPDF.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The payload already ends in "|", so the appended receipt URL becomes a last
                    ' field in the OK file, which is followed by exit code 0.
                    arRes(1) += rpParamsPDF.Url
                    GuardaFicheroOK(arRes(1), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    ' Sacamos fichero con el OK y la url del justificante
                    If psSerieCert <> "" Then
                        Exit Sub
                    End If
                    Environment.Exit(0)
                End If

            Catch ex As Exception
                ' Exceptions from posting, parsing, indexing arRes or saving are logged and
                ' treated as a failure with -1.
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Exit Sub
                End If
                Environment.Exit(-1)
            End Try
        Else
            ' Cancellation gets its own exit code, -3, apart from the -1 used for failures.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-3)
        End If

    End Sub

    ''' <summary>
    ''' Reads the signing response by substring search. Without an &lt;E00&gt; tag it collects the
    ''' CEL, FEC, HOR, REG and JUS values; otherwise it collects consecutive &lt;E00&gt;,
    ''' &lt;E01&gt; and later messages, up to &lt;E99&gt;.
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
                iStartPosition = (psHtmlToParse.IndexOf("<E" & Format(iIndex, "00") & ">") + 5)
                stAuxiliar = psHtmlToParse.Substring(iStartPosition)
                iFinPosition = stAuxiliar.IndexOf("</E" & Format(iIndex, "00") & ">")
                ' Each message ends with CRLF, so the error file gets one message per line.
                sResult += stAuxiliar.Substring(0, iFinPosition) & vbCrLf
                ' fin mientras..
            Next
        End If

        ' The result always begins with "OK#" or "ERROR#", which Presentar relies on when it
        ' splits the string.
        Return sResult

    End Function
End Module
