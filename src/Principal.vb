''' <summary>
''' Command-line entry point that picks one validation, presentation, tax-data or batch operation
''' from the first argument. It passes the remaining arguments to that operation, converted as each
''' callee needs. Main rejects a run with no arguments and creates the log. For each action it
''' checks only that the argument count does not exceed a maximum before indexing, so missing
''' arguments surface as index exceptions. The exit code is the result: 0 when the chosen call
''' returns, and -1 for start-up failures, unrecognised actions or logged exceptions. Presentations
''' started here pass an empty certificate serial, while PreLotes passes the batch presenter's
''' serial.
''' </summary>
Module Principal

    ''' <summary>
    ''' Windows Forms modal dialogs, such as the confirmation PreLotes shows, need the
    ''' single-threaded apartment.
    ''' </summary>
    <STAThread()>
    Sub Main()
        Dim laArgumentos() As String

        ' Element 0 is the executable path, so the action is element 1 and its parameters start at
        ' element 2.
        laArgumentos = Environment.GetCommandLineArgs()  ' Recuperamos todos los argumentos almacenados en laArgumentos.

        ' A length of 1 means only the executable path was given. This check runs before CrearLog.
        If laArgumentos.GetLength(0) = 1 Then
            EscribirLog("Arranque fallido. Faltan parámetros")
            Environment.Exit(-1)
        End If

        CrearLog()

        ' Only the action name is upper-cased, so vnif and VNIF match alike; parameters pass
        ' through unchanged.
        Select Case laArgumentos(1).ToUpper()

            Case "VNIF" ' Verificación de NIFS contra SOIVEXGC
                ' VNIF has no count check, and any arguments after element 2 are ignored.
                VerificaNIF.Verificar(laArgumentos(2))

            Case "DFREF" ' Llamada al servicio DatosFiscalesByReferencia.
                ' A limit of 8 allows the executable, the action and six parameters. The 2016
                ' branch reads elements 2 to 7; the older branch reads only elements 2 to 6.
                If laArgumentos.GetLength(0) > 8 Then
                    EscribirLog("DFRef - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If

                'Para los datos fiscales hay que capturar los parametros distintos de canal y normativos ya que son los mismos en los dos años
                Select Case laArgumentos(2)
                    ' This compares strings, not numbers. "2017" and "2016" take this branch and
                    ' "2015" takes Case Else, but "999" also takes this branch because the
                    ' character 9 sorts after 2.
                    Case Is >= "2016"
                        DatosFiscales.ObtenerDatosFiscalesByRef2016(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), laArgumentos(6), laArgumentos(7))
                    Case Else
                        DatosFiscales.ObtenerDatosFiscalesByRef(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), laArgumentos(6))
                End Select

            Case "DFCERT" 'Llamada al servicio DatosFiscalesByCertificado.
                ' A limit of 7 leaves five parameters, elements 2 to 6, the first converted with
                ' CInt.
                If laArgumentos.GetLength(0) > 7 Then
                    EscribirLog("DFCert - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                DatosFiscales.ObtenerDatosFiscalesByCert(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), laArgumentos(6))

            Case "DFPIN" 'Llamada al servicio DatosFiscalesByClavePIN.
                If laArgumentos.GetLength(0) > 8 Then
                    EscribirLog("DFPIN - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                DatosFiscales.ObtenerDatosFiscalesByClavePIN(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), laArgumentos(6), laArgumentos(7))

            Case "DFSOC" 'Llamada al servicio DatosFiscalesSociedades.
                ' A limit of 6 leaves four parameters, elements 2 to 5.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("DFSOC - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                DatosFiscaleSociedades.ObtenerDatosFiscales(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5))

            Case "VALINF" 'Validar Informativa
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("ValInf - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                ' Each numeric parameter goes through CInt, so non-numeric text throws
                ' InvalidCastException on the call line itself, before the callee runs.
                Informativas.Validar(CInt(laArgumentos(2)), laArgumentos(3), CInt(laArgumentos(4)))

            Case "IMPINF" 'Imprimir Informativa
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("ImpInf - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Informativas.Imprimir(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), CInt(laArgumentos(5)))

            Case "PREINF" 'Presentar Informativa
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PREINF - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Informativas.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "PRETGVI" 'Presentar TGVI
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRETGVI - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Informativas.PresentarTGVI(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "VAL714" '(1.0.2) Validación Modelo 714 - Donativos a la Iglesia
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("Val714 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                ' Boolean.Parse accepts True or False in any letter case, with surrounding spaces.
                ' It throws FormatException for anything else, such as 1 or yes.
                Modelo714.Validar(CInt(laArgumentos(2)), laArgumentos(3), Boolean.Parse(laArgumentos(4)))

            Case "PRE714" '(1.0.2) Presentación Modelo 714 - Donativos a la Iglesia
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("PRE714 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo714.Presentar(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), "")


            Case "VAL100" ' (1.0.8) Creación validación del Modelo 100.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("Val100 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                ' VAL100 and PRE100 catch their own exceptions, log them and set the exit code
                ' here. A failure therefore ends with -1 before the final exit of 0 below.
                Try
                    Modelo100.Validar(CInt(laArgumentos(2)), laArgumentos(3), Boolean.Parse(laArgumentos(4)), laArgumentos(5))
                    Environment.Exit(0)
                Catch ex As Exception
                    EscribirLog(ex.ToString())
                    Environment.Exit(-1)
                End Try
            Case "PRE100" ' (1.0.8) Creación presentación del Modelo 100.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("PRE100 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Try
                    Modelo100.Presentar(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5))
                    Environment.Exit(0)
                Catch ex As Exception
                    EscribirLog(ex.ToString())
                    Environment.Exit(-1)
                End Try

            Case "VAL111" ' (1.0.2) validación Modelo 111 (PROVISIONAL)
                ' A maximum of 4 elements means the executable, the action and two parameters,
                ' read as elements 2 and 3.
                If laArgumentos.GetLength(0) > 4 Then
                    EscribirLog("Val111 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo111.Validar(CInt(laArgumentos(2)), laArgumentos(3))

            Case "PRE111" ' (1.0.2) Presentación Modelo 111
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE111 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo111.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "VAL115" '(1.0.2) Validación Modelo 115 - Retenciones Alquileres Urbana.
                If laArgumentos.GetLength(0) > 4 Then
                    EscribirLog("Val115 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo115.Validar(CInt(laArgumentos(2)), laArgumentos(3))

            Case "PRE115" '(1.0.2) Presentación Modelo 115 - Retenciones Alquileres Urbana.
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE115 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo115.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "VAL123" ' (1.0.?) Validación Modelo 123 - Rendimiento del capital mobiliario procedente de cuentas y depósitos.
                If laArgumentos.GetLength(0) > 4 Then
                    EscribirLog("Val123 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo123.Validar(CInt(laArgumentos(2)), laArgumentos(3))

            Case "PRE123" ' (1.0.?) Presentación Modelo 123 - Rendimiento del capital mobiliario procedente de cuentas y depósitos.
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE123 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo123.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "VAL130" '(1.0.3).
                ' Here the count check sits inside the Try. Environment.Exit ends the process
                ' directly rather than by throwing, so the Catch does not replace the -1 from the
                ' check.
                Try
                    If laArgumentos.GetLength(0) > 4 Then
                        EscribirLog("Val130 - Arranque fallido. Demasiados parámetros")
                        Environment.Exit(-1)
                    End If
                    Modelo130.Validar(CInt(laArgumentos(2)), laArgumentos(3))
                    Environment.Exit(0)
                Catch ex As Exception
                    EscribirLog(ex.ToString())
                    Environment.Exit(-1)
                End Try
            Case "PRE130" '(1.0.3).
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE130 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo130.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "VAL131" '(1.0.3). Validación modelo 131
                Try
                    If laArgumentos.GetLength(0) > 4 Then
                        EscribirLog("Val131 - Arranque fallido. Demasiados parámetros")
                        Environment.Exit(-1)
                    End If
                    Modelo131.Validar(CInt(laArgumentos(2)), laArgumentos(3))
                    Environment.Exit(0)
                Catch ex As Exception
                    EscribirLog(ex.ToString())
                    Environment.Exit(-1)
                End Try
            Case "PRE131" '(1.0.3). Presentación modelo 131
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE131 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo131.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "VAL200" '(1.0.2) Validación Modelo 200 - Impuesto sobre Sociedades.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("Val200 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                ' The log line parses element 4 with Boolean.Parse before Validar runs. An invalid
                ' flag therefore throws here, and nothing is validated.
                EscribirLog(laArgumentos(1) & " " & laArgumentos(2) & " " & laArgumentos(3) & " " & CStr(Boolean.Parse(laArgumentos(4))) & " " & laArgumentos(5))
                Modelo200.Validar(CInt(laArgumentos(2)), laArgumentos(3), Boolean.Parse(laArgumentos(4)), laArgumentos(5))

            Case "PRE200" '(1.0.2) Presentación Modelo 200 - Impuesto sobre Sociedades.
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE200 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo200.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "VAL303" '(1.0.3) Validación del modelo 303
                If laArgumentos.GetLength(0) > 4 Then
                    EscribirLog("Val303 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo303.Validar(CInt(laArgumentos(2)), laArgumentos(3))

            Case "PRE303" '(1.0.3) Presentación del modelo 303.
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE303 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo303.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "PRE308" '(1.0.3) Presentación del modelo 308.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("PRE308 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                ' For 308, 309, 216 and 353 the first parameter goes through CShort. It throws
                ' OverflowException outside -32768 to 32767, as well as rejecting non-numeric
                ' text.
                Modelo308.Presentar(CShort(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), "")

            Case "PRE309" '(1.0.3) Presentación del modelo 309.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("PRE309 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo309.Presentar(CShort(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), "")

            Case "PRE216" '(1.0.3) Presentación del modelo 216.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("PRE216 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo216.Presentar(CShort(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), "")

            Case "PRE322" '(1.0.11) Presentación del modelo 322.
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE322 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo322.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "PRE353" '(1.0.3) Presentación del modelo 353.
                If laArgumentos.GetLength(0) > 6 Then
                    EscribirLog("PRE353 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo353.Presentar(CShort(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), "")

            Case "VAL390" 'Validación del modelo 390.
                If laArgumentos.GetLength(0) > 4 Then
                    EscribirLog("Val390 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo390.Validar(CInt(laArgumentos(2)), laArgumentos(3))

            Case "PRE390" '(1.0.5) presentacion del modelo 390.
                If laArgumentos.GetLength(0) > 5 Then
                    EscribirLog("PRE390 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                Modelo390.Presentar(laArgumentos(2), laArgumentos(3), laArgumentos(4), "")

            Case "PRELOTES"
                ' Element 2 is the batch file path, and element 3 is the server name that PreLotes
                ' compares with TEST.
                If laArgumentos.GetLength(0) > 4 Then
                    EscribirLog("PRELOTES - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                ' PreLotes.Procesar ends the process itself on cancel or error, with -3 or -1.
                ' Control returns here, and reaches the exit 0 below, only after a full batch.
                PreLotes.Procesar(laArgumentos(2), laArgumentos(3))

            Case "RATDOM"             '(1.0.5) Ratificar domicilio
                ' A limit of 8 gives six parameters, elements 2 to 7, with the last parsed as a
                ' Boolean.
                If laArgumentos.GetLength(0) > 8 Then
                    EscribirLog("RATDOM - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-1)
                End If
                ' An exception is logged and ends the run with -1.
                Try
                    Modelo100.RatificacionDomicilio(CInt(laArgumentos(2)), laArgumentos(3), laArgumentos(4), laArgumentos(5), laArgumentos(6), Boolean.Parse(laArgumentos(7)))
                Catch ex As Exception
                    EscribirLog(ex.ToString())
                    Environment.Exit(-1)
                End Try

            Case Else
                ' Reached only by action names outside these Cases. The comparison uses the
                ' upper-cased text, so a difference in letter case alone never lands here.
                EscribirLog("No se especificó ninguna acción reconocida")
                Environment.Exit(-1)

        End Select

        ' Reached whenever the chosen call returns without the process having exited. Exit code 0
        ' reports only that the call returned.
        Environment.Exit(0)

    End Sub

End Module
