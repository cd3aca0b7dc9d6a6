''' <summary>Principal.Main: the action and its parameter count, before any module is called.</summary>
Public Class Arranque

    <Fact>
    Sub SinParametros()
        ' Ejecutar gets no dialogue to answer, so the process must end on its own within the
        ' 120-second wait.
        Dim d = NuevaCarpeta()
        ' Ejecutar turns an exit code above 127 into a negative one, so 255 is read as -1.
        Assert.Equal(-1, Ejecutar(d, Nothing))
        Assert.Contains("Arranque fallido. Faltan parámetros", Log(d))
    End Sub

    <Fact>
    Sub AccionDesconocida()
        Dim d = NuevaCarpeta()
        ' The year and file after the unknown action are ones other tests accept, so only the
        ' action name can cause the refusal.
        Assert.Equal(-1, Ejecutar(d, Nothing, "VAL999", "2024", "x.txt"))
        Assert.Contains("No se especificó ninguna acción reconocida", Log(d))
    End Sub

    ''' <summary>Each action refuses one parameter more than it reads, with its own log line.</summary>
    <Fact>
    Sub DemasiadosParametros()
        ' Each tuple holds the action as passed, the name the log line begins with (case differs,
        ' as in "DFRef"), and how many parameters the action reads.
        Dim limites = {("DFREF", "DFRef", 6), ("DFCERT", "DFCert", 5), ("DFPIN", "DFPIN", 6), ("DFSOC", "DFSOC", 4),
                       ("VALINF", "ValInf", 3), ("IMPINF", "ImpInf", 4), ("PREINF", "PREINF", 3), ("PRETGVI", "PRETGVI", 3),
                       ("VAL714", "Val714", 3), ("PRE714", "PRE714", 4), ("VAL100", "Val100", 4), ("PRE100", "PRE100", 4),
                       ("VAL111", "Val111", 2), ("PRE111", "PRE111", 3), ("VAL115", "Val115", 2), ("PRE115", "PRE115", 3),
                       ("VAL123", "Val123", 2), ("PRE123", "PRE123", 3), ("VAL130", "Val130", 2), ("PRE130", "PRE130", 3),
                       ("VAL131", "Val131", 2), ("PRE131", "PRE131", 3), ("VAL200", "Val200", 4), ("PRE200", "PRE200", 3),
                       ("VAL303", "Val303", 2), ("PRE303", "PRE303", 3), ("PRE308", "PRE308", 4), ("PRE309", "PRE309", 4),
                       ("PRE216", "PRE216", 4), ("PRE322", "PRE322", 3), ("PRE353", "PRE353", 4), ("VAL390", "Val390", 2),
                       ("PRE390", "PRE390", 3), ("PRELOTES", "PRELOTES", 2), ("RATDOM", "RATDOM", 6)}
        For Each l In limites
            Dim d = NuevaCarpeta()
            ' The action name is lower-cased, so this test also needs action matching to ignore
            ' case. Otherwise the log would show the unknown-action message. For DFSOC, which
            ' reads 4, five copies of "2024" follow.
            Assert.Equal(-1, Ejecutar(d, Nothing, {l.Item1.ToLower()}.Concat(Enumerable.Repeat("2024", l.Item3 + 1)).ToArray()))
            Assert.Contains(l.Item2 & " - Arranque fallido. Demasiados parámetros", Log(d))
        Next
    End Sub
End Class
