''' <summary>
''' Files a Modelo 308 declaration. It reads the declaration in ISO-8859-15 without CRLF pairs,
''' builds form fields on a RemotePost, confirms, posts with a certificate and parses the reply. It
''' then saves either an error file or a receipt PDF plus OK file beside the input. The fiscal year
''' decides both the form fields and how many lines of the parameter file are consumed. Process exit
''' codes are used only when no certificate serial is given.
''' </summary>
Module Modelo308

    ''' <summary>
    ''' piAnoFiscal selects the field layout. A non-empty psSerieCert makes every outcome return to
    ''' the caller rather than end the process.
    ''' </summary>
    Sub Presentar(ByVal piAnoFiscal As Short, ByVal psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional ByVal psSerieCert As String = "")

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
            ' The whole declaration becomes the F01 field; removing CRLF pairs joins its records
            ' into a single value.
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
            ' The first three lines are always read: signer NIF, declarant NIF, declarant name.
            ' Further lines are read only in the 2019 layout.
            sr = New IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFirmante = sr.ReadLine()
            sDeclarante = sr.ReadLine()
            sDeclaranteNombre = sr.ReadLine()

            ' Year 2019 sends the long layout and 2020 onward the short one. Any earlier year
            ' matches no Case, so the post goes out with no form fields at all.
            Select Case piAnoFiscal
                Case Is = 2019
                    oPost.AddParamEncoded("HID", "IE63080A")
                    oPost.AddParamEncoded("FIRNIF", sFirmante)
                    oPost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sFirmante))
                    ' Lines four to six of the parameter file feed TIA, NRC and ING in that order,
                    ' so the file must keep this sequence. A short file yields Nothing for the
                    ' missing values.
                    oPost.AddParamEncoded("TIA", sr.ReadLine())
                    ' NDC reuses the declarant NIF from line two instead of reading another line.
                    oPost.AddParamEncoded("NDC", sDeclarante)
                    oPost.AddParamEncoded("NRC", sr.ReadLine())
                    oPost.AddParamEncoded("ING", sr.ReadLine())
                    ' The numbered NR and IN pairs and the other blank fields are sent empty; only
                    ' fields with file or fixed values carry data.
                    oPost.AddParamEncoded("NRR", "")
                    oPost.AddParamEncoded("ICO", "")
                    oPost.AddParamEncoded("NR1", "")
                    oPost.AddParamEncoded("IN1", "")
                    oPost.AddParamEncoded("NR2", "")
                    oPost.AddParamEncoded("IN2", "")
                    oPost.AddParamEncoded("NR3", "")
                    oPost.AddParamEncoded("IN3", "")
                    oPost.AddParamEncoded("NR4", "")
                    oPost.AddParamEncoded("IN4", "")
                    oPost.AddParamEncoded("NR5", "")
                    oPost.AddParamEncoded("IN5", "")
                    oPost.AddParamEncoded("NR6", "")
                    oPost.AddParamEncoded("IN6", "")
                    oPost.AddParamEncoded("NR7", "")
                    oPost.AddParamEncoded("IN7", "")
                    oPost.AddParamEncoded("CMN", "")
                    oPost.AddParamEncoded("LOT", "0")
                    oPost.AddParamEncoded("IDI", "ES")
                    oPost.AddParamEncoded("LEV", "000000000000")
                    oPost.AddParamEncoded("F01", sFicheroCarga)
                    oPost.AddParamEncoded("PUN", "00000000")
                    oPost.AddParamEncoded("TXT", "")
                    oPost.AddParamEncoded("FIR", "FirmaBasica")
                    oPost.AddParamEncoded("FIN", "F")
                ' From 2020 on, any extra lines in the parameter file are left unread.
                Case Is >= 2020
                    oPost.AddParamEncoded("FIRNIF", sFirmante)
                    oPost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sFirmante))
                    oPost.AddParamEncoded("FIR", "FirmaBasica")
                    oPost.AddParamEncoded("IDI", "ES")
                    oPost.AddParamEncoded("F01", sFicheroCarga)
            End Select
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

        ' Starting at DialogResult.OK, skipping confirmation proceeds as if confirmed.
        iresp = DialogResult.OK
        ' A confirmation result other than OK takes the cancellation branch. The dialog shows
        ' model 308 and the collected NIFs and name.
        If gbSaltarConfirmPresentacion = False Then
            Dim f As New ConfirmPresentacion

            f.Modelo = "308"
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

                ' The reply string splits into status (element 0) and payload (element 1). For
                ' ERROR, the payload is the CRLF-separated messages written to the error file.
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

                    ' The receipt lookup uses the signer NIF and the CSV taken from the payload's
                    ' first field. For payload Q9Z|a|b|c|d| the CSV is Q9Z.
                    oPost2.Url = sURLSC & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sFirmante & "&CSV=" & sRespuesta(1).Split("|")(0)

                    If psSerieCert <> "" Then
                        oPost2.PostWithCert_DownloadPDF(sFirmante, psSerieCert)
                    Else
                        oPost2.PostWithCert_DownloadPDF(sFirmante, "")
                    End If

                    If oPost2.TipoDevuelto = "PDF" Then
                        ' Only a PDF reply produces the PRE_ file. For example, input decl308.txt
                        ' yields PRE_decl308 in the same directory.
                        GuardaFicheroPDF(oPost2.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The URL is appended after the payload's trailing pipe, so the OK file
                    ' records how the receipt was requested even when no PDF was saved.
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
            ' A user cancellation is logged, and without a certificate serial it is reported with
            ' exit code -3.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-3)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Parses the filing reply with the same logic as Modelo303's parser. A reply without
    ''' &lt;E00&gt; yields OK# plus five tag values, each followed by |. Otherwise it yields ERROR#
    ''' plus the numbered messages.
    ''' </summary>
    Private Function ParsePresentacion(psHtmlToParse As String) As String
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
                ' The +5 offset is the length of an opening tag such as <JUS>. A missing closing
                ' tag makes i_final -1 and Substring throws, which Presentar's catch handles.
                i_pos = psHtmlToParse.IndexOf("<" & sBusqueda & ">") + 5
                sBloqueRespuesta = psHtmlToParse.Substring(i_pos)
                i_final = sBloqueRespuesta.IndexOf("</" & sBusqueda & ">")
                sResult &= sBloqueRespuesta.Substring(0, i_final) & "|"
            Next
        Else
            sResult = "ERROR#"
            For i As Integer = 0 To 99

                ' Scanning stops at the first absent number, so messages E00, E01 and E03 produce
                ' only the first two.
                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then Exit For
                i_pos = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                sBloqueRespuesta = psHtmlToParse.Substring(i_pos)
                i_final = sBloqueRespuesta.IndexOf("</E" & Format(i, "00") & ">")

                ' One CRLF per message keeps each error on its own line.
                sResult &= sBloqueRespuesta.Substring(0, i_final) & vbCrLf
            Next
        End If

        Return sResult
    End Function

End Module
