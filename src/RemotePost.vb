' Builds a form-encoded request body from name/value pairs gathered on the instance, sends it, and
' keeps the decoded reply in fields that callers read through the read-only properties. Callers
' set Url and add parameters (and cookies, for Post) before calling one posting method; each
' method creates its own WebClient or SecureWebClient, sends one request, decodes the reply and
' disposes the client. The reply fields persist between calls, and each method writes only some of
' them, so fields a call does not set keep what an earlier call left. SecureWebClient adds a
' client certificate from the current user's personal store to each request it creates. It picks
' the certificate by serial number when one is set, and otherwise by a subject-name search that
' may show a selection dialog or end the process.
Imports System.Web.HttpUtility
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Net
Imports System.Security.Permissions
Imports System.Collections.Specialized
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Clase para poder hacer peticiones post
''' </summary>
''' <remarks>
''' </remarks>
Public Class RemotePost

    'private instance variables:
    Private Inputs As New System.Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' Read only by Post, which sends all pairs in one Cookie header; the other posting methods
    ''' never attach them.
    ''' </summary>
    Private Cookies As New System.Collections.Specialized.NameValueCollection

    'public attributes:
    Public Url As String = ""
    ''' <summary>
    ''' Only PostWithCertDF sends this verb; the other methods pass "POST" literally, except
    ''' PostWithCert_DownloadPDF, which downloads with GET.
    ''' </summary>
    Public Method As String = "POST"
    Public FormName As String = "form1"

    '7/06/2007
    Private moRespuestaPostByte() As Byte
    ''' <summary>
    ''' Decoded text of the last reply. When the status is not a success, PostDFAuthServicios
    ''' replaces it with the error's codigo and descripcion joined by " - ". The PDF branches of
    ''' Post and PostWithCert leave it untouched.
    ''' </summary>
    Private msRespuestaPostString As String
    ''' <summary>
    ''' Holds PDF, HTML, TXT, JSON, OK, ERROR or an empty string, depending on which method ran and
    ''' which branch matched. Post is the only method that clears it before sending.
    ''' </summary>
    Private msTipoDevuelto As String
    '6-07-2018
    Private msCookie1 As String
    '10-07-2018
    Private msCookie2 As String

    '7/06/2007
    Public ReadOnly Property RespuestaPostByte() As Byte()
        Get
            ' Filled only by the PDF branches of Post and PostWithCert and by
            ' PostWithCert_DownloadPDF; it stays Nothing until one of them runs.
            Return moRespuestaPostByte
        End Get
    End Property
    '7/06/2007
    Public ReadOnly Property RespuestaPostString() As String
        Get
            Return msRespuestaPostString
        End Get
    End Property

    '14/06/2007
    Public ReadOnly Property TipoDevuelto() As String
        Get
            Return msTipoDevuelto
        End Get
    End Property

    Public ReadOnly Property Cookie1() As String
        Get
            ' Set, together with Cookie2, only by PostDFAuthServicios on a success status, from
            ' the value parts of the reply's Set-Cookie header.
            Return msCookie1
        End Get
    End Property

    Public ReadOnly Property Cookie2() As String
        Get
            Return msCookie2
        End Get
    End Property

    '----------------
    Public Sub AddParam(ByVal name As String, ByVal value As String)
        ' The value is sent exactly as given, so it must already be URL-encoded.
        ' NameValueCollection keeps one entry per name: adding "a" with "1" and then with "2"
        ' makes Inputs(i) return "1,2", and the body carries "a=1,2".
        Inputs.Add(name, value)
    End Sub

    '7/06/2007
    Public Sub AddParamEncoded(ByVal theParamName As String, ByVal theParamValue As String)
        ' Encodes with ISO-8859-15, the same charset the body bytes use later. A space becomes "+"
        ' and a letter such as "ñ" becomes its single-byte escape "%f1", so the stored value is
        ' plain ASCII.
        Inputs.Add(theParamName, UrlEncode(theParamValue, System.Text.Encoding.GetEncoding("iso-8859-15")))
    End Sub
    '-----------------

    '7/07/2018
    Public Sub AddCookie(ByVal name As String, ByVal value As String)
        ' A repeated name follows the same rule as Inputs: its values are joined with commas into
        ' one cookie value.
        Cookies.Add(name, value)
    End Sub

    '2/07/2018
    Public Sub Post()

        Dim WebClient As New System.Net.WebClient

        WebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"

        ' Joins the pairs in insertion order with no encoding of its own. For example, a=1 then
        ' b=x gives "a=1&b=x"; with no parameters the body is empty. The same loop is repeated in
        ' each posting method except PostWithCertDF.
        Dim auxBuffer As New StringBuilder("")
        For i As Integer = 0 To Inputs.Count - 1
            auxBuffer.Append(Inputs.Keys(i))
            auxBuffer.Append("=")
            auxBuffer.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                auxBuffer.Append("&")
            End If
        Next


        ' Characters outside ISO-8859-15 cannot be represented in these bytes, which is why values
        ' should pass through AddParamEncoded first.
        Dim B() As Byte = System.Text.Encoding.GetEncoding("iso-8859-15").GetBytes(auxBuffer.ToString)

        '6-07-2018
        If ((Cookies.HasKeys)) Then
            'Hay Cookies que añadir
            For i As Integer = 0 To Cookies.Count - 1
                ' All the stored names go in one Cookie header, as name=value pairs joined by "; ".
                WebClient.Headers("Cookie") &= If(i = 0, "", "; ") & Cookies.Keys(i) & "=" & Cookies(i)
            Next
        End If

        ' UploadData throws a WebException for an error status or a failed connection. The
        ' exception reaches the caller before any reply field is changed.
        Dim EF() As Byte = WebClient.UploadData(Url, "POST", B)
        'se obtiene el tipo de contenido que devuelve
        Dim ct As String
        ' The Content-Type is compared as an exact string, so only the spellings listed below are
        ' recognised. Any other type leaves TipoDevuelto empty.
        ct = WebClient.ResponseHeaders("Content-Type")
        msTipoDevuelto = ""

        'TIPO PDF
        If (ct = "application/pdf") Then
            ' The PDF is kept only as raw bytes; RespuestaPostString keeps its previous value.
            moRespuestaPostByte = EF
            msTipoDevuelto = "PDF"
            'TIPO HTML
        ElseIf (ct = "text/html; charset=iso-8859-15" OrElse
                ct = "text/html; charset=ISO-8859-1" OrElse
                ct = "text/html;charset=ISO-8859-1" OrElse
                ct = "text/html; charset=ISO-8859-15") Then
            ' Replies labelled ISO-8859-1 are also decoded as ISO-8859-15; the two charsets differ
            ' only in a few symbol positions.
            msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
            msTipoDevuelto = "HTML"

        ElseIf ct = "text/html" Then
            ' A bare text/html type with no charset gets the same ISO-8859-15 decoding and the
            ' same HTML label.
            msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
            msTipoDevuelto = "HTML"

            'TIPO TXT
        ElseIf (ct = "text/plain;charset=ISO-8859-1" OrElse ct = "text/plain; charset=ISO-8859-1" OrElse ct = "text/plain; charset=ISO-8859-15") Then
            ' Plain-text replies are decoded the same way and labelled TXT.
            msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
            msTipoDevuelto = "TXT"
        End If

        WebClient.Dispose()
    End Sub

    ''' <summary>
    ''' psTipo "REF" reads the status from a refrenta root element, and "PIN" reads it from a p24h
    ''' root. Any other psTipo leaves the status empty, so the method sets ERROR and keeps the raw
    ''' decoded reply as the string.
    ''' </summary>
    Public Sub PostDFAuthServicios(ByVal psTipo As String)
        Dim WebClient As New System.Net.WebClient

        WebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"

        Dim auxBuffer As New StringBuilder("")
        For i As Integer = 0 To Inputs.Count - 1
            auxBuffer.Append(Inputs.Keys(i))
            auxBuffer.Append("=")
            auxBuffer.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                auxBuffer.Append("&")
            End If
        Next

        Dim B() As Byte = System.Text.Encoding.GetEncoding("iso-8859-15").GetBytes(auxBuffer.ToString)

        ' Unlike Post, this method never adds the Cookies collection to the request.
        Dim EF() As Byte = WebClient.UploadData(Url, "POST", B)
        'se obtiene el tipo de contenido que devuelve
        Dim ct As String
        ct = WebClient.ResponseHeaders("Content-Type")

        ' A UTF-8 reply is decoded as UTF-8; the listed types and any other as ISO-8859-15.
        If (ct = "text/xml;charset=ISO-8859-1") OrElse
           (ct = "text/xml; charset=iso-8859-15") OrElse
           (ct = "text/html") OrElse
           (ct = "text/html; charset=iso-8859-15") OrElse
           (ct = "text/xml; charset=ISO-8859-1") OrElse
           (ct = "text/xml; charset=UTF-8") Then
            msRespuestaPostString = If(ct = "text/xml; charset=UTF-8", System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding("iso-8859-15")).GetString(EF)
        Else
            msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
        End If

        Dim oDocXML As New XmlDocument
        Dim settings As New XmlReaderSettings
        settings.ProhibitDtd = False
        settings.XmlResolver = Nothing
        ' A reply that is not well-formed XML throws here and reaches the caller; the cookie and
        ' status fields are left unchanged.
        oDocXML.Load(XmlReader.Create(New StringReader(msRespuestaPostString), settings))

        Dim lsStatus As String = ""
        Select Case psTipo
            Case "REF"
                ' If the document root is not the expected element, Item(0) is Nothing and the
                ' next member access throws a NullReferenceException.
                lsStatus = oDocXML.DocumentElement.SelectNodes("/refrenta").Item(0).SelectSingleNode("status").InnerText
            Case "PIN"
                lsStatus = oDocXML.DocumentElement.SelectNodes("/p24h").Item(0).SelectSingleNode("status").InnerText
        End Select

        Select Case lsStatus
            Case "0", "00"

                ' WebClient joins several Set-Cookie headers with commas. Each piece is cut at its
                ' first ";" and then its first "=". For example, "A=x; path=/,B=y; path=/" gives
                ' Cookie1 "x" and Cookie2 "y" for PIN. REF skips the first piece and reads the
                ' second and third.
                Dim lsRespuestaCookie As String = WebClient.ResponseHeaders("Set-Cookie")
                Select Case psTipo
                    Case "REF"
                        msCookie1 = lsRespuestaCookie.Split(",")(1).Split(";")(0).Split("=")(1)
                        msCookie2 = lsRespuestaCookie.Split(",")(2).Split(";")(0).Split("=")(1)
                    Case "PIN"
                        msCookie1 = lsRespuestaCookie.Split(",")(0).Split(";")(0).Split("=")(1)
                        msCookie2 = lsRespuestaCookie.Split(",")(1).Split(";")(0).Split("=")(1)
                End Select

                msTipoDevuelto = "OK"

            Case Else
                msTipoDevuelto = "ERROR"
                Select Case psTipo
                    Case "REF"
                        ' Replaces the reply text with the error's codigo and descripcion joined
                        ' by " - ". A missing error node throws a NullReferenceException.
                        msRespuestaPostString = oDocXML.DocumentElement.SelectNodes("/refrenta").Item(0).SelectSingleNode("error").SelectSingleNode("codigo").InnerText _
                                        & " - " & oDocXML.DocumentElement.SelectNodes("/refrenta").Item(0).SelectSingleNode("error").SelectSingleNode("descripcion").InnerText
                    Case "PIN"
                        msRespuestaPostString = oDocXML.DocumentElement.SelectNodes("/p24h").Item(0).SelectSingleNode("error").SelectSingleNode("codigo").InnerText _
                                          & " - " & oDocXML.DocumentElement.SelectNodes("/p24h").Item(0).SelectSingleNode("error").SelectSingleNode("descripcion").InnerText
                End Select

        End Select

        WebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Post con certificado
    ''' </summary>
    ''' <param name="psNIFCIF"></param>
    ''' <remarks></remarks>
    Public Sub PostWithCert(ByVal psNIFCIF As String)

        ' Uses the system default proxy and the process's default credentials for both the server
        ' and the proxy. The same setup is repeated in every certificate-based method.
        Dim oSecureWebClient As New SecureWebClient()
        oSecureWebClient.Proxy = WebRequest.DefaultWebProxy
        oSecureWebClient.Credentials = CredentialCache.DefaultCredentials
        oSecureWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials

        ' The certificate itself is looked up only when the request is created inside UploadData,
        ' by a subject match on this value.
        oSecureWebClient.NIFCIF = psNIFCIF

        oSecureWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"

        Dim auxBuffer As New StringBuilder("")
        For i As Integer = 0 To Inputs.Count - 1
            auxBuffer.Append(Inputs.Keys(i))
            auxBuffer.Append("=")
            auxBuffer.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                auxBuffer.Append("&")
            End If
        Next


        Dim B() As Byte = System.Text.Encoding.GetEncoding("iso-8859-15").GetBytes(auxBuffer.ToString)
        Dim EF() As Byte = oSecureWebClient.UploadData(Url, "POST", B)
        'se obtiene el tipo de contenido que devuelve
        Dim ct As String
        ' Unlike Post, this method does not clear TipoDevuelto first, so an unrecognised type
        ' keeps the label from the previous call.
        ct = oSecureWebClient.ResponseHeaders("Content-Type")

        'TIPO PDF
        If (ct = "application/pdf") Then
            moRespuestaPostByte = EF
            msTipoDevuelto = "PDF"
            'TIPO HTML
        ElseIf (ct = "text/html; charset=iso-8859-15" OrElse
                ct = "text/html; charset=ISO-8859-1" OrElse
                ct = "text/html;charset=ISO-8859-1" OrElse
                ct = "text/html; charset=ISO-8859-15") Then
            msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
            msTipoDevuelto = "HTML"

        ElseIf ct = "text/html" Then
            msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
            msTipoDevuelto = "HTML"
        ElseIf (ct = "application/json; charset=ISO-8859-15") OrElse (ct = "application/json; charset=ISO-8859-1") Then
            msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
            msTipoDevuelto = "JSON"
        End If

        oSecureWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Sends the same body as PostWithCert but always decodes the reply as ISO-8859-15 text,
    ''' whatever its type. TipoDevuelto and RespuestaPostByte are not touched.
    ''' </summary>
    Public Sub PostWithCert_Informativas(ByVal psNIFCIF As String)

        Dim oSecureWebClient As New SecureWebClient()
        oSecureWebClient.Proxy = WebRequest.DefaultWebProxy
        oSecureWebClient.Credentials = CredentialCache.DefaultCredentials
        oSecureWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials

        oSecureWebClient.NIFCIF = psNIFCIF

        oSecureWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"

        Dim auxBuffer As New StringBuilder("")
        For i As Integer = 0 To Inputs.Count - 1
            auxBuffer.Append(Inputs.Keys(i))
            auxBuffer.Append("=")
            auxBuffer.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                auxBuffer.Append("&")
            End If
        Next

        Dim B() As Byte = System.Text.Encoding.GetEncoding("iso-8859-15").GetBytes(auxBuffer.ToString)
        Dim EF() As Byte = oSecureWebClient.UploadData(Url, "POST", B)
        msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
        oSecureWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' A non-empty psNumSerieCert takes priority, and the certificate is then found by serial
    ''' number with no dialog. An empty one falls back to the subject search on psNIFCIF.
    ''' </summary>
    Public Sub PostWithCert_Modelos(ByVal psNIFCIF As String, Optional ByVal psNumSerieCert As String = "")

        Dim oSecureWebClient As New SecureWebClient()
        oSecureWebClient.Proxy = WebRequest.DefaultWebProxy
        oSecureWebClient.Credentials = CredentialCache.DefaultCredentials
        oSecureWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        If psNumSerieCert <> "" Then
            oSecureWebClient.NumSerieCertificado = psNumSerieCert
        Else
            oSecureWebClient.NIFCIF = psNIFCIF
        End If

        oSecureWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"

        Dim auxBuffer As New StringBuilder("")
        For i As Integer = 0 To Inputs.Count - 1
            auxBuffer.Append(Inputs.Keys(i))
            auxBuffer.Append("=")
            auxBuffer.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                auxBuffer.Append("&")
            End If
        Next

        ' The complete body, including any encoded values, is passed to EscribirLog before
        ' sending.
        EscribirLog(auxBuffer.ToString)
        Dim B() As Byte = System.Text.Encoding.GetEncoding("iso-8859-15").GetBytes(auxBuffer.ToString)
        Dim EF() As Byte = oSecureWebClient.UploadData(Url, "POST", B)
        msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
        oSecureWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Same flow as PostWithCert_Modelos, except that the body is still name=value pairs joined by
    ''' "&amp;" but is declared as text/plain.
    ''' </summary>
    Public Sub PostWithCert_ModelosTGVI(ByVal psNIFCIF As String, Optional ByVal psNumSerieCert As String = "")

        Dim oSecureWebClient As New SecureWebClient()
        oSecureWebClient.Proxy = WebRequest.DefaultWebProxy
        oSecureWebClient.Credentials = CredentialCache.DefaultCredentials
        oSecureWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        If psNumSerieCert <> "" Then
            oSecureWebClient.NumSerieCertificado = psNumSerieCert
        Else
            oSecureWebClient.NIFCIF = psNIFCIF
        End If

        oSecureWebClient.Headers("Content-Type") = "text/plain"

        Dim auxBuffer As New StringBuilder("")
        For i As Integer = 0 To Inputs.Count - 1
            auxBuffer.Append(Inputs.Keys(i))
            auxBuffer.Append("=")
            auxBuffer.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                auxBuffer.Append("&")
            End If
        Next

        Dim B() As Byte = System.Text.Encoding.GetEncoding("iso-8859-15").GetBytes(auxBuffer.ToString)
        Dim EF() As Byte = oSecureWebClient.UploadData(Url, "POST", B)
        msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(EF)
        oSecureWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Issues a GET for Url with DownloadData, so Inputs and the Content-Type header play no part
    ''' in this method.
    ''' </summary>
    Public Sub PostWithCert_DownloadPDF(ByVal psNIFCIF As String, Optional ByVal psNumSerieCert As String = "")
        Dim oSecureWebClient As New SecureWebClient()
        oSecureWebClient.Proxy = WebRequest.DefaultWebProxy
        oSecureWebClient.Credentials = CredentialCache.DefaultCredentials
        oSecureWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        If psNumSerieCert <> "" Then
            oSecureWebClient.NumSerieCertificado = psNumSerieCert
        Else
            oSecureWebClient.NIFCIF = psNIFCIF
        End If

        Dim respuesta() As Byte = oSecureWebClient.DownloadData(Url)
        msRespuestaPostString = System.Text.Encoding.GetEncoding("iso-8859-15").GetString(respuesta)
        moRespuestaPostByte = respuesta
        ' The reply is labelled PDF without checking its Content-Type, and it is stored both as
        ' bytes and as ISO-8859-15 text.
        msTipoDevuelto = "PDF"

        oSecureWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Post con certificado Directa púb. - Servicios
    ''' </summary>
    ''' <param name="psNIFCIF"></param>
    ''' <remarks></remarks>
    Public Function PostWithCertDF(ByVal psNIFCIF As String) As String

        Dim oSecureWebClient As New SecureWebClient()
        oSecureWebClient.Proxy = WebRequest.DefaultWebProxy
        oSecureWebClient.Credentials = CredentialCache.DefaultCredentials
        oSecureWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials

        oSecureWebClient.NIFCIF = psNIFCIF

        oSecureWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        ' UploadValues URL-encodes every name and value itself, so a value added with
        ' AddParamEncoded has its "%" signs encoded again, e.g. "%f1" is sent as "%25f1". The
        ' reply is returned and not stored in any field.
        Dim bReply As Byte() = oSecureWebClient.UploadValues(Url, Method, Inputs)
        oSecureWebClient.Dispose()

        Return System.Text.Encoding.GetEncoding("iso-8859-15").GetString(bReply)
    End Function

End Class

''' <summary>
''' Clase que amplia las posibilidades de URLMON permitiendo
''' utilizar certificado para conexiones HTTPS
''' </summary>
''' <remarks></remarks>
Public Class SecureWebClient
    Inherits WebClient

