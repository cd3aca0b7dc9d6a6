Option Strict Off
Option Explicit On

Imports System.IO

Imports System.Web
Imports System.Text

''' <summary>
''' Validation and submission of model 123 returns. When run standalone, the process ends with exit
''' code 0 on success, -1 on any error and -3 when the user cancels the submission.
''' </summary>
Module Modelo123

#Region "Validar"

    ''' <summary>
    ''' Realiza la validación del fichero de Presentación de Datos del Modelo 123.
    ''' </summary>
    ''' <param name="psAnoFiscal">Ejercicio Fiscal (año)</param>
    ''' <param name="psFicheroValidar">Fichero que se va a Validar</param>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)

        Dim loMyRemotePost As New RemotePost()
        Dim loStreamFic As StreamReader

        'Preparamos el fichero
        Dim lsFicheroEntrada As String = ""
        Try
            loStreamFic = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' Only CR+LF pairs are removed, so the return is sent as one unbroken string and a lone LF
            ' stays in the text. The file is decoded as ISO-8859-15, not the platform default.
            lsFicheroEntrada = loStreamFic.ReadToEnd().Replace(vbCrLf, "")
            loStreamFic.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try
        Dim lsErrores As String

        ' Validation always goes to this host; there is no TEST or REAL choice here.
        loMyRemotePost.Url = "https://www6.aeat.es/wlpl/PFTW-PICW/ServVali"

        loMyRemotePost.AddParamEncoded("IDI", "ES")
        loMyRemotePost.AddParamEncoded("LEV", "000000000000")
        loMyRemotePost.AddParamEncoded("FIC", lsFicheroEntrada)
        loMyRemotePost.AddParamEncoded("RUT", "")
        loMyRemotePost.AddParamEncoded("PRG", "")
        loMyRemotePost.AddParamEncoded("FIN", "")

        loMyRemotePost.AddParamEncoded("EJF", CStr(psAnoFiscal))
        loMyRemotePost.AddParamEncoded("MOD", "123")

        ' A missing or unreadable input file was logged above and ended the process with -1.
        Try
            Call loMyRemotePost.Post()

            'Tratamiento del resultado
            Select Case loMyRemotePost.TipoDevuelto
                ' An HTML reply carries the validation errors, which are saved as the error file
                ' before the process ends with -1. A reply type other than HTML or PDF matches no
                ' case, so the sub returns without ending the process.
                Case "HTML"
                    lsErrores = Funciones.ParseErroresValidacionGenerico(loMyRemotePost.RespuestaPostString, 99)
                    Funciones.GuardaFicheroError(lsErrores, Path.GetDirectoryName(psFicheroValidar), _
                                                 Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                ' A PDF reply means the return passed. It is saved under the base name with a VAL_
                ' prefix, so "mod123.txt" gives "VAL_mod123".
                Case "PDF"
                    Funciones.GuardaFicheroPDF(loMyRemotePost.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), _
                                               "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try
    End Sub

#End Region

#Region "Presentar"
    ''' <summary>
    ''' Realiza la presentación del fichero de Declaración del Modelo 123.
    ''' </summary>
    ''' <param name="psFicheroParam">Fichero de Parámetros (NIF del presentador, NIF y nombre del declarante, NRC)</param>
    ''' <param name="psFicheroValidar">Fichero que se va a Presentar</param>
    ''' <param name="psServidores">Servidores a Utilizar: "TEST" o "REAL"</param>
    ''' <param name="psSerieCert">Número de Serie del Certificado</param>
    Public Sub Presentar(ByVal psFicheroParam As String, _
                ByVal psFicheroValidar As String, _
                ByVal psServidores As String, _
                Optional ByVal psSerieCert As String = "")

        'Variables:
        Dim loMyRemotePost As New RemotePost()
        Dim loStreamFic As StreamReader
        Dim lsPresentadorNIF As String
        Dim lsDeclaranteNIF As String
        Dim lsDeclaranteNombre As String

        'Establecemos el Servidor sobre el que se va a interactuar
        Select Case psServidores
            ' Only "TEST" and "REAL" are recognised, with exact case. Any other value leaves Url
            ' unset.
            Case "TEST"
                loMyRemotePost.Url = "https://www7.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                loMyRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        'Preparamos el fichero
        Dim lsFicheroEntrada As String = ""
        Try
            loStreamFic = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsFicheroEntrada = loStreamFic.ReadToEnd().Replace(vbCrLf, "")
            loStreamFic.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString())
            ' An empty serial number means the helper runs as its own process and ends it. With a
            ' serial, the caller gets a plain return instead. The same rule applies to every exit
            ' below.
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Return
            End If
        End Try

        'Preparamos el fichero de parámetros
        lsPresentadorNIF = ""
        lsDeclaranteNIF = ""
        lsDeclaranteNombre = ""

        Try
            Dim loStreamFicParam As StreamReader
            loStreamFicParam = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            ' The parameter file is read by position: presenter NIF, declarant NIF, declarant
            ' name, then NRC. A missing line gives Nothing rather than an error.
            lsPresentadorNIF = loStreamFicParam.ReadLine()
            lsDeclaranteNIF = loStreamFicParam.ReadLine()
            lsDeclaranteNombre = loStreamFicParam.ReadLine()

            loMyRemotePost.AddParamEncoded("FIRNIF", lsPresentadorNIF)
            ' The signer name comes from the certificate matching the presenter NIF, not from the
            ' parameter file.
            loMyRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(lsPresentadorNIF))
            loMyRemotePost.AddParamEncoded("FIR", "FirmaBasica")
            ' The NRC is read inline here, so it must stay the fourth ReadLine.
            loMyRemotePost.AddParamEncoded("NRC", loStreamFicParam.ReadLine())
            loMyRemotePost.AddParamEncoded("IDI", "ES")
            loMyRemotePost.AddParamEncoded("F01", lsFicheroEntrada)
            loStreamFicParam.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString())
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Return
            End If
        End Try

        'Petición de Confirmación
        Dim lnPetRes As Integer = DialogResult.OK
        ' This starts at DialogResult.OK, so skipping the dialog proceeds as if the user
        ' confirmed. Any other dialog result counts as a cancellation.
        If gbSaltarConfirmPresentacion = False Then
            Dim loPet As New ConfirmPresentacion
            loPet.Modelo = "123"
            loPet.Preproduccion = (psServidores = "TEST")
            loPet.PresentadorNIF = lsPresentadorNIF
            loPet.DeclaranteNIF = lsDeclaranteNIF
            loPet.DeclaranteNombre = lsDeclaranteNombre
            lnPetRes = loPet.ShowDialog()
        End If

        If lnPetRes = DialogResult.OK Then

            Try
                'Ejecutamos el proceso de Presentación -Primer Paso-
                If psSerieCert <> "" Then
                    loMyRemotePost.PostWithCert_Modelos(lsPresentadorNIF, psSerieCert)
                Else
                    loMyRemotePost.PostWithCert_Modelos(lsPresentadorNIF, "")
                End If

                Dim lsRespuesta As String = ParsePresentacion(loMyRemotePost.RespuestaPostString)
                ' The parsed reply is "OK#" or "ERROR#" followed by the payload. Index 0 selects
                ' the branch and index 1 holds the fields or the messages.
                Dim laRespuesta() As String = lsRespuesta.Split("#")

                If laRespuesta(0) = "ERROR" Then
                    Funciones.GuardaFicheroError(laRespuesta(1), Path.GetDirectoryName(psFicheroValidar), _
                                       Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert = "" Then
                        Environment.Exit(-1)
                    End If

                    Return
                End If

                'Ejecutamos el proceso de Presentación del PDF de Confirmación -Segundo Paso-
                If laRespuesta(0) = "OK" Then
                    Dim loMyRemotePostPDF As New RemotePost()
                    Dim lsUrlPDF As String = "https://"

                    ' For TEST the receipt comes from www6, not from the www7 host used for the
                    ' submission.
                    Select Case psServidores
                        Case "TEST"
                            lsUrlPDF = lsUrlPDF & "www6.aeat.es"
                        Case "REAL"
                            lsUrlPDF = lsUrlPDF & "www1.agenciatributaria.gob.es"
                    End Select

                    ' The CSV is the first pipe-separated field, the CEL value. For "A|B|C|D|E|"
                    ' it is "A".
                    loMyRemotePostPDF.Url = _
                        lsUrlPDF & _
                        "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc" & _
                        "?COMPLETA=SI&ORIGEN=E&NIF=" & lsPresentadorNIF & "&CSV=" & _
                        laRespuesta(1).Split("|")(0)

                    If psSerieCert <> "" Then
                        loMyRemotePostPDF.PostWithCert_DownloadPDF(lsPresentadorNIF, psSerieCert)
                    Else
                        loMyRemotePostPDF.PostWithCert_DownloadPDF(lsPresentadorNIF, "")
                    End If

                    ' Without a PDF reply no PRE_ file is written, yet the confirmation file is
                    ' still saved and the run ends with 0.
                    If loMyRemotePostPDF.TipoDevuelto = "PDF" Then
                        Funciones.GuardaFicheroPDF(loMyRemotePostPDF.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), _
                                                   "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The URL is appended straight after the trailing "|", so the confirmation
                    ' holds the five fields followed by the receipt URL.
                    laRespuesta(1) = laRespuesta(1) & loMyRemotePostPDF.Url

                    Funciones.GuardaFicheroOK(laRespuesta(1), Path.GetDirectoryName(psFicheroValidar), _
                                                   Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert = "" Then
                        Environment.Exit(0)
                    End If

                    Return
                End If

            Catch ex As Exception
                EscribirLog(ex.ToString())
                If psSerieCert = "" Then
                    Environment.Exit(-1)
                End If

                Return
            End Try
        Else
            ' Declining the dialog ends with -3, which keeps it apart from the -1 used for
            ' failures.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If

            Return
        End If

    End Sub

    ''' <summary>
    ''' Analiza la trama HTML recibida por parte de la Agencia Tributaria en su servicio "PresBasica".
    ''' </summary>
    ''' <param name="psHtmlToParse">Trama HTML con la información</param>
    ''' <returns>Cadena "OK" o "ERROR" más el contenido de los TAGs encontrados en la trama</returns>
    ''' <remarks>
    ''' Esta función es privada y se utiliza puntualmente para procesar la trama y evitar tener que
    ''' hacer múltiples llamadas a la función de Parseo contenida en la librería.
    ''' </remarks>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String

        ParsePresentacion = ""

        ' Any <E00> tag marks a rejected submission. Without it, the reply is read as a success
        ' and all five tags are expected.
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            '------------------------------------
            'Recuperamos la información necesaria
            '------------------------------------
            Dim loArrayList As New ArrayList

            loArrayList.Add("CEL") 'Código electrónico de la declaración (14)
            loArrayList.Add("FEC") 'Fecha de presentación (8)
            loArrayList.Add("HOR") 'Hora de presentación (6)
            loArrayList.Add("REG") 'Número de registro (15)
            loArrayList.Add("JUS") 'Secuencia justificante (18)

            ' Fields are joined with "|" in list order, e.g. "OK#cel|fec|hor|reg|jus|". The
            ' trailing "|" is kept when the URL is appended later.
            ParsePresentacion = "OK" & "#"

            Dim lnPosIni As Integer
            Dim lnPosFin As Integer
            Dim lsResultTemp As String
            Dim lsTag As String

            ' An opening tag such as "<CEL>" is five characters, so +5 lands on its content, and
            ' tags must stay three letters for this offset to hold. The closing tag is searched
            ' only in the remainder, so the first one after the opening tag ends the value.
            For Each lsTag In loArrayList
                'Buscamos la posición de inicio
                lnPosIni = psHtmlToParse.IndexOf("<" & lsTag & ">") + 5

                'Obtenemos el resto de la cadena
                lsResultTemp = psHtmlToParse.Substring(lnPosIni)

                'Buscamos la posición de fin
                lnPosFin = lsResultTemp.IndexOf("</" & lsTag & ">")

                'Hacemos el proceso de Extracción de la Información
                ParsePresentacion = ParsePresentacion & lsResultTemp.Substring(0, lnPosFin) & "|"
            Next
        Else
            '-----------------------------------------
            'Recuperamos en mensaje de Error devuelto
            'Poner en padding el format 2
            '-----------------------------------------
            ParsePresentacion = "ERROR" & "#"

            Dim nPosIni As Integer
            Dim lnPosFin As Integer
            Dim lsResultTemp As String

            ' Errors are read from <E00> upward, and the loop stops at the first missing number,
            ' so a gap hides later messages. At most 100 are taken. Format pads to two digits, so
            ' 7 gives "<E07>", also five characters. Each message ends with a new line.
            For lnIndice As Integer = 0 To 99
                'No quedan más errores en la trama
                If psHtmlToParse.IndexOf("<E" & Format(lnIndice, "00") & ">") = -1 Then Exit For

                'Buscamos la posición de inicio
                nPosIni = psHtmlToParse.IndexOf("<E" & Format(lnIndice, "00") & ">") + 5

                'Obtenemos el resto de la cadena
                lsResultTemp = psHtmlToParse.Substring(nPosIni)

                'Buscamos la posición de fin
                lnPosFin = lsResultTemp.IndexOf("</E" & Format(lnIndice, "00") & ">")

                'Hacemos el proceso de Extracción de la Información
                ParsePresentacion = ParsePresentacion & lsResultTemp.Substring(0, lnPosFin) & vbNewLine
            Next
        End If

    End Function
#End Region

End Module
