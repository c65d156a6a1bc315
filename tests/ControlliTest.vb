' The window's controls, the tray icon and the remote error log.
Public Class ControlliTest
    <Fact>
    Public Sub Stop_e_Start()
        Dim forma = NuovaForma()
        ' These four timers are the ones Button2 switches on and off together.
        Dim timers = {forma.temporizzatore, forma.timerfast, forma.timerprogrammaiscrizioni, forma.timerclassifiche}
        For Each timer In timers
            timer.Enabled = True
        Next
        ' Set false first so the assertion after the stop click shows that stopping sets it true.
        forma.oktemporizzatore = False
        ' The first click stops everything, labels the button Start! and enables Buttons 3 to 5.
        Chiama(forma, "Button2_Click", Nothing, EventArgs.Empty)
        Assert.All(timers, Sub(timer) Assert.False(timer.Enabled))
        Assert.Equal("Start!", forma.Button2.Text)
        Assert.True(forma.Button3.Enabled And forma.Button4.Enabled And forma.Button5.Enabled)
        Assert.True(forma.oktemporizzatore)
        ' The second click restarts the timers and disables those buttons again.
        Chiama(forma, "Button2_Click", Nothing, EventArgs.Empty)
        Assert.All(timers, Sub(timer) Assert.True(timer.Enabled))
        Assert.Equal("Stop!", forma.Button2.Text)
        Assert.False(forma.Button3.Enabled Or forma.Button4.Enabled Or forma.Button5.Enabled)
        ' Each click adds one row to the list, stop first, then start.
        Dim righe = Banco.Lista(forma)
        Assert.StartsWith("Stop service | ", righe(0))
        Assert.EndsWith(" | Stoppato GG Live | SUCCESS", righe(0))
        Assert.StartsWith("Start service | ", righe(1))
        Assert.EndsWith(" | Avviato GG Live | SUCCESS", righe(1))
        ' timerfast is disabled so it does not keep ticking after the test ends.
        forma.timerfast.Enabled = False
    End Sub

    <Fact>
    Public Sub Report_del_log_accanto_al_programma()
        Dim forma = NuovaForma()
        ' Old reports are deleted so Single finds exactly the one this click writes.
        For Each file In IO.Directory.GetFiles(Application.StartupPath, "Report Log GG Live - *.csv")
            IO.File.Delete(file)
        Next
        ' The outcome has a trailing space, which the expected report line does not.
        forma.elaborazioni.Items.Add(New ListViewItem({"Iscrizioni", "16/12/2026 10:00:00", "Allineamento Tabella Iscrizioni", "ERROR - giù "}))
        Chiama(forma, "Button3_Click", Nothing, EventArgs.Empty)
        Dim report = IO.Directory.GetFiles(Application.StartupPath, "Report Log GG Live - *.csv").Single()
        ' The file is read as UTF-8 to check the accented letter survives.
        Dim righe = IO.File.ReadAllLines(report, Text.Encoding.UTF8)
        ' Fields are joined with ';' and every line, header included, ends with ';'. The outcome
        ' appears trimmed.
        Assert.Equal({"Operazione; Data e Ora Operazione; Descrizione; Esito;", "Iscrizioni;16/12/2026 10:00:00;Allineamento Tabella Iscrizioni;ERROR - giù;"}, righe)
        Assert.Equal("File Log creato in: " & Application.StartupPath, forma.elaborazione.Text)
    End Sub

    <Fact>
    Public Sub Icona_nella_tray()
        Dim forma = NuovaForma()
        forma.Show()
        forma.WindowState = FormWindowState.Minimized
        ' The window manager (.ci/run starts one in Xvfb) minimises it a moment later.
        For attesa = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Next
        ' A minimised window is hidden and shown only as the tray icon.
        Assert.False(forma.Visible)
        Assert.True(forma.NotifyIcon1.Visible)
        Assert.False(forma.ShowInTaskbar)
        ' A double click on the icon restores the window and hides the icon.
        Chiama(forma, "NotifyIcon1_MouseDoubleClick", forma.NotifyIcon1, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Assert.True(forma.Visible)
        Assert.False(forma.NotifyIcon1.Visible)
        Assert.Equal(FormWindowState.Normal, forma.WindowState)
        ' The first item of the tray menu closes the form, which leaves it disposed.
        forma.NotifyIcon1.ContextMenu.MenuItems(0).PerformClick()
        Assert.True(forma.IsDisposed)
    End Sub

    <Fact>
    Public Sub Fumetto_con_la_riga_nuova()
        Dim forma = NuovaForma()
        Chiama(forma, "wd_Tick", Nothing, EventArgs.Empty)
        ' With an empty list, the tick sets no balloon text.
        Assert.Equal("", forma.NotifyIcon1.BalloonTipText)
        forma.elaborazioni.Items.Add(New ListViewItem({"Cartucce", "16/12/2026 10:00:00", "Allineamento tabella 'cartucce'", "ERROR - giù"}))
        Chiama(forma, "wd_Tick", Nothing, EventArgs.Empty)
        ' The balloon joins the operation, description and outcome with " - ", leaving out the
        ' date.
        Assert.Equal("Cartucce - Allineamento tabella 'cartucce' - ERROR - giù", forma.NotifyIcon1.BalloonTipText)
        forma.NotifyIcon1.BalloonTipText = ""
        ' After the text is cleared, a tick with the same last row does not set it again, so only
        ' a new row yields a balloon.
        Chiama(forma, "wd_Tick", Nothing, EventArgs.Empty)
        Assert.Equal("", forma.NotifyIcon1.BalloonTipText)
    End Sub

    <Fact>
    Public Sub Log_remoto_una_volta_al_giorno_solo_per_Elfipa()
        Svuota()
        Dim forma = NuovaForma()
        ' Two same-day writes for each operation, then one more Elfipa write dated tomorrow.
        For Each operazione In {"Elfipa", "Elfipa", "Fucili", "Fucili"}
            Chiama(forma, "scrivilogerrori", operazione, Now, "Lettura", "ERROR - " & operazione)
        Next
        Chiama(forma, "scrivilogerrori", "Elfipa", Now.AddDays(1), "Lettura", "ERROR - domani")
        ' Elfipa keeps one row per day (today's and tomorrow's), while both Fucili writes are
        ' kept.
        Assert.Equal({Codice & " Elfipa ERROR - Elfipa", Codice & " Elfipa ERROR - domani", Codice & " Fucili ERROR - Fucili", Codice & " Fucili ERROR - Fucili"},
                     MyRighe("select CodiceSocieta, Operazione, Esito from logerrorigglive order by Operazione, Id", "impostazioni").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        Assert.Empty(Banco.Lista(forma))
    End Sub

    <Fact>
    Public Sub Log_remoto_in_errore_solo_una_riga_in_lista()
        Svuota()
        Dim forma = NuovaForma()
        ' Renaming the table makes the remote write fail. Finally renames it back for the other
        ' tests.
        Live("rename table logerrorigglive to logerrori_spento", "impostazioni")
        Try
            Chiama(forma, "scrivilogerrori", "Fucili", Now, "Lettura", "ERROR - giù")
        Finally
            Live("rename table logerrori_spento to logerrorigglive", "impostazioni")
        End Try
        Dim righe = Banco.Lista(forma)
        ' A failed remote write adds exactly one list row and does not log its own failure again.
        Assert.Single(righe)
        Assert.StartsWith("Log Errori | ", righe(0))
        Assert.Contains(" | Scrittura log su db remoto | ERROR - ", righe(0))
    End Sub
End Class
