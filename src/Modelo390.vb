''' <summary>
''' Validates and files model 390, the yearly VAT summary, as Modelo303 does model 303. It carries no
''' payment, so its parameter file holds only the presenter NIF, the declarant NIF and the name.
''' </summary>
Module Modelo390

    ''' <summary>
    ''' Sends the whole file to the validation service and ends the process in each handled outcome:
    ''' -1 on a read failure, an error page or an exception, and 0 when a validation PDF comes back.
    ''' A reply typed as neither HTML nor PDF matches no case, so control returns to the caller.
    ''' </summary>
    Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)
        Dim sFicheroCarga As String = ""

        Dim oPost As New RemotePost()
        Dim sHTMLrecogido As String

        Dim sr As IO.StreamReader

        Try
            ' The file is read as ISO-8859-15, the same encoding RemotePost uses for the body.
            ' CRLF pairs are removed so the content travels as one FIC value.
            sr = New IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFicheroCarga = sr.ReadToEnd
            sFicheroCarga = sFicheroCarga.Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        ' Validation always goes to this host. Unlike Presentar, there is no TEST/REAL choice
        ' here.
        oPost.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
        oPost.AddParamEncoded("IDI", "ES")
        oPost.AddParamEncoded("LEV", "000000000000")

        oPost.AddParamEncoded("FIC", sFicheroCarga)
        oPost.AddParamEncoded("RUT", "")
        oPost.AddParamEncoded("PRG", "")
        oPost.AddParamEncoded("FIN", "")
        oPost.AddParamEncoded("EJF", psAnoFiscal)
        oPost.AddParamEncoded("MOD", "390")

        Try
            oPost.Post()

            Select Case oPost.TipoDevuelto
                Case Is = "HTML"
                    ' The error page is parsed into text and saved beside the input file under its
                    ' base name.
                    sHTMLrecogido = ParseErroresValidacionGenerico(oPost.RespuestaPostString, 99)
                    GuardaFicheroError(sHTMLrecogido, IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case Is = "PDF"
                    ' The validation PDF goes in the same folder, and its name is built from the
                    ' base name with a VAL_ prefix, so m390.txt yields VAL_m390.
                    GuardaFicheroPDF(oPost.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select
        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Files a validated model 390 with a client certificate. When psSerieCert is empty, each
    ''' outcome ends the process: 0 on success, -1 on failure and -3 on cancel. When it is given,
    ''' the method returns to the caller instead, although SecureWebClient can still end the process
    ''' while looking up the certificate.
    ''' </summary>
    Sub Presentar(ByVal psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oPost As New RemotePost()
        Dim iresp As Integer = DialogResult.OK

        ' Only TEST and REAL set a URL, and any other value leaves Url empty.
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
            sr = New IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' The parameter file is read by position. ReadLine gives Nothing past the end of a
            ' shorter file.
            sFirmante = sr.ReadLine()
            sDeclarante = sr.ReadLine()
            sDeclaranteNombre = sr.ReadLine()

            oPost.AddParamEncoded("FIRNIF", sFirmante)
            ' The signer name comes from the presenter NIF. That NIF also selects the certificate
            ' later when no serial number is given.
            oPost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sFirmante))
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

        iresp = DialogResult.OK
        ' When the confirmation is skipped, iresp keeps OK from the line above and filing proceeds
        ' without a dialog.
        If gbSaltarConfirmPresentacion = False Then
            Dim f As New ConfirmPresentacion

            f.Modelo = "390"
            f.Preproduccion = (psServidores = "TEST")
            f.PresentadorNIF = sFirmante
            f.DeclaranteNIF = sDeclarante
            f.DeclaranteNombre = sDeclaranteNombre

            iresp = f.ShowDialog()
        End If

        If iresp = DialogResult.OK Then
            Try
                oPost.PostWithCert_Modelos(sFirmante, psSerieCert)

                ' The parsed reply is split on '#'. Piece 0 is ERROR or OK, and piece 1 is the
                ' error text or the receipt data. Any other piece 0 saves nothing and the method
                ' just ends.
                Dim sRespuesta() As String = Modelo303.ParsePresentacion(oPost.RespuestaPostString).Split("#")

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

                    ' The CSV is the text before the first '|' of piece 1, so 'OK#X|Y' gives CSV
                    ' X. For TEST, the receipt host differs from the filing host.
                    oPost2.Url = sURLSC & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sFirmante & "&CSV=" & sRespuesta(1).Split("|")(0)

                    oPost2.PostWithCert_DownloadPDF(sFirmante, psSerieCert)

                    ' PostWithCert_DownloadPDF sets TipoDevuelto to PDF for any reply, so the
                    ' downloaded bytes are saved with a PRE_ prefix whenever the download returns.
                    If oPost2.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(oPost2.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The receipt URL is appended directly to piece 1, so the OK file holds the
                    ' receipt data followed by the link.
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

End Module
