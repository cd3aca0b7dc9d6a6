''' <summary>
''' Sends a prepared Modelo 303 declaration file to the tax agency's web services, either only to
''' validate it (Validar) or to file it with a certificate signature (Presentar), and leaves the
''' outcome as files beside the input. Both read the file as ISO-8859-15, drop CRLF pairs and post
''' it through RemotePost as one encoded form field. Presentar also reads signer and declarant data
''' from a parameter file and may ask for confirmation. It then passes the reply to
''' ParsePresentacion, whose "OK#" or "ERROR#" result decides between an error file and a receipt
''' PDF plus OK file.
''' </summary>
Module Modelo303

    ''' <summary>
    ''' Validates without filing. An HTML answer is parsed into an error text and ends the process
    ''' with -1. A PDF answer is saved as proof and ends it with 0.
    ''' </summary>
    Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)
        Dim sFicheroCarga As String = ""

        Dim oPost As New RemotePost()
        Dim sHTMLrecogido As String

        Dim sr As IO.StreamReader

        Try
            sr = New IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFicheroCarga = sr.ReadToEnd
            ' Removing every CRLF pair joins the records into one string for the FIC field; a lone
            ' CR or LF stays in place.
            sFicheroCarga = sFicheroCarga.Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        oPost.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
        oPost.AddParamEncoded("IDI", "ES")
        oPost.AddParamEncoded("LEV", "000000000000")

        oPost.AddParamEncoded("FIC", sFicheroCarga)
        oPost.AddParamEncoded("RUT", "")
        oPost.AddParamEncoded("PRG", "")
        oPost.AddParamEncoded("FIN", "")
        oPost.AddParamEncoded("EJF", psAnoFiscal)
        oPost.AddParamEncoded("MOD", "303")

        Try
            oPost.Post()

            ' Only HTML and PDF are handled. Any other TipoDevuelto value skips both branches, and
            ' the Sub returns without calling Environment.Exit.
            Select Case oPost.TipoDevuelto
                Case Is = "HTML"
                    sHTMLrecogido = ParseErroresValidacionGenerico(oPost.RespuestaPostString, 99)
                    ' The error text is saved in the input's directory under the input's base
                    ' name, so it sits beside the declaration.
                    GuardaFicheroError(sHTMLrecogido, IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case Is = "PDF"
                    GuardaFicheroPDF(oPost.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select
        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Files the declaration with a certificate signature. A non-empty psSerieCert makes every
    ''' outcome return to the caller. When it is empty, the process ends with 0 on success, -1 on
    ''' errors and -3 on cancellation.
    ''' </summary>
    Sub Presentar(ByVal psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oPost As New RemotePost()
        Dim iresp As Integer = DialogResult.OK

        Select Case psServidores
            Case Is = "TEST"
                oPost.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case Is = "REAL"
                oPost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Dim sFicheroCarga As String = ""
        Try
            Dim sr1 As New IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFicheroCarga = sr1.ReadToEnd.Replace(vbCrLf, "")
            sr1.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If

        End Try

        Dim sr As IO.StreamReader
        Dim sFirmante As String = ""
        Dim sDeclarante As String = ""
        Dim sDeclaranteNombre As String = ""

        Try
            ' The parameter file is read in a fixed order: signer NIF, declarant NIF, declarant
            ' name, then the NRC value. A missing line gives Nothing for that field.
            sr = New IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFirmante = sr.ReadLine()
            sDeclarante = sr.ReadLine()
            sDeclaranteNombre = sr.ReadLine()

            oPost.AddParamEncoded("FIRNIF", sFirmante)
            oPost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sFirmante))
            oPost.AddParamEncoded("NRC", sr.ReadLine())
            oPost.AddParamEncoded("IDI", "ES")

            oPost.AddParamEncoded("F01", sFicheroCarga)

            oPost.AddParamEncoded("FIR", "FirmaBasica")
            sr.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)

            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If

        End Try

        ' Starting at DialogResult.OK, when confirmation is skipped the filing goes ahead as if
        ' confirmed.
        iresp = DialogResult.OK
        ' The dialog only displays the collected identities. Any result other than OK, such as
        ' closing or cancelling it, leads to the cancellation branch below.
        If gbSaltarConfirmPresentacion = False Then
            Dim f As New ConfirmPresentacion

            f.Modelo = "303"
            f.Preproduccion = (psServidores = "TEST")
            f.PresentadorNIF = sFirmante
            f.DeclaranteNIF = sDeclarante
            f.DeclaranteNombre = sDeclaranteNombre

            iresp = f.ShowDialog()
        End If

        If iresp = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    oPost.PostWithCert_Modelos(sFirmante, psSerieCert)
                Else
                    oPost.PostWithCert_Modelos(sFirmante, "")
                End If

                Dim sResult As String
                Dim sRespuesta() As String

                ' ParsePresentacion always starts its result with OK# or ERROR#, so element 0 is
                ' the status and element 1 the payload. A # inside the payload would push text
                ' into further elements, which are not read.
                sResult = ParsePresentacion(oPost.RespuestaPostString)
                sRespuesta = sResult.Split("#")

                If sRespuesta(0) = "ERROR" Then
                    GuardaFicheroError(sRespuesta(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(-1)
                    End If
                ElseIf sRespuesta(0) = "OK" Then
                    Dim oPost2 As New RemotePost()
                    Dim sURLSC As String = "https://"
                    Select Case psServidores
                        Case Is = "TEST"
                            sURLSC += "www6.aeat.es"
                        Case Is = "REAL"
                            sURLSC += "www1.agenciatributaria.gob.es"
                    End Select

                    ' The CSV query value is the first pipe field, which comes from the CEL tag.
                    ' With payload A1B2|f|h|r|j| the URL ends in &CSV=A1B2.
                    oPost2.Url = sURLSC & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sFirmante & "&CSV=" & sRespuesta(1).Split("|")(0)

                    If psSerieCert <> "" Then
                        oPost2.PostWithCert_DownloadPDF(sFirmante, psSerieCert)
                    Else
                        oPost2.PostWithCert_DownloadPDF(sFirmante, "")
                    End If

                    ' If the download returns anything but a PDF, no PRE_ file is written, yet the
                    ' OK file below is still saved.
                    If oPost2.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(oPost2.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    sRespuesta(1) += oPost2.Url

                    GuardaFicheroOK(sRespuesta(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(0)
                    End If
                End If

            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Return
                Else
                    Environment.Exit(-1)
                End If

            End Try
        Else
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the filing reply into a status string. With no &lt;E00&gt; tag the reply counts as
    ''' accepted, and the contents of CEL, FEC, HOR, REG and JUS are joined, each followed by |.
    ''' Otherwise the numbered error tags are collected.
    ''' </summary>
    Friend Function ParsePresentacion(psHtmlToParse As String) As String
        Dim i_pos As Integer
        Dim i_final As Integer
        Dim sResult As String = ""
        Dim sBusqueda As String
        Dim sBloqueRespuesta As String
        Dim list As ArrayList

        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            list = New ArrayList
            list.Add("CEL")
            list.Add("FEC")
            list.Add("HOR")
            list.Add("REG")
            list.Add("JUS")

            sResult = "OK#"
            For Each sBusqueda In list
                ' Adding 5 skips the opening tag, which is five characters long for every
                ' three-letter name. If the closing tag is absent, IndexOf gives -1 and Substring
                ' throws, and Presentar's catch logs that as a failure.
                i_pos = psHtmlToParse.IndexOf("<" & sBusqueda & ">") + 5
                sBloqueRespuesta = psHtmlToParse.Substring(i_pos)
                i_final = sBloqueRespuesta.IndexOf("</" & sBusqueda & ">")
                sResult &= sBloqueRespuesta.Substring(0, i_final) & "|"
            Next
        Else
            sResult = "ERROR#"
            For i As Integer = 0 To 99

                ' Error tags are read as E00, E01 and so on up to E99, and the first missing
                ' number stops the loop. For example, Format(7, "00") builds E07.
                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then Exit For
                i_pos = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                sBloqueRespuesta = psHtmlToParse.Substring(i_pos)
                i_final = sBloqueRespuesta.IndexOf("</E" & Format(i, "00") & ">")

                sResult &= sBloqueRespuesta.Substring(0, i_final) & vbCrLf
            Next
        End If

        Return sResult
    End Function

End Module
