' Programme, registrations and ranking groups, as the timers run them.
Public Class PubblicazioneTest
    Private Sub DueGare()
        Svuota()
        Gara("2026", 1)
        ' Only the 2026 competitions appear in the programme and registration expectations; 2025/9
        ' is never carried.
        Gara("2026", 2, "TR", -1)
        Gara("2025", 9, "FO", -10)
    End Sub

    <Fact>
    Public Sub Programma_arriva_e_si_aggiorna()
        DueGare()
        Dim forma = NuovaForma()
        Chiama(forma, "leggi_aggiorna_programma")
        Jet("update programma set denominazione1 = 'Trofeo' where gara = 2")
        ' The second call updates the existing row rather than adding one, so two rows remain.
        Chiama(forma, "leggi_aggiorna_programma")
        Dim programma = MyRighe("select Anno, Gara, Denominazione1, Data_Inizio from programma order by Gara")
        Assert.Equal(2, programma.Rows.Count)
        Assert.Equal("Trofeo", programma.Rows(1)("Denominazione1"))
        ' Competition 1 starts today.
        Assert.Equal(Today, programma.Rows(0)("Data_Inizio"))
        Assert.Empty(Lista(forma))
    End Sub

    <Fact>
    Public Sub Iscrizioni_in_un_solo_upsert_con_le_classi_speciali()
        DueGare()
        ' ROSSI has every field set, BIANCHI has nulls and blanks, VERDI belongs to competition 2,
        ' and the 2025 row must be skipped.
        Jet("insert into iscrizioni (anno, gara, progressivo, reiscrizione, codice, cognome_nome, data_nascita, categoria, calibro, bibnumber, class_spec2, class_spec9) values " &
            "('2026', 1, 1, '0', 123, 'ROSSI MARIO', '05/03/1980', 'E', 12, 101, 'VET', 'LADY'), " &
            "('2026', 1, 2, '0', null, 'BIANCHI LUCA', '', '1', null, null, null, null), " &
            "('2026', 2, 1, '1', 7, 'VERDI ANNA', '31/12/1999', 'L', 20, 5, null, null), " &
            "('2025', 9, 1, '0', 8, 'VECCHIA GARA', '', 'E', 12, 1, 'X', null)")
        Dim forma = NuovaForma()
        Chiama(forma, "leggi_iscrizioni")
        Jet("update iscrizioni set categoria = 'S' where cognome_nome = 'VERDI ANNA'")
        Chiama(forma, "leggi_iscrizioni")
        Dim righe = MyRighe("select Gara, Progressivo, Reiscrizione, Codice, Data_Nascita, Categoria, Calibro, BibNumber from iscrizioni order by Gara, Progressivo")
        ' Three rows, so the 2025/9 registration is not carried.
        Assert.Equal(3, righe.Rows.Count)
        Assert.Equal(New Date(1980, 3, 5), righe.Rows(0)("Data_Nascita"))
        ' A blank birth date is stored as 1 January 1900.
        Assert.Equal(New Date(1900, 1, 1), righe.Rows(1)("Data_Nascita"))
        ' Null code, calibre and bib number are stored as 0.
        Assert.Equal({0, 0, 0}, {righe.Rows(1)("Codice"), righe.Rows(1)("Calibro"), righe.Rows(1)("BibNumber")})
        ' The second call updated VERDI's category in place.
        Assert.Equal("S", righe.Rows(2)("Categoria"))
        ' ROSSI's class_spec2 and class_spec9 give rows numbered 2 and 9. The 2025 row's 'X' is
        ' absent.
        Dim classi = MyRighe("select ProgressivoIscr, NumeroClassSpec, Valore from iscrizioniclassspec order by NumeroClassSpec")
        Assert.Equal(2, classi.Rows.Count)
        Assert.Equal({2, 9}, {classi.Rows(0)(1), classi.Rows(1)(1)})
        Assert.Equal({"VET", "LADY"}, {classi.Rows(0)(2), classi.Rows(1)(2)})
        Assert.Empty(Lista(forma))
    End Sub

    <Fact>
    Public Sub Gruppi_individuali_e_di_squadra()
        DueGare()
        Jet("insert into gruppiclassifiche (anno, gara, gruppo, descrizione, tipofinale, cat1, qua1, cat3) values " &
            "('2026', 1, 1, 'ECCELLENZA', 'F6', 'E', 'SSS', ''), ('2026', 1, 2, 'SETTORE', '', '', '', 'S'), ('2026', 2, 1, 'LADIES', '', 'L', '', null)")
        Jet("insert into classifiche (anno, gara, cod_gruppo, posizione, descrizione) values " &
            "('2026', 1, 300, 1, 'SQUADRE'), ('2026', 1, 300, 2, 'SQUADRE'), ('2026', 1, 301, 1, 'SQUADRE JUNIOR'), ('2026', 1, 500, 1, 'PREMI SPECIALI'), ('2026', 1, 1, 1, 'ECCELLENZA')")
        Dim forma = NuovaForma()
        Chiama(forma, "importa_gruppi_classifiche")
        Chiama(forma, "importa_gruppi_classifiche_squadre")
        Dim gruppi = MyRighe("select Gara, Gruppo, Descrizione, TipoFinale from gruppiclassifiche order by Gara, Gruppo")
        ' Each 2026 competition gets a group 0 GENERALE INDIVIDUALE ahead of its own groups, even
        ' competition 2, which has no ranking rows.
        Assert.Equal({"0 GENERALE INDIVIDUALE", "1 ECCELLENZA", "2 SETTORE", "0 GENERALE INDIVIDUALE", "1 LADIES"},
                     gruppi.Rows.Cast(Of DataRow).Select(Function(r) r("Gruppo").ToString & " " & r("Descrizione").ToString).ToArray())
        Assert.Equal("F6", gruppi.Rows(1)("TipoFinale"))
        Dim slot = MyRighe("select Gara, Gruppo, Valore, Categoria, Qualifica from gruppiclassificheriga order by Gara, Gruppo, Valore")
        ' Only slots with a category or a qualification give rows: group 1 slot 1 (E, SSS), group
        ' 2 slot 3 (S) and competition 2 slot 1 (L). Blank or null cat3 slots give none.
        Assert.Equal({"1 1 1 E SSS", "1 2 3 S ", "2 1 1 L "}, slot.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        Dim squadre = MyRighe("select Gruppo, Descrizione from gruppiclassifichesquadra order by Gruppo")
        ' Team groups come from ranking rows 300 and 301. Group 300 appears once despite two
        ' positions, and groups 500 and 1 are left out.
        Assert.Equal({"300 SQUADRE", "301 SQUADRE JUNIOR"}, squadre.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & r(1).ToString).ToArray())
        Assert.Empty(Lista(forma))
    End Sub

    <Fact>
    Public Sub Server_live_assente_una_riga_in_lista_e_nel_log_poi_riprende()
        DueGare()
        Dim forma = NuovaForma()
        generale.codicelicenza = "ASSENTE"
        Chiama(forma, "leggi_iscrizioni")
        ' The row added between the two failing calls gives the retry something new. Both failures
        ' together leave one list row and one log row.
        Jet("insert into iscrizioni (anno, gara, progressivo, reiscrizione, cognome_nome, data_nascita) values ('2026', 1, 1, '0', 'ROSSI MARIO', '')")
        Chiama(forma, "leggi_iscrizioni")
        Dim righe = Banco.Lista(forma)
        Assert.Single(righe)
        Assert.StartsWith("Iscrizioni | ", righe(0))
        Assert.Contains("ERROR - ", righe(0))
        Dim log = MyRighe("select CodiceSocieta, Operazione, Descrizione, Esito from logerrorigglive", "impostazioni")
        Assert.Single(log.Rows)
        ' The log row carries the licence code in use, ASSENTE.
        Assert.Equal({"ASSENTE", "Iscrizioni", "Allineamento Tabella Iscrizioni"}, {log.Rows(0)(0), log.Rows(0)(1), log.Rows(0)(2)})
        generale.codicelicenza = Codice
        Chiama(forma, "leggi_iscrizioni")
        ' Once the code is restored, the next call uploads the waiting registration.
        Assert.Single(MyRighe("select * from iscrizioni").Rows)
    End Sub
End Class
