''' <summary>VAL and PRE of the self-assessment models against the stand-in agency.</summary>
Public Class Autoliquidaciones

    Private Function Parametros(d As String, ParamArray mas As String()) As String
        ' The parameter file holds the presenter, then the taxpayer's NIF and name, then each
        ' extra line. Passing "" adds an empty fourth line, while passing nothing leaves three
        ' lines.
        Return Escribir(d, "par.txt", {Presentador, "12345678Z", "GARCIA LOPEZ JUAN"}.Concat(mas).ToArray())
    End Function

    ''' <summary>Validates a good return of the model and year; the arguments follow the action.</summary>
    Private Sub Validar(modelo As String, ano As Integer, ParamArray mas As String())
        ' Autoliquidacion writes a two-line .dec whose opening and closing tags carry the model
        ' and year.
        Dim d = NuevaCarpeta()
        Dim f = Autoliquidacion(d, modelo, modelo, ano)
        Assert.Equal(0, Ejecutar(d, Nothing, {"VAL" & modelo, ano.ToString(), f}.Concat(mas).ToArray()))
        ' The size check counts the .dec without its CRLFs. For model 100 and 2024 the header is
        ' 40 characters and the closing tag 12, so the PDF must say "Declaracion de 52".
        AssertPdf(d, "VAL_" & modelo, "MODELO " & modelo, "Ejercicio: " & ano, "Declaracion de " & Leer(d, modelo & ".dec").Replace(vbCrLf, "").Length)
    End Sub

    ''' <summary>Files a good return on TEST, confirming the dialog; conAno puts the year before the files.</summary>
    Private Sub Presentar(modelo As String, ano As Integer, conAno As Boolean, ParamArray mas As String())
        Dim d = NuevaCarpeta()
        Dim f = Autoliquidacion(d, modelo, modelo, ano)
        Dim p = Parametros(d, mas)
        ' Firmar ticks "Conforme" and presses "Firmar y Enviar", so exit code 0 means the
        ' confirmation dialogue was accepted.
        Assert.Equal(0, Ejecutar(d, Firmar, If(conAno, {"PRE" & modelo, ano.ToString(), p, f, "TEST"}, {"PRE" & modelo, p, f, "TEST"})))
        ' The check needs both the receipt PDF and a .out whose CSV matches its CEL.
        AssertPresentada(d, modelo, modelo)
    End Sub

    <Fact> Sub VAL100()
        ' The two calls differ in year and in both trailing arguments, so each pair is tested with
        ' a year on its own side.
        Validar("100", 2014, "True", "TEST")
        Validar("100", 2024, "False", "REAL")
    End Sub

    <Fact> Sub PRE100()
        ' Extra lines NRC1, TIA, ENT and RTF follow the name in par.txt for 2018; 2024 gets only
        ' NRC1.
        Presentar("100", 2018, True, "NRC1", "TIA", "ENT", "RTF")
        Presentar("100", 2024, True, "NRC1")
    End Sub

    ''' <summary>A person files with a personal certificate, whose subject has no O=: the signer is its CN.</summary>
    <Fact> Sub PresentadorPersona()
        Dim d = NuevaCarpeta()
        ' Both the presenter line and the taxpayer line are the person's NIF, and the fourth line
        ' carries NRC1.
        Dim p = Escribir(d, "par.txt", "12345678Z", "12345678Z", "GARCIA LOPEZ JUAN", "NRC1")
        Assert.Equal(0, Ejecutar(d, Firmar, "PRE100", "2024", p, Autoliquidacion(d, "100", "100", 2024), "TEST"))
        AssertPdf(d, "PRE_100", "Firmante: 12345678Z GARCIA LOPEZ JUAN")
    End Sub

    <Fact> Sub VAL111()
        Validar("111", 2024)
    End Sub

    <Fact> Sub PRE111()
        ' Model 111 takes no year argument, and its par.txt ends with an empty fourth line.
        Presentar("111", 2024, False, "")
    End Sub

    <Fact> Sub VAL115()
        Validar("115", 2024)
    End Sub

    <Fact> Sub PRE115()
        Presentar("115", 2024, False, "")
    End Sub

    <Fact> Sub VAL123()
        Validar("123", 2024)
    End Sub

    <Fact> Sub PRE123()
        Presentar("123", 2024, False, "")
    End Sub

    <Fact> Sub VAL130()
        Validar("130", 2024)
    End Sub

    <Fact> Sub PRE130()
        Presentar("130", 2024, False, "")
    End Sub

    <Fact> Sub VAL131()
        Validar("131", 2024)
    End Sub

    <Fact> Sub PRE131()
        Presentar("131", 2024, False, "")
    End Sub

    <Fact> Sub VAL200()
        Validar("200", 2016, "True", "TEST")
        Validar("200", 2024, "False", "REAL")
    End Sub

    <Fact> Sub PRE200()
        Presentar("200", 2024, False, "")
    End Sub

    <Fact> Sub VAL303()
        Validar("303", 2024)
    End Sub

    <Fact> Sub PRE303()
        Presentar("303", 2024, False, "")
    End Sub

    <Fact> Sub PRE308()
        Presentar("308", 2019, True, "TIA", "NRC1", "ING")
        ' With no extras par.txt has three lines, so filing must work without a fourth.
        Presentar("308", 2024, True)
    End Sub

    <Fact> Sub PRE309()
        Presentar("309", 2019, True, "TIA", "NRC1", "ING")
        Presentar("309", 2024, True)
    End Sub

    <Fact> Sub PRE216()
        Presentar("216", 2019, True, "TIA", "NRC1", "ING")
        Presentar("216", 2024, True, "NRC1")
    End Sub

    <Fact> Sub PRE322()
        ' Model 322 is filed with no year argument and a three-line par.txt.
        Presentar("322", 2024, False)
    End Sub

    <Fact> Sub PRE353()
        Presentar("353", 2019, True, "TIA", "NRC1", "ING")
        Presentar("353", 2024, True, "NRC1")
    End Sub

    <Fact> Sub VAL390()
        Validar("390", 2024)
    End Sub

    <Fact> Sub PRE390()
        Presentar("390", 2024, False)
    End Sub

    <Fact> Sub VAL714()
        ' Only the third argument changes between the two runs.
        Validar("714", 2024, "True")
        Validar("714", 2024, "False")
    End Sub

    <Fact> Sub PRE714()
        Presentar("714", 2024, True, "")
    End Sub

    ' Error paths ----------------------------------------------------------------------------------

    <Fact> Sub ValidacionConErrores()
        Dim d = NuevaCarpeta()
        ' The file is named 115.dec, but its header says model 303 and year 2023, while the run
        ' asks for 2024.
        Dim f = Autoliquidacion(d, "115", "303", 2023)
        Assert.Equal(-1, Ejecutar(d, Nothing, "VAL115", "2024", f))
        Dim errores = Leer(d, "115.txt")
        ' Both mismatches are reported, model before year, each ending in CRLF, in <modelo>.txt
        ' named after the requested model.
        Assert.StartsWith("El modelo de la cabecera (303) no es el modelo 115" & vbCrLf & "El ejercicio de la cabecera (2023) no es el ejercicio 2024" & vbCrLf, errores)
        Assert.False(File.Exists(Path.Combine(d, "VAL_115.pdf")))
    End Sub

    ''' <summary>The agency answers with one error tag; each model's own parser reads it.</summary>
    <Fact> Sub PresentacionRechazada()
        For Each m In {"130", "100", "111", "309", "322", "353"}
            Dim d = NuevaCarpeta()
            Dim f = Escribir(d, m & ".dec", "DECLARACION SIN CABECERA")
            ' Models 111, 130 and 322 are filed without a year, as in Presentar with conAno False;
            ' Nothing marks the argument to drop.
            Dim ano = If(m = "111" OrElse m = "130" OrElse m = "322", Nothing, "2024")
            ' Removing Nothing keeps the argument positions right for both forms.
            Dim argumentos = {"PRE" & m, ano, Parametros(d, ""), f, "TEST"}.Where(Function(a) a IsNot Nothing).ToArray()
            Assert.Equal(-1, Ejecutar(d, Firmar, argumentos))
            Assert.StartsWith("La declaración presentada no tiene una cabecera válida", Leer(d, m & ".txt"))
            ' A rejected filing must leave no .out behind.
            Assert.False(File.Exists(Path.Combine(d, m & ".out")))
        Next
    End Sub

    <Fact> Sub ConfirmacionCancelada()
        Dim d = NuevaCarpeta()
        ' Cancelar presses Tab and space on the dialogue; its exit code 253 is read as -3.
        Assert.Equal(-3, Ejecutar(d, Cancelar, "PRE131", Parametros(d, ""), Autoliquidacion(d, "131", "131", 2024), "TEST"))
        Assert.Contains("Proceso de Firma y Envio cancelado a petición del usuario.", Log(d))
        Assert.False(File.Exists(Path.Combine(d, "131.out")))
    End Sub

    <Fact> Sub FicheroQueFalta()
        Dim d = NuevaCarpeta()
        Assert.Equal(-1, Ejecutar(d, Nothing, "PRE303", Parametros(d, ""), Path.Combine(d, "no.dec"), "TEST"))
        ' The log names a missing file as "Fichero:" followed by its full path. The second run
        ' checks the same for a missing parameter file.
        Assert.Contains("Fichero:" & Path.Combine(d, "no.dec"), Log(d))
        Assert.Equal(-1, Ejecutar(d, Nothing, "PRE303", Path.Combine(d, "no.par"), Autoliquidacion(d, "303", "303", 2024), "TEST"))
        Assert.Contains("Fichero:" & Path.Combine(d, "no.par"), Log(d))
        ' Each entry pairs the arguments before the file with those after it, joined by "|".
        ' PRETGVI's first argument is its parameter file.
        For Each v In {({"VAL111", "2024"}, ""), ({"VAL115", "2024"}, ""), ({"VAL123", "2024"}, ""), ({"VAL200", "2024"}, "True|TEST"),
                       ({"VALINF", "2018"}, "190"), ({"IMPINF", "2018"}, "TEST|190"),
                       ({"PRETGVI", Escribir(d, "tgvi.txt", "347", "2024", Presentador, Presentador, "ASESORIA PRUEBAS SL")}, "TEST")}
            Dim falta = Path.Combine(d, v.Item1(0) & ".dec")
            ' For ({"IMPINF","2018"},"TEST|190") this gives IMPINF 2018 <d>/IMPINF.dec TEST 190.
            ' Splitting "" yields one empty item, which the Where drops.
            Dim argumentos = v.Item1.Append(falta).Concat(v.Item2.Split("|"c).Where(Function(a) a <> "")).ToArray()
            Assert.Equal(-1, Ejecutar(d, Nothing, argumentos))
            Assert.Contains(falta, Log(d))
        Next
    End Sub

    <Fact> Sub SinCertificadoDelPresentador()
        Dim d = NuevaCarpeta()
        ' The presenter here is a company NIF.
        Dim p = Escribir(d, "par.txt", "A58818501", "A58818501", "COMERCIAL DEMO SA", "")
        ' No dialogue is passed, so the process must fail before any confirmation; exit code 254
        ' is read as -2.
        Assert.Equal(-2, Ejecutar(d, Nothing, "PRE123", p, Autoliquidacion(d, "123", "123", 2024), "TEST"))
        Assert.Contains("No se ha encontrado ningún certificado válido para CIF A58818501", Log(d))
    End Sub
End Class
