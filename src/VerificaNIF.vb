' Reads an input file whose first line is either blank or a certificate serial number and whose
' other lines are "NIF|Nombre" pairs. It sends all pairs in one VNifV2 call, signed with the
' chosen client certificate, and writes the results beside the input with the extension "out". The
' output starts with the serial number of the certificate used, then has one
' "Nif|Nombre|Resultado" line per returned entry. Any exception is passed to EscribirLog and ends
' the process with exit code -1.
Imports System.IO
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Security.Cryptography.X509Certificates

Module VerificaNIF

    Public Sub Verificar(ByVal psFichero As String)

        Try

            ' Created only to reach its certificate lookup functions; it never sends a request.
            Dim oSecureWebClient As New SecureWebClient()

            Dim oVerNif As New wsVerificaNIF.VNifV2Service

            'Leemos el número de líneas
            Dim lNumLineas As Integer = File.ReadAllLines(psFichero).Length
            ' A VB array bound is the last index, so a five-line file gives oEntrada(3): four
            ' slots for the four data lines.
            Dim oEntrada(lNumLineas - 2) As wsVerificaNIF.VNifV2EntContribuyente ' Se le resta 2 debido a la cabecera y a la primera linea (SN)
            Dim lsSerialNumber As String = ""
            'Abrimos fichero
            Dim sr As StreamReader = New StreamReader(psFichero, System.Text.Encoding.Default)
            Dim sLinea As String = sr.ReadLine()

            'Miramos si es la cabecera
            If sLinea = "" Then
                '---------------------
                'Obtenemos el certificado
                '---------------------
                oVerNif.ClientCertificates.Add(oSecureWebClient.ObtenerCertificado())
            Else
                ' A serial number selects the certificate without a dialog. Blank selects through
                ' a dialog over the whole store.
                oVerNif.ClientCertificates.Add(oSecureWebClient.ObtenerCertificadoBySN(sLinea))
            End If

            ' Written as the first output line, in the same form as a serial line in the input.
            lsSerialNumber = oVerNif.ClientCertificates(0).GetSerialNumberString()

            Dim liContador As Integer = 0
            While sr.Peek() > -1
                sLinea = sr.ReadLine()
                Dim oDato As New wsVerificaNIF.VNifV2EntContribuyente()
                ' A data line without "|" makes index 1 fail; the outer Catch then logs the error
                ' and exits.
                oDato.Nif = sLinea.Split("|")(0)
                oDato.Nombre = sLinea.Split("|")(1)
                oEntrada.SetValue(oDato, liContador)
                liContador = liContador + 1
            End While
            sr.Close()


            Dim oSalidas() As wsVerificaNIF.VNifV2SalContribuyente = oVerNif.VNifV2(oEntrada)

            'Abrimos fichero salida
            Dim sw As StreamWriter
            ' "datos.txt" becomes "datos.out", and an existing output file is overwritten.
            sw = New StreamWriter(Path.ChangeExtension(psFichero, "out"), False, System.Text.Encoding.Default)
            sw.AutoFlush = True

            'Se escribe la cabecera
            sw.WriteLine(lsSerialNumber)

            For Each oDatoSalida As wsVerificaNIF.VNifV2SalContribuyente In oSalidas
                sw.WriteLine(oDatoSalida.Nif & "|" & oDatoSalida.Nombre & "|" & oDatoSalida.Resultado)
            Next

            sw.Close()
        Catch ex As Exception
            EscribirLog(ex.Message)
            Environment.Exit(-1)
        End Try

    End Sub

End Module
