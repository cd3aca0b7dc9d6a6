Imports System.IO

''' <summary>
''' Model 714. Validar posts what Modelo100.Validar posts from 2015 on; Presentar sends
''' what Modelo100.Presentar sends from 2019 on and, like Modelo111.Presentar, returns to the caller
''' instead of ending the process when psSerieCert is given.
''' </summary>
Module Modelo714
    ''' <summary>
    ''' Validates a model 714 file on the fixed validation host and ends the process: -1 for read
    ''' failures, error pages or exceptions, and 0 once the validation PDF is saved with a VAL_
    ''' prefix. A reply typed as neither HTML nor PDF returns to the caller.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Int32, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)
        Dim mrFicheroEntrada As StreamReader
        Dim miRemote As New RemotePost
        Dim msRetorno As String
        Dim msFichero As String = ""

        Try
            mrFicheroEntrada = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' Stripping CRLF sends the file as a single FIC value encoded in ISO-8859-15.
            msFichero = mrFicheroEntrada.ReadToEnd.Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        miRemote.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"
        miRemote.AddParamEncoded("IDI", "ES")
        miRemote.AddParamEncoded("LEV", "000000000000")
        miRemote.AddParamEncoded("FIC", msFichero)
        miRemote.AddParamEncoded("RUT", "")
        miRemote.AddParamEncoded("PRG", "")
        miRemote.AddParamEncoded("FIN", "")
        miRemote.AddParamEncoded("EJF", psAnoFiscal)
        miRemote.AddParamEncoded("MOD", "714")

        ' SINVL, even empty, turns off the logic checks.
        If pbValida = False Then
            miRemote.AddParamEncoded("SINVL", "") ' SIN VALIDACIONES LOGICAS
        End If

        Try
            miRemote.Post()
            Select Case miRemote.TipoDevuelto
                Case "HTML"
                    ' The HTML error page is reduced to text and written next to the input file
                    ' under its base name.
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
    ''' Files model 714 with a client certificate. With psSerieCert empty, the process ends with 0,
    ''' -1 or -3. With a serial number, the method returns instead, except where the certificate
    ''' lookup in SecureWebClient exits on its own.
    ''' </summary>
    Public Sub Presentar(ByVal piAnoFiscal As Int32, ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")
        Dim miRemote As New RemotePost
        Dim mrFicheroEntrada As StreamReader
        Dim msFichero As String = ""

        ' Only TEST and REAL set the filing URL. For TEST, the receipt host chosen later is a
        ' different one.
        Select Case psServidores
            Case "TEST"
                miRemote.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                miRemote.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Try
            mrFicheroEntrada = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            msFichero = mrFicheroEntrada.ReadToEnd.Replace(vbCrLf, "")
            mrFicheroEntrada.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            ' An empty psSerieCert means a read failure ends the process, while a serial number
            ' gives control back to the caller.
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
            ' Presenter NIF, declarant NIF, name and NRC, one per line.
            mrFicheroEntrada = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            msPresentadorNIF = mrFicheroEntrada.ReadLine
            msDeclaranteNIF = mrFicheroEntrada.ReadLine
            msNombre = mrFicheroEntrada.ReadLine
            ' FIRNOMBRE is derived from the presenter NIF, which also picks the certificate when
            ' no serial number is given.
            miRemote.AddParamEncoded("FIRNIF", msPresentadorNIF)
            miRemote.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(msPresentadorNIF))
            ' The fourth line is read straight into NRC. If the file has only three lines,
            ' ReadLine yields Nothing.
            miRemote.AddParamEncoded("NRC", mrFicheroEntrada.ReadLine)
            miRemote.AddParamEncoded("IDI", "ES")
            miRemote.AddParamEncoded("F01", msFichero)
            miRemote.AddParamEncoded("FIR", "FirmaBasica")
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

        Dim miReturn As Int32 = Windows.Forms.DialogResult.OK
        ' Skipping the confirmation leaves miReturn at OK, so the filing is sent without a dialog.
        If gbSaltarConfirmPresentacion = False Then
            Dim mfrmConfirm As New ConfirmPresentacion
            mfrmConfirm.Modelo = "714"
            mfrmConfirm.Preproduccion = (psServidores = "TEST")
            mfrmConfirm.PresentadorNIF = msPresentadorNIF
            mfrmConfirm.DeclaranteNIF = msDeclaranteNIF
            mfrmConfirm.DeclaranteNombre = msNombre
            miReturn = mfrmConfirm.ShowDialog()
        End If

        If miReturn = Windows.Forms.DialogResult.OK Then
            Try
                ' The certificate is taken by serial number when one is given, and otherwise by a
                ' subject search on the presenter NIF. The whole form body is logged.
                miRemote.PostWithCert_Modelos(msPresentadorNIF, psSerieCert)
                ' Splitting on '#' gives the status in piece 0 and the message or receipt data in
                ' piece 1. A status other than ERROR or OK ends the method with nothing saved.
                Dim miLista As String() = Modelo303.ParsePresentacion(miRemote.RespuestaPostString).Split("#")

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
                    ' The CSV is the part of piece 1 before its first '|', so for 'OK#A1|B2' it is
                    ' A1. The receipt is then fetched as a GET with the same certificate choice.
                    miRemotePDF.Url = msBaseUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & msPresentadorNIF & "&CSV=" & miLista(1).Split("|")(0)
                    miRemotePDF.PostWithCert_DownloadPDF(msPresentadorNIF, psSerieCert)

                    ' PostWithCert_DownloadPDF reports PDF for any reply, so whatever it downloads
                    ' is saved with a PRE_ prefix.
                    If miRemotePDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(miRemotePDF.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The OK file gets the receipt data with the receipt URL appended directly
                    ' after it.
                    miLista(1) &= miRemotePDF.Url
                    GuardaFicheroOK(miLista(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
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
            ' Cancelling the confirmation is logged. For a run without a serial number it ends
            ' with -3, which differs from the -1 used for failures.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-3)
            End If
        End If

    End Sub

End Module