#Region "Variables publicas"

    ''' <summary>
    ''' Used for the subject-name search only when NumSerieCertificado has not been given a
    ''' non-empty value.
    ''' </summary>
    Private msNIFCIF As String
    Public WriteOnly Property NIFCIF() As String
        Set(ByVal psNIFCIF As String)
            msNIFCIF = psNIFCIF
        End Set
    End Property

    ''' <summary>
    ''' Left as Nothing until it is set; in VB, Nothing &lt;&gt; "" is False, so an unset serial
    ''' falls back to the NIFCIF search.
    ''' </summary>
    Private msNumSerieCert As String
    Public WriteOnly Property NumSerieCertificado() As String
        Set(ByVal psNumSerieCert As String)
            msNumSerieCert = psNumSerieCert
        End Set
    End Property

#End Region

#Region "Override methods"

    ''' <summary>
    ''' Añadir el certificado a la petición web
    ''' </summary>
    ''' <param name="address"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
        ' Runs for each request this client creates, so the certificate lookup, and any dialog it
        ' shows, happens once per request. The result of the base call is converted implicitly to
        ' HttpWebRequest.
        Dim request As HttpWebRequest = MyBase.GetWebRequest(address)
        If msNumSerieCert <> "" Then
            request.ClientCertificates.Add(ObtenerCertificadoBySN(msNumSerieCert))
        Else
            request.ClientCertificates.Add(ObtenerCertificado(msNIFCIF))
        End If

        Return request
    End Function

