' Requests a company's fiscal data for a year through RemotePost and reports the outcome only as
' the process exit code. A reply holding the year's marker is saved as directory\NIF.dfp and exits
' with 0. Any other reply is saved as directory\NIF.txt and exits with -1, and an exception is
' logged through EscribirLog and also exits with -1.
Imports System.Web
Imports System.Web.HttpUtility


Module DatosFiscaleSociedades

    Public Sub ObtenerDatosFiscales(ByVal psAnoFiscal As Integer, ByVal psNIFCIFAsesor As String, ByVal psNIFCIF As String, ByVal psDirectorio As String)

        Dim strResult As String
        Dim objRemotePost As RemotePost = New RemotePost()
        strResult = ""

        ' Only fiscal year 2019 gets a URL. For any other year the request fails and no file is
        ' written.
        Try
            Select Case psAnoFiscal
                Case 2019
                    objRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/IIIC-DFIS/DesSocDF19Pei"
                    objRemotePost.Url &= "?nif=" & psNIFCIF
            End Select

            ' The company's NIF travels in the query string, and the NIF passed here is the
            ' adviser's in both branches.
            If psNIFCIFAsesor = psNIFCIF Then
                strResult = objRemotePost.PostWithCertDF(psNIFCIF)
            Else
                strResult = objRemotePost.PostWithCertDF(psNIFCIFAsesor)
            End If

            Select Case psAnoFiscal
                Case 2019
                    If strResult.IndexOf("0DFIS2019") <> -1 Then
                        'Salvar la informacion en el fichero DFP
                        GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If

            End Select
        Catch e As Exception
            EscribirLog(e.ToString())
            Environment.Exit(-1)
        End Try
    End Sub


End Module
