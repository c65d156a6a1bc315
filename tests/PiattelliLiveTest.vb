' Live targets from the scoring systems, as timerfast_Tick reads them every second.
Public Class PiattelliLiveTest
    ' Two squads of competition 2026/1 on the live server (as the shooting order leaves them), and
    ' the scoring system's line-ups and target strings, written by scrivi (SQL, database).
    Private Function Preparata(scrivi As Action(Of String), Optional sorgente As String = "E", Optional epMode As String = "0", Optional ep001c As String = "0") As principale
        Svuota()
        Gara("2026", 1)
        For n = 1 To 8
            Tiratore(1, n, "TIRATORE " & n, ((n - 1) Mod 6) + 1, 10 + n)
        Next
        Squadra(1, 1, 1, 1, "1", "09.00", {1, 2, 3, 4, 5, 6})
        Squadra(1, 1, 2, 2, "1", "09.00", {7, 8})
        ' Of all rows, only progressivo 1 is expected with RisultatoPrecedente 20.
        Jet("update batterie set buoniprec1 = 20 where batteria = 1")
        Dim forma = NuovaForma(sorgente, epMode, ep001c)
        ' This call runs before the line-ups and targets are written, so the squads are already on
        ' the live server.
        Chiama(forma, "leggi_risultati_new")
        ' Squad 1 has bib 0 in position 4; squad 2 fills two positions.
        scrivi("insert into NOMI (Gara, Giorno, N_Campo, Batteria, Serie, Pettorale1, Pettorale2, Pettorale3, Pettorale4, Pettorale5, Pettorale6) values (1, 1, 1, 1, '1', 11, 12, 13, 0, 15, 16), (1, 1, 2, 2, '1', 17, 18, null, null, null, null)")
        ' The strings cover hits and misses, a non-digit, an empty string and null. Bib 14 has
        ' targets but no line-up position, and shooter 4 is expected empty.
        scrivi("insert into RISULTATI (Gara, N_Campo, Batteria, Pettorale, Serie, Piattelli) values (1, 1, 1, 11, '1', '1101'), (1, 1, 1, 12, '1', '0'), (1, 1, 1, 13, '1', '12x0'), (1, 1, 1, 14, '1', '1111'), (1, 1, 1, 15, '1', ''), (1, 1, 1, 16, '1', null), (1, 2, 2, 17, '1', '111')")
        Return forma
    End Function

    ' A blank Specialita or Piattelli is null, as in the scoring systems' files.
    Private Sub Verifica(forma As principale)
        Chiama(forma, "timerfast_Tick", Nothing, EventArgs.Empty)
        ' No connection may stay open after the tick.
        Assert.Equal(0, ConnessioniAperte())
        Dim righe = MyRighe("select ProgressivoIscr, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli from risultatiriga order by ProgressivoIscr").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        ' Worked example: '1101' gives 3 hits of 4, padded to 25. '12x0' gives "1  0", 1 hit of 2
        ' targets. Empty, null and unlisted shooters give a null string and zeros.
        Assert.Equal({"1|" & "1101".PadRight(25) & "|3|20|4", "2|" & "0".PadRight(25) & "|0|0|1", "3|" & "1  0".PadRight(25) & "|1|0|2", "4||0|0|0", "5||0|0|0", "6||0|0|0",
                      "7|" & "111".PadRight(25) & "|3|0|3", "8||0|0|0"}, righe)
        Assert.Empty(Banco.Lista(forma))
        ' The tick must leave the timer running.
        Assert.True(forma.timerfast.Enabled)
    End Sub

    <Fact>
    Public Sub Sorgente_E_file_Jet()
        Verifica(Preparata(Sub(sql) Jet(sql, "ep0001")))
    End Sub

    <Fact>
    Public Sub Sorgente_E_risultati_dal_file_C()
        ' Line-ups go to ep0001 and targets to ep0001c, which is read when ep001c is "1".
        Dim forma = Preparata(Sub(sql) Jet(sql, If(sql.Contains("NOMI"), "ep0001", "ep0001c")), ep001c:="1")
        Verifica(forma)
    End Sub

    <Fact>
    Public Sub Sorgente_E_MySQL_locale()
        ' With epMode "1", line-ups and targets are written to and read from MySQL.
        Verifica(Preparata(Sub(sql) Live(sql, "ep0001"), epMode:="1"))
    End Sub

    <Fact>
    Public Sub Sorgente_F_Elfipa()
        ' Source "F" reads the same data from the elfipa file.
        Verifica(Preparata(Sub(sql) Jet(sql, "elfipa"), "F"))
    End Sub

    ' The live server out of reach for a tick: an error row, and the next tick reads again.
    <Theory>
    <InlineData("0")>
    <InlineData("1")>
    Public Sub Server_live_assente_il_tick_riprende(epMode As String)
        Dim scrivi As Action(Of String) = Sub(sql) Jet(sql, "ep0001")
        ' Each mode writes its data where that mode reads it.
        If epMode = "1" Then scrivi = Sub(sql) Live(sql, "ep0001")
        Dim forma = Preparata(scrivi, epMode:=epMode)
        ' An unknown licence code makes the live server unreachable. Finally restores it so later
        ' ticks and tests use the real one.
        generale.codicelicenza = "ASSENTE"
        Try
            Chiama(forma, "timerfast_Tick", Nothing, EventArgs.Empty)
        Finally
            generale.codicelicenza = Codice
        End Try
        Assert.Contains("ERROR - ", Assert.Single(Banco.Lista(forma)))
        ' The list is cleared so Verifica's empty check sees only the second tick.
        forma.elaborazioni.Items.Clear()
        Verifica(forma)
    End Sub

    <Fact>
    Public Sub DT_conta_cinquanta_piattelli()
        Dim forma = Preparata(Sub(sql) Jet(sql, "ep0001"))
        Jet("update nomi set disc = 'DT'; update risultati set piattelli = repeat('1', 30) where pettorale = 11", "ep0001")
        Chiama(forma, "timerfast_Tick", Nothing, EventArgs.Empty)
        ' With discipline DT, 30 hits give TotaleBuoni 30 and a string padded to 50 instead of 25.
        Assert.Equal({"30", StrDup(30, "1"c).PadRight(50)}, MyRighe("select TotaleBuoni, Piattelli from risultatiriga where ProgressivoIscr = 1").Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray())
    End Sub

    <Fact>
    Public Sub Elfipa_assente_una_riga_di_log_al_giorno()
        Svuota()
        Gara("2026", 1)
        Squadra(1, 1, 1, 1, "1", "09.00", {1})
        ' Source "A" is paired with an Elfipa path that does not exist.
        Dim forma = NuovaForma("A", elfipa:="C:\Elfipa\Mancante.mdb")
        Chiama(forma, "timerfast_Tick", Nothing, EventArgs.Empty)
        Chiama(forma, "timerfast_Tick", Nothing, EventArgs.Empty)
        Dim righe = Banco.Lista(forma)
        Assert.Equal(2, righe.Count)
        Assert.All(righe, Sub(riga) Assert.StartsWith("Elfipa | ", riga))
        Dim log = MyRighe("select Operazione, Esito from logerrorigglive", "impostazioni")
        ' Each tick adds a list row, but the remote log gets only one row for the day.
        Assert.Single(log.Rows)
        Assert.Equal("Elfipa", log.Rows(0)(0))
        Assert.StartsWith("ERROR - ", log.Rows(0)(1).ToString)
    End Sub
End Class