#End Region

#Region "Funciones públicas"

    ''' <summary>
    ''' Obtiene el certificado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerCertificado() As X509Certificate
        ' Offers every certificate in the current user's personal store in a single-choice dialog,
        ' with no filtering.
        Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        Dim certificado As X509Certificate2 = New X509Certificate2
        Dim sTextoVentana As String = "Seleccione el certificado"
        Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(store.Certificates, _
                                                                                                "Seguridad de Windows", _
                                                                                                sTextoVentana, _
                                                                                                X509SelectionFlag.SingleSelection)
        If scollection.Count > 0 Then
            certificado = (scollection(0))
            EscribirLog("Certificado seleccionado: " & certificado.Subject)
        Else
            EscribirLog("Se canceló la selección de certificado.")
            ' Cancelling the dialog ends the whole process with exit code -2 instead of returning
            ' to the caller.
            Environment.Exit(-2)
        End If

        Return certificado
    End Function

    ''' <summary>
    ''' Obtiene el certificado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerCertificado(ByVal psNIFCIF As String) As X509Certificate

        ' Every certificate that matches is logged before any choice is made. No match ends the
        ' process with exit code -1.
        Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        Dim certificado As X509Certificate2 = New X509Certificate2
        ' FindBySubjectName matches any subject containing psNIFCIF. With validOnly True,
        ' certificates that fail chain validation are left out.
        Dim scollection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySubjectName, psNIFCIF, True)
        If scollection.Count = 0 Then
            EscribirLog("ERROR: No se ha encontrado ningún certificado válido para el NIF/CIF: " & _
                        psNIFCIF)
            Environment.Exit(-1)
        End If

        For Each oCertificado As X509Certificate2 In scollection
            EscribirLog("Certificado encontrado: " & _
                        oCertificado.Subject)
        Next

        ' The dialog is shown only when more than one certificate matches; a single match is used
        ' directly. Cancelling ends the process with exit code -2.
        If scollection.Count > 1 Then
            Dim sTextoVentana As String = "Se encontraron varios certificados para el NIF " & psNIFCIF & ". Seleccione el correspondiente a la persona física."
            scollection = X509Certificate2UI.SelectFromCollection(scollection, _
                                                                  "Seguridad de Windows", _
                                                                  sTextoVentana, _
                                                                  X509SelectionFlag.SingleSelection)
            If scollection.Count > 0 Then
                certificado = (scollection(0))
            Else
                EscribirLog("Se canceló la selección de certificado.")
                Environment.Exit(-2)
            End If
        Else
            certificado = (scollection(0))
        End If

        EscribirLog("Certificado seleccionado: " & _
                    certificado.Subject)

        Return certificado
    End Function

    ''' <summary>
    ''' Obtiene el certificado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerCertificadoBySN(ByVal psSerialNumber As String) As X509Certificate

        Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        Dim certificado As X509Certificate2 = New X509Certificate2
        ' Only certificates that pass validation are found. The first match is used without a
        ' prompt, and no match ends the process with exit code -2.
        Dim scollection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySerialNumber, psSerialNumber, True)
        If scollection.Count = 0 Then
            EscribirLog("ERROR: No se ha encontrado ningún certificado válido. Número de serie: " & _
                        psSerialNumber)
            Environment.Exit(-2)
        End If

        EscribirLog("Certificado encontrado: " & _
                    scollection(0).Subject)
        certificado = (scollection(0))

        Return certificado
    End Function

#End Region


End Class
