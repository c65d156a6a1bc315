' Individual and team rankings, as Button6 (and timerclassifiche) publishes them.
Public Class ClassificheTest
    ' Competition 2026/1 running today: group 0 (series, final, barrage, americano), group 1 with a
    ' final series, group 500 with a prize, team groups 300 and 301.
    Private Function Preparata() As principale
        ' Each test calls this first and gets the same data, so no test depends on what another
        ' published.
        Svuota()
        Gara("2026", 1)
        ' Competition 2 gets extra arguments to Gara. None of its rows appear in any assertion, so
        ' the publication leaves out the competition labelled NON IN CORSO.
        Gara("2026", 2, "FO", 3)
        ' The second row of group 0 has Reiscrizione 'A' and null totals, to exercise the numeric
        ' conversion. Barrage1 3 and americano2 2 on the first row become the "5 2 1 3" and "5 3 2
        ' 2" lines expected below.
        Jet("insert into classifiche (anno, gara, cod_gruppo, posizione, progressivo, reiscrizione, nome, descrizione, premiato, n_piattelli, totale, tot_qualifica, tot_finale, serie1, serie2, serie7, serie8, serief, barrage1, americano2) values " &
            "('2026', 1, 0, 1, 5, '0', null, 'GENERALE', 0, 125, 120, 120, 24, 25, 0, 24, 23, 22, 3, 2), " &
            "('2026', 1, 0, 2, 6, 'A', null, 'GENERALE', null, 125, null, 118, null, 23, null, null, null, null, 0, 0), " &
            "('2026', 1, 1, 1, 5, '0', null, 'FINALE', 0, 25, 120, null, null, null, null, null, null, 21, 0, 0), " &
            "('2026', 1, 500, 1, 6, '0', null, 'TROFEO SOCI', 1, 125, 118, null, null, 23, null, null, null, null, 0, 0), " &
            "('2026', 2, 0, 1, 9, '0', null, 'NON IN CORSO', 0, 25, 25, null, null, 25, null, null, null, null, 0, 0)")
        ' Group 300 has three members, the third with reiscrizione '1'. Group 301 has one member,
        ' blank slots and a null serie2.
        Jet("insert into classifiche (anno, gara, cod_gruppo, posizione, nome, descrizione, totale, tot_qualifica, tot_finale, serie1, serie2, barrage2, progressivo1, reiscrizione1, progressivo2, reiscrizione2, progressivo3, reiscrizione3) values " &
            "('2026', 1, 300, 1, 'TAV ESEMPIO', 'SQUADRE', 350, null, 0, 75, 0, 1, 1, '0', 2, '0', 3, '1'), ('2026', 1, 301, 1, 'TAV JUNIOR', 'SQUADRE JUNIOR', 200, 190, 10, 50, null, 0, 4, '0', null, null, null, null)")
        ' The csv folder is emptied after the form is built, so the empty-folder check later sees
        ' only files the publication left behind.
        Dim forma = NuovaForma()
        For Each file In IO.Directory.GetFiles(IO.Path.Combine(Application.StartupPath, "csv"))
            IO.File.Delete(file)
        Next
        Return forma
    End Function

    <Fact>
    Public Sub Classifiche_individuali()
        ' Button6 is clicked twice so the assertions show that a second publication replaces rows
        ' rather than adding copies.
        Dim forma = Preparata()
        ' Competition 2026/3 has only a group from 500 up.
        Gara("2026", 3)
        Jet("insert into classifiche (anno, gara, cod_gruppo, posizione, progressivo, reiscrizione, descrizione, premiato, n_piattelli, totale) values ('2026', 3, 500, 1, 7, '0', 'PREMIO UNICO', 1, 25, 25)")
        ' Rows for progressivo 99 are put on the live server first. No expectation contains them,
        ' so publishing a competition removes its earlier rows there.
        Live("insert into classificheriga values (2026, 1, 99, '0', 1, 1, 1); insert into premi values (2026, 1, 500, 99, '0')")
        Chiama(forma, "Button6_Click", Nothing, EventArgs.Empty)
        Chiama(forma, "Button6_Click", Nothing, EventArgs.Empty)
        ' Only groups from 500 up reach gruppiclassifiche: groups 0 and 1 are absent.
        Assert.Equal({"2026 1 500 TROFEO SOCI", "2026 3 500 PREMIO UNICO"}, Testi("select Anno, Gara, Gruppo, Descrizione from gruppiclassifiche order by Gara"))
        ' Prize rows come only from ranking rows with premiato 1: progressivo 6 of competition 1
        ' and progressivo 7 of competition 3. The stale progressivo 99 row is gone.
        Assert.Equal({"2026 1 500 6 0", "2026 3 500 7 0"}, Testi("select * from premi order by Gara"))
        ' A non-numeric header value (Reiscrizione "A", a blank total) is sent as 0.
        Assert.Equal({"2026 1 0 1 5 0 125 120 120 24", "2026 1 0 2 6 0 125 0 118 0", "2026 1 1 1 5 0 25 120 0 0", "2026 1 500 1 6 0 125 118 0 0", "2026 3 500 1 7 0 25 25 0 0"},
                     Testi("select * from classifichetestata order by Gara, Cod_Gruppo, Posizione"))
        ' Series "0" is sent, a blank one is not; barrage and americano "0" are skipped; SerieF of
        ' group 0 is type 1 number 9, and the final series query adds that of the other groups below 300.
        Assert.Equal({"5 1 1 25", "5 1 2 0", "5 1 7 24", "5 1 8 23", "5 1 9 21", "5 1 9 22", "5 2 1 3", "5 3 2 2", "6 1 1 23"},
                     Testi("select Progressivo, Tipo, Numero, Valore from classificheriga order by Progressivo, Tipo, Numero, Valore"))
        ' No csv files are left after publishing.
        Assert.Empty(IO.Directory.GetFiles(IO.Path.Combine(Application.StartupPath, "csv")))
        ' An empty window list means neither click reported an error.
        Assert.Empty(Banco.Lista(forma))
    End Sub

    <Fact>
    Public Sub Classifiche_a_squadre()
        Dim forma = Preparata()
        Chiama(forma, "Button6_Click", Nothing, EventArgs.Empty)
        Chiama(forma, "Button6_Click", Nothing, EventArgs.Empty)
        ' Only the groups numbered 300 and 301 become team groups.
        Assert.Equal({"300 SQUADRE", "301 SQUADRE JUNIOR"}, Testi("select Gruppo, Descrizione from gruppiclassifichesquadra order by Gruppo"))
        ' The null tot_qualifica of group 300 is sent as 0, giving "350 0 0".
        Assert.Equal({"2026 1 300 1 TAV ESEMPIO 350 0 0", "2026 1 301 1 TAV JUNIOR 200 190 10"}, Testi("select * from classifichetestatasquadra order by Gruppo"))
        ' Each filled member slot becomes its own line, numbered 1 to 3 in slot order. The null
        ' slots 2 and 3 of group 301 produce nothing.
        Assert.Equal({"300 1 1 1 0", "300 1 2 2 0", "300 1 3 3 1", "301 1 1 4 0"}, Testi("select Gruppo, Posizione, Numero, Progressivo, Reiscrizione from classificherigasquadra order by Gruppo, Numero"))
        ' Only group 300 has series lines; series "0" is sent, barrage "0" and blanks are not.
        Assert.Equal({"TAV ESEMPIO 1 1 75", "TAV ESEMPIO 1 2 0", "TAV ESEMPIO 2 2 1"}, Testi("select Nome, Tipo, Numero, Valore from classificasquadraserie order by Tipo, Numero"))
        Assert.Empty(Banco.Lista(forma))
    End Sub

    ' The loads of a second publication fail: the first one's standings stay.
    <Fact>
    Public Sub Un_caricamento_fallito_lascia_le_classifiche_di_prima()
        Dim forma = Preparata()
        ' These are the tables a successful publication would rewrite.
        Dim tabelle = {"classifichetestata", "classificheriga", "classifichetestatasquadra", "classificherigasquadra", "classificasquadraserie"}
        Chiama(forma, "Button6_Click", Nothing, EventArgs.Empty)
        ' The snapshot is ordered by its first six columns, so the comparison does not depend on
        ' row order.
        Dim prima = tabelle.Select(Function(tabella) Testi("select * from " & tabella & " order by 1, 2, 3, 4, 5, 6")).ToArray()
        ' Changing totals and series means a second publication that succeeded would differ from
        ' the snapshot. Equality at the end therefore shows the old standings were kept.
        Jet("update classifiche set totale = totale + 1, serie1 = serie1 + 1")
        ' The row tables refuse every row, so their loads fail.
        For Each tabella In {"classificheriga", "classificherigasquadra"}
            ' SIGNAL with SQLSTATE '45000' makes every insert into the table fail with the message
            ' 'rifiutata'.
            Live("create trigger rifiuta_" & tabella & " before insert on " & tabella & " for each row signal sqlstate '45000' set message_text = 'rifiutata'")
        Next
        Chiama(forma, "Button6_Click", Nothing, EventArgs.Empty)
        Live("drop trigger rifiuta_classificheriga; drop trigger rifiuta_classificherigasquadra")
        Dim righe = Banco.Lista(forma)
        Assert.Equal(2, righe.Count)
        ' The second field of each list row is dropped before comparing, so only the operation,
        ' description and outcome are checked.
        Assert.Equal("Classifiche | Importazione classifiche individuali | ERROR LOAD LOCAL INFILE riga - rifiutata", String.Join(" | ", righe(0).Split("|"c).Where(Function(v, i) i <> 1).Select(Function(v) v.Trim)))
        ' The team message is expected with two spaces after ERROR, exactly as produced.
        Assert.Equal("Classifiche Squadra | Importazione classifiche riga | ERROR  LOAD LOCAL INFILE riga - rifiutata", String.Join(" | ", righe(1).Split("|"c).Where(Function(v, i) i <> 1).Select(Function(v) v.Trim)))
        ' Each of the two failures also writes one row to the remote error log.
        Assert.Equal(2, MyRighe("select * from logerrorigglive", "impostazioni").Rows.Count)
        Assert.Equal(prima, tabelle.Select(Function(tabella) Testi("select * from " & tabella & " order by 1, 2, 3, 4, 5, 6")).ToArray())
        ' The snapshot holds nine classificheriga rows, so the equality is not between two empty
        ' tables.
        Assert.Equal(9, prima(1).Length)
    End Sub
End Class
