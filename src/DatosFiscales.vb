' Downloads a taxpayer's fiscal data for one tax year and reports the outcome through the process
' exit code: 0 when data was saved and -1 when an error was saved or logged. The entry points
' differ in how the caller authenticates, using a reference code, a certificate, or a key plus
' PIN. The reference and key/PIN flows for 2016 onward use two RemotePost requests. The first
' returns two cookies that the second must carry. Results are written with GuardaFicheroDFP or
' GuardaFicheroError into the given directory, keyed by the taxpayer NIF.
Imports System.Security.Cryptography
Imports System.Text

Module DatosFiscales

    ''' <summary>
    ''' Wraps a value in double quotes for a Windows command line, so the child process sees it as
    ''' one argument. Backslashes are counted and held back. Before an ordinary character they are
    ''' written unchanged. Before a quote they are doubled and one more is added to escape it. At
    ''' the end they are doubled so they cannot escape the closing quote. For example, a\b"c becomes
    ''' "a\b\"c", C:\x\ becomes "C:\x\\", and Nothing becomes two quotes.
    ''' </summary>
    Private Function ArgumentoLinea(ByVal psValor As String) As String
        Dim sb As New StringBuilder()
        Dim nBarras As Integer = 0
        sb.Append(Chr(34))
        For Each c As Char In If(psValor, "")
            If c = "\"c Then
                nBarras += 1
            ElseIf c = Chr(34) Then
                sb.Append("\"c, nBarras * 2 + 1)
                sb.Append(c)
                nBarras = 0
            Else
                sb.Append("\"c, nBarras)
                sb.Append(c)
                nBarras = 0
            End If
        Next
        sb.Append("\"c, nBarras * 2)
        sb.Append(Chr(34))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Fetches data with a reference code. For 2015 it runs a local Java archive instead of a web
    ''' request, and for 2013 and 2014 it posts a form and parses the tagged response.
    ''' </summary>
    Public Sub ObtenerDatosFiscalesByRef(ByVal psAnoFiscal As Integer, ByVal psReferencia As String, ByVal psNIF As String, ByVal psApellido As String, ByVal psDirectorio As String)
        Dim oRemotePost As New RemotePost
        Dim sCadRes As String = ""
        Dim sResultado As String
        Dim p As Process

        Select Case psAnoFiscal
            Case 2013
                oRemotePost.Url = "https://www5.agenciatributaria.gob.es/es13/l/pt1vptlink1v"
            Case 2014
                oRemotePost.Url = "https://www2.agenciatributaria.gob.es/es13/l/pt6hptlink6h"
            Case 2015

                p = New Process
                p.StartInfo.FileName = My.Application.Info.DirectoryPath() & "\AEATCOMJ.jar"
                ' Each caller-supplied value goes through ArgumentoLinea, so spaces or quotes in a
                ' surname or directory stay inside their own argument. DFRet and false are passed
                ' as they stand.
                p.StartInfo.Arguments = "DFRet " & ArgumentoLinea(psNIF) & " " & ArgumentoLinea(psApellido) & " " & ArgumentoLinea(psReferencia) & " false " & ArgumentoLinea(psDirectorio)

                EscribirLog(p.StartInfo.FileName & " " & p.StartInfo.Arguments)

                p.Start()
                p.WaitForExit()

                ' The tool's own exit code is not read. A file named after the NIF with a .txt
                ' extension in the output directory is logged as an error, and its absence as
                ' success.
                If System.IO.File.Exists(psDirectorio & "\" & psNIF & ".txt") = True Then
                    EscribirLog("ERROR:" & psNIF & " " & Chr(34) & psApellido & Chr(34) & " " & psReferencia)
                    System.Environment.Exit(-1)
                Else
                    EscribirLog("OK:" & psNIF & " " & Chr(34) & psApellido & Chr(34) & " " & psReferencia)
                    System.Environment.Exit(0)
                End If

        End Select

        ' The 2015 branch never reaches this point, because it either exits or throws, so these
        ' form fields are used only for the other years.
        oRemotePost.AddParamEncoded("MIC", "PIS")
        oRemotePost.AddParamEncoded("IDI", "ES")
        oRemotePost.AddParamEncoded("PDP", "S")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("NIF", psNIF)
        oRemotePost.AddParamEncoded("APE", psApellido)
        oRemotePost.AddParamEncoded("REF", psReferencia)
        oRemotePost.AddParamEncoded("DIR", "")
        oRemotePost.AddParamEncoded("FIN", "F")


        oRemotePost.Post()
        sCadRes = oRemotePost.RespuestaPostString

        Try
            ' A response without a <FIC> tag is parsed as an error response. Any exception from
            ' parsing or saving is logged and also ends with -1.
            If sCadRes.IndexOf("<FIC>") = -1 Then
                sResultado = ParseErroresDF_2013(sCadRes)
                GuardaFicheroError(sResultado, psDirectorio, psNIF)
                System.Environment.Exit(-1)
            Else
                sResultado = ParseDF_2013(sCadRes)
                GuardaFicheroDFP(sResultado, psDirectorio, psNIF)
                System.Environment.Exit(0)
            End If
        Catch ex As Exception
            EscribirLog(ex.ToString())
            System.Environment.Exit(-1)
        End Try

    End Sub

    ''' <summary>
    ''' Fetches data with a reference code for 2016 to 2019 in two steps. An authentication call
    ''' returns two cookies, and a download call for the chosen year then uses them.
    ''' </summary>
    Public Sub ObtenerDatosFiscalesByRef2016(ByVal psAnoFiscal As Integer, ByVal psReferencia As String, ByVal psNIF As String, ByVal psApellido As String, ByVal psDirectorio As String, ByVal psServidores As String)
        Dim oRemotePost As New RemotePost
        Dim oRemotePost2 As RemotePost
        Dim sResultado As String = ""

        ' Seleccionar entorno test o real
        Select Case psServidores
            Case "TEST"
                oRemotePost.Url = "https://www9.agenciatributaria.gob.es/wlpl/DABJ-REN0/TestServlet"

            Case "REAL"
                oRemotePost.Url = "https://www2.agenciatributaria.gob.es/wlpl/ADHT-AUTH/AjaxRef"
        End Select

        ' Añadir parámetros de la llamada
        oRemotePost.AddParamEncoded("nif", psNIF)
        ' Calculamos el SHA-512 de la referencia
        Dim hash As SHA512 = SHA512.Create()
        ' The reference is sent as a hash. It is encoded as ISO-8859-15, hashed with SHA-512 and
        ' written as 128 uppercase hex characters, two X2 digits for each of the 64 bytes.
        Dim ref As Byte() = hash.ComputeHash(Encoding.GetEncoding("iso-8859-15").GetBytes(psReferencia))
        Dim shaRef As New StringBuilder()
        For i As Integer = 0 To ref.Length - 1
            shaRef.Append(ref(i).ToString("X2"))
        Next
        oRemotePost.AddParamEncoded("refRenta", shaRef.ToString())
        oRemotePost.AddParamEncoded("IDIOMA", "I")

        ' Hacer la llamada
        oRemotePost.PostDFAuthServicios("REF")
        ' TipoDevuelto and the two cookies are read only after PostDFAuthServicios has run. A
        ' value other than OK or ERROR falls through and returns without exiting the process.
        Select Case oRemotePost.TipoDevuelto
            Case "OK"
                oRemotePost2 = New RemotePost()
                ' Copies the two cookies from the authentication response into a new download
                ' request under fixed names.
                oRemotePost2.AddCookie("REFRENTA", oRemotePost.Cookie1)
                oRemotePost2.AddCookie("REFRENTAV", oRemotePost.Cookie2)

                oRemotePost2.AddParamEncoded("nif", psNIF)
                oRemotePost2.AddParamEncoded("pdp", "S")
                Select Case psAnoFiscal
                    Case 2016
                        oRemotePost2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D162/SvDesDF16Pei"
                    Case 2017
                        oRemotePost2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D172/SvDesDF17Pei"
                    Case 2018
                        oRemotePost2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF18Pei"
                    Case 2019
                        oRemotePost2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF19Pei"
                End Select

                oRemotePost2.Post()
                ' Only a TXT result is saved as data with exit code 0. Anything else is saved
                ' through GuardaFicheroError, and the process exits with -1.
                If oRemotePost2.TipoDevuelto = "TXT" Then
                    sResultado = oRemotePost2.RespuestaPostString
                    GuardaFicheroDFP(sResultado, psDirectorio, psNIF)
                    System.Environment.Exit(0)
                Else
                    GuardaFicheroError(oRemotePost2.RespuestaPostString, psDirectorio, psNIF)
                    System.Environment.Exit(-1)
                End If
            Case "ERROR"
                GuardaFicheroError(oRemotePost.RespuestaPostString, psDirectorio, psNIF)
                System.Environment.Exit(-1)
        End Select

    End Sub

    ''' <summary>
    ''' Fetches data with a certificate. psNIFCIFAsesor is the NIF handed to PostWithCertDF whenever
    ''' it differs from psNIFCIF, while saved files are always named after psNIFCIF.
    ''' </summary>
    Public Sub ObtenerDatosFiscalesByCert(ByVal psAnoFiscal As Integer, ByVal psNIFCIFAsesor As String, ByVal psNIFCIF As String, ByVal psApellido As String, ByVal psDirectorio As String)
        Dim oRemotePost As New RemotePost
        Dim sCadRes As String = ""
        Dim sResultado As String

        Select Case psAnoFiscal
            Case 2013
                oRemotePost.Url = "https://www4.agenciatributaria.gob.es/es13/l/pt1vptlink1v"
            Case 2014
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/es13/l/pt6hptlink6h"
            Case 2015
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D152/SvDesDF15Pwe"
                ' From 2015 onward the taxpayer NIF and the pdp flag travel in the query string.
                ' The form fields below are added only for 2013 and 2014.
                oRemotePost.Url = oRemotePost.Url & "?nif=" & psNIFCIF & "&pdp=S&idi=es&ejf=" & CStr(psAnoFiscal)
            Case 2016
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D162/SvDesDF16Pei"
                oRemotePost.Url = oRemotePost.Url & "?nif=" & psNIFCIF & "&pdp=S"
            Case 2017
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D172/SvDesDF17Pei"
                oRemotePost.Url = oRemotePost.Url & "?nif=" & psNIFCIF & "&pdp=S"
            Case 2018
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF18Pei"
                oRemotePost.Url = oRemotePost.Url & "?nif=" & psNIFCIF & "&pdp=S"
            Case 2019
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF19Pei"
                oRemotePost.Url = oRemotePost.Url & "?nif=" & psNIFCIF & "&pdp=S"
        End Select

        If psAnoFiscal = 2013 Or psAnoFiscal = 2014 Then

            oRemotePost.AddParamEncoded("MIC", "PIC")
            oRemotePost.AddParamEncoded("IDI", "ES")
            oRemotePost.AddParamEncoded("PDP", "S")
            oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
            oRemotePost.AddParamEncoded("NIF", psNIFCIF)
            oRemotePost.AddParamEncoded("APE", psApellido)
            oRemotePost.AddParamEncoded("REF", "")
            oRemotePost.AddParamEncoded("DIR", "")
            oRemotePost.AddParamEncoded("FIN", "F")

        End If

        ' When both NIFs are equal the call receives the taxpayer NIF; otherwise it receives the
        ' advisor NIF. Either way, the response is classified below by year.
        If psNIFCIFAsesor = psNIFCIF Then
            sCadRes = oRemotePost.PostWithCertDF(psNIFCIF)
        Else
            sCadRes = oRemotePost.PostWithCertDF(psNIFCIFAsesor)
        End If

        Try

            Select Case psAnoFiscal
                Case 2015
                    ' From 2015 to 2019, success means the response contains the marker for the
                    ' requested year anywhere in its text. The whole raw response is then saved as
                    ' data; otherwise it is saved as the error file.
                    If sCadRes.IndexOf("0DDFF2015") <> -1 Then
                        GuardaFicheroDFP(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(0)
                    Else
                        GuardaFicheroError(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(-1)
                    End If
                Case 2016
                    If sCadRes.IndexOf("0DDFF2016") <> -1 Then
                        GuardaFicheroDFP(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(0)
                    Else
                        GuardaFicheroError(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(-1)
                    End If
                Case 2017
                    If sCadRes.IndexOf("0DDFF2017") <> -1 Then
                        GuardaFicheroDFP(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(0)
                    Else
                        GuardaFicheroError(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(-1)
                    End If
                Case 2018
                    If sCadRes.IndexOf("0DDFF2018") <> -1 Then
                        GuardaFicheroDFP(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(0)
                    Else
                        GuardaFicheroError(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(-1)
                    End If
                Case 2019
                    If sCadRes.IndexOf("0DDFF2019") <> -1 Then
                        GuardaFicheroDFP(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(0)
                    Else
                        GuardaFicheroError(sCadRes, psDirectorio, psNIFCIF)
                        System.Environment.Exit(-1)
                    End If
                Case Else
                    ' 2013 and 2014 return a tagged response that is parsed before saving, the
                    ' same check as in ObtenerDatosFiscalesByRef.
                    If sCadRes.IndexOf("<FIC>") = -1 Then
                        sResultado = ParseErroresDF_2013(sCadRes)
                        GuardaFicheroError(sResultado, psDirectorio, psNIFCIF)
                        System.Environment.Exit(-1)
                    Else
                        sResultado = ParseDF_2013(sCadRes)
                        GuardaFicheroDFP(sResultado, psDirectorio, psNIFCIF)
                        System.Environment.Exit(0)
                    End If
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString())
            System.Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches data with a key and PIN for 2016 to 2019. It follows the same two-step cookie flow
    ''' as ObtenerDatosFiscalesByRef2016, with different hosts and cookie names.
    ''' </summary>
    Public Sub ObtenerDatosFiscalesByClavePIN(ByVal psAnoFiscal As Integer, ByVal psNIF As String, ByVal psClave As String, ByVal psPIN As String, ByVal psDirectorio As String, ByVal psServidores As String)
        Dim oRemotePost As New RemotePost
        Dim oRemotePost2 As RemotePost
        Dim sResultado As String = ""

        ' Seleccionar entorno test o real
        Select Case psServidores
            Case "TEST"
                oRemotePost.Url = "https://www6.agenciatributaria.gob.es/wlpl/ADTS-JDIT/EcoAcceso"

            Case "REAL"
                oRemotePost.Url = "https://www2.agenciatributaria.gob.es/es12/l/es02genp24h1"
        End Select

        ' Añadir parámetros de la llamada
        oRemotePost.AddParamEncoded("NIF", psNIF)
        oRemotePost.AddParamEncoded("APE", "")
        ' Calculamos el SHA-512 de la clave
        Dim hash As SHA512 = SHA512.Create()
        ' The key is hashed exactly like the reference in the 2016 flow, giving 128 uppercase hex
        ' characters, while the PIN is sent as typed.
        Dim clv As Byte() = hash.ComputeHash(Encoding.GetEncoding("iso-8859-15").GetBytes(psClave))
        Dim shaClv As New StringBuilder()
        For i As Integer = 0 To clv.Length - 1
            shaClv.Append(clv(i).ToString("X2"))
        Next
        oRemotePost.AddParamEncoded("CLV", shaClv.ToString())
        oRemotePost.AddParamEncoded("PIN", psPIN)
        oRemotePost.AddParamEncoded("TMV", "")
        oRemotePost.AddParamEncoded("REF", "")
        oRemotePost.AddParamEncoded("FROM", "")
        oRemotePost.AddParamEncoded("BFPRINT", "")
        oRemotePost.AddParamEncoded("STORKSP", "")
        ' The remaining authentication fields are sent empty, and QAA is fixed at 2.
        oRemotePost.AddParamEncoded("QAA", "2")

        ' Hacer la llamada
        oRemotePost.PostDFAuthServicios("PIN")
        Select Case oRemotePost.TipoDevuelto
            Case "OK"
                oRemotePost2 = New RemotePost
                oRemotePost2.AddCookie("PIN24H", oRemotePost.Cookie1)
                oRemotePost2.AddCookie("PIN24V", oRemotePost.Cookie2)
                oRemotePost2.AddParamEncoded("nif", psNIF)
                oRemotePost2.AddParamEncoded("pdp", "S")
                Select Case psAnoFiscal
                    Case 2016
                        oRemotePost2.Url = "https://www6.agenciatributaria.gob.es/wlpl/DFPA-D162/SvDesDF16Pei"
                    Case 2017
                        oRemotePost2.Url = "https://www6.agenciatributaria.gob.es/wlpl/DFPA-D172/SvDesDF17Pei"
                    Case 2018
                        oRemotePost2.Url = "https://www6.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF18Pei"
                    Case 2019
                        oRemotePost2.Url = "https://www6.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF19Pei"
                End Select

                ' Unlike the reference flow, TipoDevuelto is not checked here. Whatever the
                ' download returns is saved as data, and the process exits with 0.
                oRemotePost2.Post()
                sResultado = oRemotePost2.RespuestaPostString
                GuardaFicheroDFP(sResultado, psDirectorio, psNIF)
                System.Environment.Exit(0)

            ' An authentication error saves the first response as the error file. Any other result
            ' falls through and returns without ending the process.
            Case "ERROR"
                GuardaFicheroError(oRemotePost.RespuestaPostString, psDirectorio, psNIF)
                System.Environment.Exit(-1)
        End Select

    End Sub

End Module
