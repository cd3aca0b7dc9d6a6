''' <summary>VALINF, IMPINF, PREINF and PRETGVI against the stand-in agency.</summary>
Public Class Informativas

    ''' <summary>347 for 2016 goes to the older validation address, 190 for 2018 to ServVali.</summary>
    <Fact> Sub VALINF()
        For Each r In {("347", 2016), ("190", 2018)}
            Dim d = NuevaCarpeta()
            ' VALINF takes year, file and model. Informativa writes three 250-character records
            ' whose header holds the model and year.
            Assert.Equal(0, Ejecutar(d, Nothing, "VALINF", r.Item2.ToString(), Informativa(d, r.Item1, r.Item1, r.Item2), r.Item1))
            AssertPdf(d, "VAL_" & r.Item1, "INFORME DE VALIDACION - MODELO " & r.Item1, "Ejercicio: " & r.Item2)
        Next
    End Sub

    <Fact> Sub IMPINF()
        For Each r In {("347", 2016), ("190", 2018)}
            Dim d = NuevaCarpeta()
            ' IMPINF takes an environment between the file and the model.
            Assert.Equal(0, Ejecutar(d, Nothing, "IMPINF", r.Item2.ToString(), Informativa(d, r.Item1, r.Item1, r.Item2), "TEST", r.Item1))
            AssertPdf(d, "IMP_" & r.Item1, "VISTA PREVIA - MODELO " & r.Item1, "Ejercicio: " & r.Item2)
        Next
    End Sub

    <Fact> Sub PREINF()
        Dim d = NuevaCarpeta()
        ' This par.txt has just three lines: presenter, presenter and name.
        Dim p = Escribir(d, "par.txt", Presentador, Presentador, "ASESORIA PRUEBAS SL")
        ' PREINF takes no year; the year comes from the file's type-1 record.
        Assert.Equal(0, Ejecutar(d, Firmar, "PREINF", p, Informativa(d, "347", "347", 2024), "TEST"))
        AssertPresentada(d, "347", "347")
    End Sub

    ''' <summary>The period comes from the file name; the .out holds CSV|EXPEDIENTE|NUMEROREGISTROS|receipt URL.</summary>
    <Fact> Sub PRETGVI()
        Dim d = NuevaCarpeta()
        ' PRETGVI's parameter file begins with model and year before the presenter lines.
        Dim p = Escribir(d, "par.txt", "347", "2024", Presentador, Presentador, "ASESORIA PRUEBAS SL")
        Assert.Equal(0, Ejecutar(d, Firmar, "PRETGVI", p, Informativa(d, "347-0A", "347", 2024), "TEST"))
        Dim partes = Leer(d, "347-0A.out").Split("|"c)
        Assert.Matches("^[0-9A-F]{16}$", partes(0))
        ' Informativa writes three records, one type-1 and two type-2, so the count must be "3".
        ' The expediente must start with the model.
        Assert.Equal({"347", "3"}, {partes(1).Substring(0, 3), partes(2)})
        ' The receipt URL must end with the same CSV as the first field.
        Assert.EndsWith("CSV=" & partes(0), partes(3))
        AssertPdf(d, "PRE_347-0A", "Modelo: 347", "Ejercicio: 2024", "Registros: 3", "CSV: " & partes(0))
    End Sub

    ' Error paths ----------------------------------------------------------------------------------

    ''' <summary>ServVali gives an informative model's errors inside &lt;errores&gt;, the older address as E00 to E99.</summary>
    <Fact> Sub ValidacionConErrores()
        For Each r In {("347", 2016), ("190", 2018)}
            Dim d = NuevaCarpeta()
            ' The header record says model 180 while the run asks for 347 or 190.
            Assert.Equal(-1, Ejecutar(d, Nothing, "VALINF", r.Item2.ToString(), Informativa(d, r.Item1, "180", r.Item2), r.Item1))
            ' The output is split on either line ending, so only the first line is compared
            ' whichever ending the file uses.
            Assert.Equal("El modelo de la cabecera (180) no es el modelo " & r.Item1, Leer(d, r.Item1 & ".txt").Split({vbCrLf, vbLf}, StringSplitOptions.None)(0))
        Next
    End Sub

    ''' <summary>More than 40000 records take a second block.</summary>
    <Fact> Sub PRETGVIEnDosBloques()
        Dim d = NuevaCarpeta()
        Dim p = Escribir(d, "par.txt", "347", "2024", Presentador, Presentador, "ASESORIA PRUEBAS SL")
        ' This file has 40002 unpadded lines: a header made of "1347", 2024 and the presenter,
        ' then 40001 lines of "2".
        Dim f = Escribir(d, "347-0A.dec", {"1347" & 2024 & Presentador}.Concat(Enumerable.Repeat("2", 40001)).ToArray())
        Assert.Equal(0, Ejecutar(d, Firmar, "PRETGVI", p, f, "TEST"))
        ' Only model and year are checked in the receipt; the record count is not.
        AssertPdf(d, "PRE_347-0A", "Modelo: 347", "Ejercicio: 2024")
    End Sub

    <Fact> Sub PresentacionRechazada()
        Dim d = NuevaCarpeta()
        Dim p = Escribir(d, "par.txt", Presentador, Presentador, "ASESORIA PRUEBAS SL")
        ' The single-line file has no valid header, so the agency rejects it after the dialogue is
        ' answered.
        Assert.Equal(-1, Ejecutar(d, Firmar, "PREINF", p, Escribir(d, "347.dec", "DECLARACION SIN CABECERA"), "TEST"))
        Assert.StartsWith("La declaración presentada no tiene una cabecera válida", Leer(d, "347.txt"))
    End Sub

    <Fact> Sub TicketRechazado()
        Dim d = NuevaCarpeta()
        Dim p = Escribir(d, "par.txt", "347", "2024", Presentador, Presentador, "ASESORIA PRUEBAS SL")
        ' No dialogue is answered, so the rejection must come before any confirmation window;
        ' otherwise the 120-second wait would fail.
        Assert.Equal(-1, Ejecutar(d, Nothing, "PRETGVI", p, Informativa(d, "347-0A", "190", 2024), "TEST"))
        ' The message is numbered, ends with a bare LF, and names the model and year from par.txt.
        Assert.Equal("1 - El primer registro no corresponde al modelo 347 del ejercicio 2024" & vbLf, Leer(d, "347-0A.txt"))
    End Sub

    <Fact> Sub ConfirmacionCancelada()
        Dim d = NuevaCarpeta()
        Dim p = Escribir(d, "par.txt", "190", "2024", Presentador, Presentador, "ASESORIA PRUEBAS SL")
        ' Cancelling a PRETGVI filing gives -3, logs the cancellation, and leaves no .out.
        Assert.Equal(-3, Ejecutar(d, Cancelar, "PRETGVI", p, Informativa(d, "190-0A", "190", 2024), "TEST"))
        Assert.Contains("Proceso de Firma y Envio cancelado a petición del usuario.", Log(d))
        Assert.False(File.Exists(Path.Combine(d, "190-0A.out")))
    End Sub
End Class
