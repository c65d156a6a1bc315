' The shooting-order PDF (Button5 on a stopped service), its upload and its record.
Public Class OrdineDiTiroPdfTest
    ''' <summary>
    ''' The FTP server stores uploads here, where they are compared byte for byte with the local
    ''' PDFs.
    ''' </summary>
    Private Const Ftp As String = "/var/tmp/gglive/ftp/liveresults/odt/"

    ' Competition 2026/1: two days, two fields, twelve shooters in squads of six.
    Private Function Preparata() As principale
        Svuota()
        Gara("2026", 1)
        Jet("insert into tabspecialita values ('FO', 'Fossa Olimpica')")
        For n = 1 To 12
            ' The expression ((n - 1) Mod 6) + 1 repeats 1 to 6 in each squad of six (n = 7 gives
            ' 1). The last argument, 10 + n, is searched for in the day-1 text.
            Tiratore(1, n, "TIRATORE " & n, ((n - 1) Mod 6) + 1, 10 + n)
        Next
        Squadra(1, 1, 1, 1, "1", "09.00", {1, 2, 3, 4, 5, 6})
        Squadra(1, 1, 2, 2, "1", "09.00", {7, 8, 9, 10, 11, 12})
        Squadra(1, 2, 1, 3, "4", "09.30", {7, 8, 9, 10, 11, 12})
        ' On day 2 the two groups of shooters swap fields.
        Squadra(1, 2, 2, 4, "4", "09.30", {1, 2, 3, 4, 5, 6})
        ' The upload folder is emptied so only this test's files are compared.
        For Each file In IO.Directory.GetFiles(Ftp)
            IO.File.Delete(file)
        Next
        Dim forma = NuovaForma()
        ' The first click stops the service; in ControlliTest, stopping is what enables Button5.
        Chiama(forma, "Button2_Click", Nothing, EventArgs.Empty)
        Return forma
    End Function

    ' What a shell command prints.
    Private Function Comando(riga As String) As String
        ' Standard output is read to its end before WaitForExit, so a full pipe cannot block the
        ' child process.
        Dim processo = Process.Start(New ProcessStartInfo("bash", "-c """ & riga & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim uscita = processo.StandardOutput.ReadToEnd()
        processo.WaitForExit()
        Return uscita
    End Function

    ' The text of a day's PDF of competition 2026/gara, once the same file is on the FTP server.
    Private Function TestoPdf(gara As Integer, giorno As Integer) As String
        ' File names follow the pattern code-2026-competition-day.pdf.
        Dim pdf = Codice & "-2026-" & gara & "-" & giorno & ".pdf"
        Dim percorso = IO.Path.Combine(Application.StartupPath, pdf)
        ' The uploaded file must be identical to the local one.
        Assert.Equal(IO.File.ReadAllBytes(percorso), IO.File.ReadAllBytes(Ftp & pdf))
        ' -layout keeps the columns side by side, and "-" sends the text to standard output.
        Return Comando("pdftotext -layout '" & percorso & "' -")   ' the PDF library here has no text extraction
    End Function

    Private Function Registrati(gara As Integer) As String()
        ' Returns "day file" for each PDF recorded for this club and competition, in day order.
        Return MyRighe("select Giorno, Pdf from storicopdfodt where CodiceSocieta = '" & Codice & "' and Anno = 2026 and Gara = " & gara & " order by Giorno", "impostazioni").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & r(1).ToString).ToArray()
    End Function

    <Fact>
    Public Sub Pdf_per_giorno_caricato_e_registrato()
        Dim forma = Preparata()
        Chiama(forma, "Button5_Click", Nothing, EventArgs.Empty)
        For giorno = 1 To 2
            Dim testo = TestoPdf(1, giorno)
            For n = 1 To 12
                ' A space is appended to the text and to the name so "TIRATORE 1 " cannot match
                ' inside "TIRATORE 10".
                Assert.Contains("TIRATORE " & n & " ", testo & " ")
                ' Day 1 shows 10 + n and day 2 shows 110 + n; for example, shooter 3 shows 13,
                ' then 113.
                Assert.Contains(If(giorno = 1, 10 + n, 110 + n).ToString, testo)
            Next
            Assert.Contains("Campo 1", testo)
            Assert.Contains("Campo 2", testo)
        Next
        Assert.Equal({"1 " & Codice & "-2026-1-1.pdf", "2 " & Codice & "-2026-1-2.pdf"}, Registrati(1))
        ' The only list row is the one left by the stop click in Preparata.
        Assert.Single(Banco.Lista(forma))
    End Sub

    ' A second running competition whose squads are in other series than the first's.
    ' Either may come first: each day's PDF of each holds its own shooters.
    <Fact>
    Public Sub Due_gare_ognuna_con_le_sue_serie()
        Dim forma = Preparata()
        Gara("2026", 2)
        For n = 1 To 6
            Tiratore(2, n, "SECONDO " & n, n, 50 + n)
        Next
        Squadra(2, 1, 1, 1, "A", "10.00", {1, 2, 3, 4, 5, 6})
        Squadra(2, 2, 1, 2, "B", "10.00", {1, 2, 3, 4, 5, 6})
        Chiama(forma, "Button5_Click", Nothing, EventArgs.Empty)
        Assert.Single(Banco.Lista(forma))
        For giorno = 1 To 2
            Dim prima = TestoPdf(1, giorno), seconda = TestoPdf(2, giorno)
            Assert.Contains("TIRATORE 12", prima)
            Assert.DoesNotContain("SECONDO", prima)
            For n = 1 To 6
                Assert.Contains("SECONDO " & n & " ", seconda & " ")
                ' The second competition shows 50 + n on day 1 and 150 + n on day 2.
                Assert.Contains(If(giorno = 1, 50 + n, 150 + n).ToString, seconda)
            Next
            Assert.DoesNotContain("TIRATORE", seconda)
        Next
        Assert.Equal({"1 " & Codice & "-2026-1-1.pdf", "2 " & Codice & "-2026-1-2.pdf"}, Registrati(1))
        Assert.Equal({"1 " & Codice & "-2026-2-1.pdf", "2 " & Codice & "-2026-2-2.pdf"}, Registrati(2))
    End Sub

    ' A competition whose second day has no squads yet.
    <Fact>
    Public Sub Un_giorno_senza_batterie_non_ferma_gli_altri()
        Dim forma = Preparata()
        Gara("2026", 2)
        Tiratore(2, 1, "SECONDO 1", 1, 51)
        ' Competition 2 has squads only on day 1, so it gets no day-2 PDF or record, while
        ' competition 1 still gets both.
        Squadra(2, 1, 1, 1, "A", "10.00", {1})
        Chiama(forma, "Button5_Click", Nothing, EventArgs.Empty)
        Assert.Single(Banco.Lista(forma))
        Assert.Contains("SECONDO 1", TestoPdf(2, 1))
        Assert.Equal({"1 " & Codice & "-2026-1-1.pdf", "2 " & Codice & "-2026-1-2.pdf"}, Registrati(1))
        Assert.Equal({"1 " & Codice & "-2026-2-1.pdf"}, Registrati(2))
    End Sub

    ' Six fields, five on the first page and the sixth on the second, each with its own series at
    ' each time.
    <Fact>
    Public Sub Sei_campi_su_due_pagine()
        Dim forma = Preparata()
        ' The Preparata squads are removed, leaving only six one-shooter squads on day 1.
        Jet("delete from batterie")
        For campo = 1 To 6
            Squadra(1, 1, campo, campo, "1", If(campo = 6, "09.30", "09.00"), {campo})
        Next
        Chiama(forma, "Button5_Click", Nothing, EventArgs.Empty)
        ' pdftotext separates pages with a form feed, character 12.
        Dim pagine = TestoPdf(1, 1).Split(ChrW(12))
        Assert.Contains("Campo 5", pagine(0))
        Assert.DoesNotContain("Campo 6", pagine(0))
        ' One row of the first page's table: the 09.00 squads of fields 1 to 5.
        Assert.Contains(pagine(0).Split(ChrW(10)), Function(riga) Text.RegularExpressions.Regex.Matches(riga, "Orario: 09\.00, Serie: 1").Count = 5)
        Assert.Contains("TIRATORE 6", pagine(1))
        Assert.Contains("Orario: 09.30, Serie: 1", pagine(1))
        Assert.DoesNotContain("Orario: 09.00, Serie: 1", pagine(1))
    End Sub

    <Fact>
    Public Sub Ftp_spento_una_riga_in_lista_e_nessun_record()
        Dim forma = Preparata()
        ' pgrep -f finds the FTP server by the script name on its command line.
        Dim pid = Comando("pgrep -f ftps.py").Trim()
        ' The /proc cmdline holds the arguments separated by NUL. The final NUL is trimmed before
        ' splitting so the server can be restarted with the same arguments.
        Dim avvio = IO.File.ReadAllText("/proc/" & pid & "/cmdline").TrimEnd(ChrW(0)).Split(ChrW(0))
        ' The one-second sleep gives the server time to exit before the click.
        Comando("kill " & pid & "; sleep 1")
        Try
            Chiama(forma, "Button5_Click", Nothing, EventArgs.Empty)
        Finally
            ' Restarted in Finally so later tests have an FTP server even if the click throws.
            Process.Start(New ProcessStartInfo(avvio(0), String.Join(" ", avvio.Skip(1))) With {.UseShellExecute = False, .RedirectStandardError = True})
        End Try
        ' Skip(1) drops the stop row. One error row is expected for each of the two days.
        Dim errori = Banco.Lista(forma).Skip(1).ToList()
        Assert.Equal(2, errori.Count)
        Assert.All(errori, Sub(riga) Assert.StartsWith("PDF Ordine di tiro | ", riga))
        Assert.All(errori, Sub(riga) Assert.Contains("| ERROR - ", riga))
        ' A failed upload leaves no record.
        Assert.Empty(MyRighe("select * from storicopdfodt", "impostazioni").Rows)
        ' The pause gives the restarted server time to come up.
        Comando("sleep 1")
    End Sub
End Class
