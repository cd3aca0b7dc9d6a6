' Shared helpers for the tax-service client: a log in the TEMP folder, parsers that cut payloads
' out of server replies, writers that save results to files, and a lookup of the signing
' certificate in the current user's store. The parsers find tags with IndexOf and cut with
' Substring, so they rely on the exact tag text, and a closing tag that is not found makes
' Substring throw. The writers replace any existing file, and the certificate lookup ends the
' process when nothing matches.
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography.X509Certificates

Module Funciones

    Public gbSaltarConfirmPresentacion As Boolean = False

    ' TicketGOV: IniEnv starts a sending, EnvDat sends its data and PresEnv files it. The names
    ' ending in T are the TEST addresses; gsUrl holds the one in use.
    Public gsUrl As String = ""
    Public gsUrlIniEnv As String = "https://www1.agenciatributaria.gob.es/wlpl/TGVI-JDIT/IniEnv"
    Public gsUrlIniEnvT As String = "https://www7.aeat.es/wlpl/TGVI-JDIT/IniEnv"
    Public gsUrlEnvDat As String = "https://www1.agenciatributaria.gob.es/wlpl/TGVI-JDIT/EnvDat"
    Public gsUrlEnvDatT As String = "https://www7.aeat.es/wlpl/TGVI-JDIT/EnvDat"
    Public gsUrlPresEnv As String = "https://www1.agenciatributaria.gob.es/wlpl/TGVI-JDIT/PresEnv"
    Public gsUrlPresEnvT As String = "https://www7.aeat.es/wlpl/TGVI-JDIT/PresEnv"

    ''' <summary>
    ''' Truncates the log by opening it with append set to False and closing it at once, so a run
    ''' that calls this first starts with an empty log.
    ''' </summary>
    Public Sub CrearLog()
        Dim objStreamWriter As StreamWriter
        Dim strFicheroLog As String = Environment.GetEnvironmentVariable("TEMP") & "\AEATCom.log"
        objStreamWriter = New StreamWriter(strFicheroLog, False)
        objStreamWriter.Close()
    End Sub

    ''' <summary>
    ''' Opens the log in append mode on every call and closes it afterwards, so no handle stays open
    ''' between entries; each entry is the short date, the short time, a dash and the text.
    ''' </summary>
    Public Sub EscribirLog(ByVal psValor As String)

        Dim objStreamWriter As StreamWriter
        Dim strFicheroLog As String = Environment.GetEnvironmentVariable("TEMP") & "\AEATCom.log"
        objStreamWriter = New StreamWriter(strFicheroLog, True)
        objStreamWriter.AutoFlush = True
        With objStreamWriter
            .WriteLine(DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToShortTimeString() & "-" & psValor)
        End With
        objStreamWriter.Close()

    End Sub

    Public Function ParseDF_2013(ByVal psHtmlToParse As String) As String
        Dim iIndex As Integer
        Dim iLargo As Integer
        Dim strResult As String
        Dim strTmp As String

        strResult = ""

        'Obtener el contenido del resultado
        iIndex = psHtmlToParse.IndexOf("<FIC>")
        ' Offset 5 is the length of "<FIC>", and the result runs up to the first </FIC> after it.
        ' If <FIC> is absent, -1 + 5 starts the cut at position 4 of the reply.
        strTmp = psHtmlToParse.Substring(iIndex + 5)
        iLargo = strTmp.IndexOf("</FIC>")
        strResult = strTmp.Substring(0, iLargo)

        Return strResult
    End Function

    ''' <summary>
    ''' Only tag E01 is read, and a reply without it is returned whole, so callers get the raw
    ''' server text as the message.
    ''' </summary>
    Public Function ParseErroresDF_2013(ByVal psHtmlToParse As String) As String
        Dim iIndex As Integer
        Dim iLargo As Integer
        Dim strResult As String
        Dim strTmp As String

        strResult = ""

        'Obtener el contenido del resultado
        If psHtmlToParse.IndexOf("<E01>") = -1 Then

            strResult = psHtmlToParse

        Else
            iIndex = psHtmlToParse.IndexOf("<E01>")
            strTmp = psHtmlToParse.Substring(iIndex + 5)
            iLargo = strTmp.IndexOf("</E01>")
            strResult &= strTmp.Substring(0, iLargo)
            strResult &= vbCrLf
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Without an &lt;E00&gt; tag the whole reply is returned unchanged; otherwise the result is
    ''' the messages of the tags found, each followed by CRLF.
    ''' </summary>
    Public Function ParseErroresValidacionGenerico(ByVal psHtmlToParse As String, Optional ByVal piLimiteError As Integer = 99) As String
        Dim iIndex As Integer
        Dim iLargo As Integer
        Dim strResult As String
        Dim strTmp As String

        strResult = ""

        'Obtener el contenido del resultado
        If psHtmlToParse.IndexOf("<E00>") = -1 Then

            strResult = psHtmlToParse

        Else
            ' Reads tags E00 to E<piLimiteError> inclusive, in order, one message per line, up to
            ' the first tag missing. The default covers E00 to E99, which is 100 tags.
            For iError As Integer = 0 To piLimiteError
                ' Format(iError, "00") pads to two digits, so 7 builds "<E07>", whose length is
                ' the offset 5 used next.
                iIndex = psHtmlToParse.IndexOf("<E" & Format(iError, "00") & ">")
                If iIndex = -1 Then Exit For
                strTmp = psHtmlToParse.Substring(iIndex + 5)
                iLargo = strTmp.IndexOf("</E" & Format(iError, "00") & ">")
                strResult &= strTmp.Substring(0, iLargo)
                strResult &= vbCrLf
            Next
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Returns what lies between the first &lt;errores&gt; and the next &lt;/errores&gt;, 9 being
    ''' the length of the opening tag, with any markup inside kept; a reply without the tag is
    ''' returned whole.
    ''' </summary>
    Public Function ParseErroresValidacionXML(ByVal psHtmlToParse As String) As String
        Dim iIndex As Integer
        Dim iLargo As Integer
        Dim strResult As String
        Dim strTmp As String

        strResult = ""

        'Obtener el contenido del resultado
        If psHtmlToParse.IndexOf("<errores>") = -1 Then

            strResult = psHtmlToParse

        Else
            iIndex = psHtmlToParse.IndexOf("<errores>")
            strTmp = psHtmlToParse.Substring(iIndex + 9)
            iLargo = strTmp.IndexOf("</errores>")
            strResult = strTmp.Substring(0, iLargo)

        End If

        Return strResult
    End Function

    ''' <summary>
    ''' A reply without &lt;E00&gt; gives "OK" followed by the values of CEL, FEC, HOR, REG and JUS
    ''' in that order, each after a "#", as in "OK#a#b#c#d#e". A reply with &lt;E00&gt; gives
    ''' "ERROR#" followed by the messages, one per line.
    ''' </summary>
    Public Function ParsePresentacionInformativas(ByVal psHtmlToParse As String) As String
        Dim iIndex As Integer
        Dim iLargo As Integer
        Dim strResult As String
        Dim strTmp As String

        strResult = ""

        'Obtener el contenido del resultado
        If psHtmlToParse.IndexOf("<E00>") = -1 Then

            'Crear Una tabla de campos a obtener
            Dim elementos As New ArrayList
            elementos.Add("CEL")
            elementos.Add("FEC")
            elementos.Add("HOR")
            elementos.Add("REG")
            elementos.Add("JUS")

            strResult = "OK"

            For Each valor As String In elementos
                ' Adding 5 skips a three-letter tag such as "<CEL>"; if the tag is absent, IndexOf
                ' returns -1 and the cut starts at position 4.
                iIndex = psHtmlToParse.IndexOf("<" & valor & ">") + 5
                strTmp = psHtmlToParse.Substring(iIndex)
                iLargo = strTmp.IndexOf("</" & valor & ">")
                strResult &= "#" & strTmp.Substring(0, iLargo)
            Next

        Else
            strResult = "ERROR#"
            ' Reads E00 to E99 in order and stops at the first tag not found, as
            ' ParseErroresValidacionGenerico does with its default limit.
            For iError As Integer = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(iError, "00") & ">") = -1 Then Exit For
                iIndex = psHtmlToParse.IndexOf("<E" & Format(iError, "00") & ">") + 5
                strTmp = psHtmlToParse.Substring(iIndex)
                iLargo = strTmp.IndexOf("</E" & Format(iError, "00") & ">")
                strResult &= strTmp.Substring(0, iLargo)
                strResult &= vbCrLf
            Next



        End If

        Return strResult
    End Function

    Public Function ParseErroresValidacion200_2013(ByVal psHtmlToParse As String) As String
        Dim iIndex As Integer
        Dim iLargo As Integer
        Dim strResult As String
        Dim strTmp As String

        strResult = ""

        ' The search string includes a CRLF and three tabs, so it matches only when the reply has
        ' exactly that layout around the heading.
        iIndex = psHtmlToParse.IndexOf("<div class=""AEAT_bloque_errores overflow_visible"">" & vbCrLf & _
            vbTab & vbTab & vbTab & "<h2>Incidencias detectadas:</h2>")
        ' 87 is the length of the searched string, so the cut begins right after the heading and
        ' runs to the next </div>.
        strTmp = psHtmlToParse.Substring(iIndex + 87)
        iLargo = strTmp.IndexOf("</div>")
        strResult &= strTmp.Substring(0, iLargo)
        ' Turns paragraphs into lines: "<p>A</p><p>B</p>" becomes "A", CRLF, "B", CRLF, and tabs
        ' are then dropped.
        strResult = strResult.Replace("<p>", "")
        strResult = strResult.Replace("</p>", vbCrLf)
        strResult = strResult.Replace(vbTab, "")

        Return strResult
    End Function

    Public Sub GuardaFicheroDFP(ByVal psContenido As String, ByVal psDirectorio As String, ByVal psNIF As String)
        Dim strFicheroDFP As String
        Dim objStreamWriter As StreamWriter

        strFicheroDFP = psDirectorio & "\" & psNIF & ".dfp"
        ' Written to directory\NIF.dfp as ISO-8859-15 instead of StreamWriter's default UTF-8;
        ' WriteLine adds a trailing CRLF.
        objStreamWriter = New StreamWriter(strFicheroDFP, False, System.Text.Encoding.GetEncoding("iso-8859-15"))
        objStreamWriter.AutoFlush = True
        objStreamWriter.WriteLine(psContenido)
        objStreamWriter.Close()
    End Sub
    Public Sub GuardaFicheroPDF(ByVal psContenido() As Byte, ByVal psDirectorio As String, ByVal psFichero As String)
        Dim strFicheroPDF As String

        strFicheroPDF = psDirectorio & "\" & psFichero & ".pdf"
        ' WriteAllBytes creates or overwrites directory\name.pdf with the bytes as given.
        System.IO.File.WriteAllBytes(strFicheroPDF, psContenido)
    End Sub

    Public Sub GuardaFicheroError(ByVal psContenido As String, ByVal psDirectorio As String, ByVal psFichero As String)
        Dim strFicheroError As String
        Dim objStreamWriter As StreamWriter

        strFicheroError = psDirectorio & "\" & psFichero & ".txt"
        ' Uses StreamWriter's default UTF-8 encoding, and WriteLine appends a CRLF after the
        ' content.
        objStreamWriter = New StreamWriter(strFicheroError, False)
        objStreamWriter.AutoFlush = True
        objStreamWriter.WriteLine(psContenido)
        objStreamWriter.Close()
    End Sub
    Public Sub GuardaFicheroOK(ByVal psContenido As String, ByVal psDirectorio As String, ByVal psFichero As String)
        Dim strFicheroOK As String
        Dim objStreamWriter As StreamWriter

        strFicheroOK = psDirectorio & "\" & psFichero & ".out"
        objStreamWriter = New StreamWriter(strFicheroOK, False)
        objStreamWriter.AutoFlush = True
        ' Write, not WriteLine, so the .out file holds the content exactly, with no newline added.
        objStreamWriter.Write(psContenido)
        objStreamWriter.Close()
    End Sub
    ''' <summary>
    ''' Takes a full path from the caller and overwrites that file with the content, adding nothing.
    ''' </summary>
    Public Sub GuardarFicheroTemporal(ByVal psContenido As String, ByVal psFichero As String)
        Dim objStreamWriter As StreamWriter

        objStreamWriter = New StreamWriter(psFichero, False)
        objStreamWriter.AutoFlush = True
        objStreamWriter.Write(psContenido)
        objStreamWriter.Close()
    End Sub

    ''' <summary>
    ''' Finds a certificate in the current user's personal store whose subject name contains the
    ''' given NIF and returns its organisation name.
    ''' </summary>
    Public Function ObtenerNombreCertificado(ByVal psNIFAsesor As String) As String
        Dim iPos As Integer
        Dim iFin As Integer
        Dim objStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Dim objCertificatesCollection As X509Certificate2Collection
        objStore.Open(OpenFlags.ReadOnly)
        Dim objCertificate As New X509Certificate2
        ' The last argument True limits the search to certificates that pass validation, so an
        ' expired one is not returned.
        objCertificatesCollection = objStore.Certificates.Find( _
            X509FindType.FindBySubjectName, psNIFAsesor, True)
        ' With no match the code logs and calls Environment.Exit(-2), which ends the process, so
        ' the lines after it run only when a match exists; the first match is used.
        If objCertificatesCollection.Count = 0 Then
            EscribirLog("ERROR: No se ha encontrado ningún certificado válido para CIF " & psNIFAsesor)
            Environment.Exit(-2)
        End If
        EscribirLog("Certificado encontrado: " & objCertificatesCollection.Item(0).Subject)
        objCertificate = objCertificatesCollection.Item(0)
        ' Returns the O= value up to the next comma or the end. For example, "CN=X, O=EMPRESA, C=ES"
        ' gives "EMPRESA". A subject without O=, as on a personal certificate, gives its CN.
        If objCertificate.Subject.IndexOf("O=") = -1 Then Return objCertificate.GetNameInfo(X509NameType.SimpleName, False)
        iPos = objCertificate.Subject.IndexOf("O=") + 2
        iFin = objCertificate.Subject.IndexOf(",", iPos)
        If iFin = -1 Then iFin = objCertificate.Subject.Length
        Return objCertificate.Subject.Substring(iPos, iFin - iPos)

    End Function

End Module
