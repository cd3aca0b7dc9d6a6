' Files a batch of tax returns listed in a text file, all under one presenter's certificate.
' Procesar reads the presenter NIF from the first line and asks for confirmation in a dialog. It
' then looks up that presenter's certificate serial once. Each remaining line is split on
' semicolons, and its first field picks the Presentar method that receives the other fields.
' Cancelling ends the process with -3, and any exception is logged and ends it with -1.
Imports System.IO

Module PreLotes
    ''' <summary>
    ''' Filled once per batch from the certificate found for the first-line NIF. Every Presentar
    ''' call receives it as its last argument, so all records in the file use that one certificate.
    ''' </summary>
    Private msNSerieCertPresentador As String = Nothing   'NSerie Certificado Representante.

    Sub Procesar(ByVal psFichero As String, ByVal psServidores As String)
        Dim sr As StreamReader
        Dim lsPresentador As String
        Dim frmConfirmPresentacionLotes As ConfirmPresentacionLotes
        Dim swc As SecureWebClient

        Try
            ' The True argument lets the reader take the encoding from a byte order mark when the
            ' file has one.
            sr = New StreamReader(psFichero, True)
            lsPresentador = sr.ReadLine()
            frmConfirmPresentacionLotes = New ConfirmPresentacionLotes
            ' Only the exact, case-sensitive value TEST marks the dialog as preproduction; any
            ' other server string leaves it False.
            frmConfirmPresentacionLotes.Preproduccion = (psServidores = "TEST")
            frmConfirmPresentacionLotes.PresentadorNIF = lsPresentador

            If frmConfirmPresentacionLotes.ShowDialog() = DialogResult.OK Then
                ' Set only after the user accepts the dialog, and before any record is filed.
                Funciones.gbSaltarConfirmPresentacion = True

                ' Recuperamos el certificado del presentador del sistema.
                swc = New SecureWebClient
                msNSerieCertPresentador = swc.ObtenerCertificado(lsPresentador).GetSerialNumberString

                Dim cadena As String = ""
                Dim partes() As String
                ' The test is at the bottom, so the body runs once even when nothing follows the
                ' presenter line. In that case ReadLine gives Nothing, Split throws, and the Catch
                ' ends the run with -1.
                Do
                    cadena = sr.ReadLine
                    partes = cadena.Split(";"c)
                    ' A first field that matches no Case is skipped without logging. Example:
                    ' PRE216;5;a;b;c converts 5 with CShort and passes a, b, c. A line with fewer
                    ' fields than its Case reads throws IndexOutOfRangeException, which stops the
                    ' whole batch with -1.
                    Select Case partes(0)
                        Case "PRE111"
                            Modelo111.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE115"
                            Modelo115.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE123"
                            Modelo123.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE130"
                            Modelo130.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE131"
                            Modelo131.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE200"
                            Modelo200.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE216"
                            Modelo216.Presentar(CShort(partes(1)), partes(2), partes(3), partes(4), msNSerieCertPresentador)
                        Case "PRE303"
                            Modelo303.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE308"
                            Modelo308.Presentar(CShort(partes(1)), partes(2), partes(3), partes(4), msNSerieCertPresentador)
                        Case "PRE309"
                            Modelo309.Presentar(CShort(partes(1)), partes(2), partes(3), partes(4), msNSerieCertPresentador)
                        Case "PRE322"
                            Modelo322.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE353"
                            Modelo353.Presentar(CShort(partes(1)), partes(2), partes(3), partes(4), msNSerieCertPresentador)
                        Case "PRE390"
                            Modelo390.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRE714"
                            Modelo714.Presentar(CInt(partes(1)), partes(2), partes(3), partes(4), msNSerieCertPresentador)
                        Case "PREINF"
                            Informativas.Presentar(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                        Case "PRETGVI"
                            Informativas.PresentarTGVI(partes(1), partes(2), partes(3), msNSerieCertPresentador)
                    End Select
                Loop Until sr.EndOfStream
                sr.Close()
            Else
                EscribirLog("ERROR: Se canceló la confirmación de presentación masiva inicial")
                Environment.Exit(-3)
            End If
        Catch ex As Exception
            ' Error no manejado pero potencialmente controlable.
            EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try
    End Sub

End Module
