' Shooting order, series results and squads' state, as the 10-second tick runs them.
Public Class RisultatiTest
    ' Competition 2026/1 running today for two days, two fields; registrations 1-8.
    Private Sub GaraConSquadre()
        ' Every test starts here, so each one sees the same eight registrations of competition
        ' 2026/1. Registration n gets position ((n - 1) Mod 6) + 1 and bib 10 + n. For example,
        ' registration 8 gets position 2 and bib 18.
        Svuota()
        Gara("2026", 1)
        For n = 1 To 8
            Tiratore(1, n, "TIRATORE " & n, ((n - 1) Mod 6) + 1, 10 + n)
        Next
    End Sub

    <Fact>
    Public Sub Il_tick_pubblica_ordine_di_tiro_e_azzera_i_flag()
        ' The three squads hold 6 + 2 + 2 registrations, which gives the 10 rows counted below.
        ' Registrations 1 and 2 appear twice, once on day 1 and once on day 2.
        GaraConSquadre()
        Squadra(1, 1, 1, 1, "1", "09.00", {1, 2, 3, 4, 5, 6})
        Squadra(1, 1, 2, 2, "1", "09.00", {7, 8})
        Squadra(1, 2, 1, 1, "2", "10.00", {1, 2})
        Dim forma = NuovaForma()
        ' The first tick publishes the order. The update below then raises flag_nomi again, so the
        ' second tick must republish. Only three header rows are expected, so republishing
        ' replaces the rows instead of adding new ones.
        Chiama(forma, "Temporizzatore_Tick", Nothing, EventArgs.Empty)
        Jet("update batterie set flag_nomi = 1")
        Chiama(forma, "Temporizzatore_Tick", Nothing, EventArgs.Empty)
        Dim oggi = Today.ToString("yyyy-MM-dd"), domani = Today.AddDays(1).ToString("yyyy-MM-dd")
        ' Giorno 1 maps to today's date and Giorno 2 to tomorrow's. Each header row keeps its
        ' squad's series and time.
        Assert.Equal({"1 " & oggi & " 1 1 1 1 09.00", "1 " & oggi & " 1 2 2 1 09.00", "1 " & domani & " 2 1 1 2 10.00"},
                     Testi("select Gara, DataG, Giorno, Campo, Batteria, Serie, Orario from risultatitestata order by Giorno, Campo"))
        Dim tiratori = Testi("select t.Giorno, t.Campo, r.ProgressivoIscr, r.Posizione, r.Pettorale, r.FlagStato from risultatiriga r join risultatitestata t on t.Progressivo = r.Progressivo order by t.Giorno, t.Campo, r.ProgressivoIscr")
        Assert.Equal(10, tiratori.Length)
        ' Rows are ordered by day, field and registration. Index 0 is registration 1 (position 1,
        ' bib 11). Index 7 is registration 8 on field 2. Index 9 is registration 2 on day 2, where
        ' the expected bib is 112 rather than 12.
        Assert.Equal("1 1 1 1 11 1", tiratori(0))
        Assert.Equal("1 2 8 2 18 1", tiratori(7))
        Assert.Equal("2 1 2 2 112 1", tiratori(9))
        ' After a successful tick no squad is left with a non-zero flag_nomi.
        Assert.Equal(0, JetRighe("select count(*) from batterie where flag_nomi <> 0").Rows(0)(0))
        Assert.Equal("", forma.elaborazione.Text)
        Assert.Single(MyRighe("select * from programma").Rows)
        ' Banco.Lista stays empty on every successful path in these tests. Only the rejected send
        ' below expects it to be non-empty.
        Assert.Empty(Banco.Lista(forma))
    End Sub

    <Fact>
    Public Sub Serie_numeriche_piattelli_e_totali()
        GaraConSquadre()
        Squadra(1, 1, 1, 1, "1", "09.00", {1, 2, 3}, 0, 1)
        Squadra(1, 1, 2, 2, "7", "11.00", {7}, 0, 1)
        Jet("insert into risultati (anno, gara, progressivo, reiscrizione, serie1_1, serie1_2, buoni1, zeri1, serie7_1, buoni7, zeri7) values " &
            "('2026', 1, 1, '0', '1101', 'X', 3, 1, null, null, null), ('2026', 1, 2, '0', '', null, 0, 0, null, null, null), " &
            "('2026', 1, 3, '0', '1111111111111111111111110', null, 24, 1, null, null, null), ('2026', 1, 7, '0', null, null, null, null, '10', 1, 1)")
        Jet("update batterie set buoniprec1 = 20 where batteria = 1")
        Dim forma = NuovaForma()
        ' Piattelli is the first series column padded to 25 characters, followed by the second
        ' column when it is not null. TotalePiattelli is hits plus zeros. For example, shooter 1
        ' gets "1101" padded, then "X", with 3 + 1 = 4. RisultatoPrecedente comes from buoniprec
        ' of the shooter's squad, which is 20 for squad 1 and 0 for squad 2.
        Chiama(forma, "leggi_risultati_db")
        Dim righe = Testi("select ProgressivoIscr, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli from risultatiriga order by ProgressivoIscr")
        ' Shooter 2's series is blank and skipped; series 7 reads three columns and has no previous score.
        Assert.Equal({"1 " & "1101".PadRight(25) & "X 3 20 4", "3 1111111111111111111111110 24 20 25", "7 " & "10".PadRight(25) & " 1 0 2"}, righe)
        ' A full series (25 targets, shooter 3) clears its squad's Flag_Risultati; the series 7 squad keeps it.
        Assert.Equal(2, JetRighe("select batteria from batterie where flag_risultati = 1").Rows.Cast(Of DataRow).Single()(0))
        ' Shooter 3's 24 hits plus 1 zero make 25, which completes the series. Shooter 7 has only
        ' 1 + 1 = 2.
        Assert.Empty(Banco.Lista(forma))
    End Sub

    <Fact>
    Public Sub Una_serie_DT_e_completa_a_15_piattelli()
        GaraConSquadre()
        Jet("update programma set specialita = 'DT'")
        Squadra(1, 1, 1, 1, "1", "09.00", {1}, 0, 1)
        ' For DT, 14 hits plus 1 zero make a complete series of 15 targets. So the squad's
        ' flag_risultati is cleared here, even though a trap series would need 25.
        Jet("insert into risultati (anno, gara, progressivo, reiscrizione, serie1_1, buoni1, zeri1) values ('2026', 1, 1, '0', '111111111111110', 14, 1)")
        Dim forma = NuovaForma()
        Chiama(forma, "leggi_risultati_db")
        Assert.Equal({"1 14 15"}, Testi("select ProgressivoIscr, TotaleBuoni, TotalePiattelli from risultatiriga"))
        Assert.Equal(0, JetRighe("select count(*) from batterie where flag_risultati = 1").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Serie_finale()
        GaraConSquadre()
        Squadra(1, 2, 1, 1, "F", "15.00", {1, 2}, 0, 1)
        Squadra(1, 2, 1, 2, "S", "16.00", {3}, 0, 1)
        ' For series F, the position and bib come from n_posizionef and pettoralef. Registration 1
        ' gets position 3 and bib 201, and registration 2 gets position 4 and bib 202.
        Jet("update iscrizioni set n_posizionef = progressivo + 2, pettoralef = 200 + progressivo where progressivo <= 2")
        Jet("insert into risultati (anno, gara, progressivo, reiscrizione, serief_1, serief_2, buonif, zerif) values ('2026', 1, 1, '0', '110', 'A', 2, 1), ('2026', 1, 2, '0', '011', '', 2, 1)")
        ' A series S takes its position from PosizioneS.
        Jet("insert into risultati (anno, gara, progressivo, reiscrizione, series_1, buonis, zeris, posiziones) values ('2026', 1, 3, '0', '01', 1, 1, 1)")
        Dim forma = NuovaForma()
        ' Registration 2's empty second column adds nothing after the padding. Series S keeps the
        ' ordinary bib, 13 for registration 3. Each total is hits plus zeros, for example 2 + 1 =
        ' 3.
        Chiama(forma, "leggi_risultati_serie_non_numeriche")
        Assert.Equal({"F 1 3 201 " & "110".PadRight(25) & "A 2 0 3", "F 2 4 202 " & "011".PadRight(25) & " 2 0 3", "S 3 1 13 " & "01".PadRight(25) & " 1 0 2"},
                     Testi("select t.Serie, r.ProgressivoIscr, r.Posizione, r.Pettorale, r.Piattelli, r.TotaleBuoni, r.RisultatoPrecedente, r.TotalePiattelli from risultatiriga r join risultatitestata t on t.Progressivo = r.Progressivo order by r.ProgressivoIscr"))
        Assert.Equal(0, JetRighe("select count(*) from batterie where flag_risultati = 1").Rows(0)(0))
        Assert.Empty(Banco.Lista(forma))
    End Sub

    <Fact>
    Public Sub Barrage_e_americano_come_stringhe_di_uno()
        GaraConSquadre()
        ' Series A reads the barrage column and series B reads americano1. Each value n becomes a
        ' string of n ones, and n is also the hit total.
        Squadra(1, 2, 1, 5, "A", "16.00", {1, 2}, 0, 1)
        Squadra(1, 2, 1, 6, "B", "16.30", {3}, 0, 1)
        Jet("insert into risultati (anno, gara, progressivo, reiscrizione, barrage, americano1) values ('2026', 1, 1, '0', 4, 9), ('2026', 1, 2, '0', null, null), ('2026', 1, 3, '0', 7, 2)")
        Dim forma = NuovaForma()
        ' The second call must not add rows, so exactly three rows are still expected.
        Chiama(forma, "leggi_risultati_serie_a_b_q")
        Chiama(forma, "leggi_risultati_serie_a_b_q")
        ' Registration 2 has null values, so it gets an empty Piattelli and a total of 0.
        ' Registration 3 takes americano1 = 2, not its barrage value of 7.
        Assert.Equal({"A 1 1111 4", "A 2  0", "B 3 11 2"},
                     Testi("select t.Serie, r.ProgressivoIscr, r.Piattelli, r.TotaleBuoni from risultatiriga r join risultatitestata t on t.Progressivo = r.Progressivo order by r.ProgressivoIscr"))
        Assert.Equal(0, JetRighe("select count(*) from batterie where flag_risultati = 1").Rows(0)(0))
        Assert.Empty(Banco.Lista(forma))
    End Sub

    ' While the live server refuses the rows, every squad stays to be sent.
    <Fact>
    Public Sub Un_invio_rifiutato_lascia_i_flag_al_prossimo_tick()
        GaraConSquadre()
        Squadra(1, 1, 1, 1, "1", "09.00", {1}, 1, 1)
        Squadra(1, 2, 1, 2, "F", "15.00", {2}, 1, 1)
        Squadra(1, 2, 1, 3, "A", "16.00", {3}, 1, 1)
        Jet("update iscrizioni set n_posizionef = 1, pettoralef = 202 where progressivo = 2")
        Jet("insert into risultati (anno, gara, progressivo, reiscrizione, serie1_1, buoni1, zeri1, serief_1, buonif, zerif, barrage) values " &
            "('2026', 1, 1, '0', '1111111111111111111111111', 25, 0, null, null, null, null), ('2026', 1, 2, '0', null, null, null, '10', 1, 1, null), ('2026', 1, 3, '0', null, null, null, null, null, null, 2)")
        Dim forma = NuovaForma()
        ' The trigger makes the live database reject every insert into risultatiriga. The Finally
        ' block drops the trigger even if the tick throws, so the later tick and other tests still
        ' work.
        Live("create trigger rifiuta before insert on risultatiriga for each row signal sqlstate '45000' set message_text = 'rifiutata'")
        Try
            Chiama(forma, "Temporizzatore_Tick", Nothing, EventArgs.Empty)
        Finally
            Live("drop trigger rifiuta")
        End Try
        Assert.NotEmpty(Banco.Lista(forma))
        Assert.Equal(0, ConnessioniAperte())   ' closed on the error path too
        ' All three squads, whether numeric, final or barrage, keep both flags at 1 after the
        ' failed send.
        Assert.Equal({"1 1 1", "2 1 1", "3 1 1"}, JetRighe("select batteria, flag_nomi, flag_risultati from batterie order by batteria").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        Chiama(forma, "Temporizzatore_Tick", Nothing, EventArgs.Empty)
        ' Once inserts are accepted again, one tick sends everything and clears every flag.
        Assert.Equal(0, JetRighe("select count(*) from batterie where flag_nomi <> 0 or flag_risultati <> 0").Rows(0)(0))
        ' Barrage 2 becomes "11", and the final series "10" is padded to 25 characters like the
        ' numeric ones.
        Assert.Equal({"1 " & StrDup(25, "1"c), "2 " & "10".PadRight(25), "3 11"}, Testi("select ProgressivoIscr, Piattelli from risultatiriga order by ProgressivoIscr"))
    End Sub

    ' A final squad whose shooters have no position yet sends no rows, and the PDF follows.
    <Fact>
    Public Sub Finale_senza_posizioni()
        GaraConSquadre()
        ' This gives specialty code FO a description row in tabspecialita.
        Jet("insert into tabspecialita values ('FO', 'Fossa Olimpica')")
        Squadra(1, 1, 1, 1, "F", "15.00", {1, 2})
        Dim forma = NuovaForma()
        ' The header row for the final squad is still written, and flag_nomi is cleared even
        ' though no shooter row is sent.
        Chiama(forma, "leggi_risultati_new")
        Assert.Empty(Banco.Lista(forma))
        Assert.Equal({"1 F"}, Testi("select Batteria, Serie from risultatitestata"))
        Assert.Empty(MyRighe("select * from risultatiriga").Rows)
        Assert.Equal(0, JetRighe("select flag_nomi from batterie").Rows(0)(0))
        ' One row in storicopdfodt, in the impostazioni database, records the PDF.
        Assert.Single(MyRighe("select * from storicopdfodt", "impostazioni").Rows)
    End Sub

    <Fact>
    Public Sub Lo_stato_della_batteria_arriva_alle_sue_righe()
        GaraConSquadre()
        Squadra(1, 1, 1, 1, "1", "09.00", {1, 2})
        Squadra(1, 1, 2, 2, "1", "09.00", {7})
        Dim forma = NuovaForma()
        Chiama(forma, "leggi_risultati_new")
        Jet("update batterie set flag_stato = 2 where batteria = 1")
        ' The squad's flag_stato is copied onto the rows of its own registrations only.
        ' Registration 7 is in squad 2, so it keeps 1.
        Chiama(forma, "aggiorna_stato_batteria")
        Assert.Equal({"1 2", "2 2", "7 1"}, Testi("select ProgressivoIscr, FlagStato from risultatiriga order by ProgressivoIscr"))
        Assert.Empty(Banco.Lista(forma))
    End Sub
End Class
