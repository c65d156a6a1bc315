Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Text
Imports System.IO
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Security.Permissions
Imports iText.IO
Imports iText.Kernel
Imports iText.Layout
Imports iText.Layout.Element
Imports System.DirectoryServices
Imports System.Net.Mail
Imports iText.Kernel.Pdf
Imports iText.Kernel.Font
Imports iText.IO.Font.Constants
Imports System.Net.WebResponse

Partial Public Class principale
    Inherits System.Windows.Forms.Form


    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        ' The name joins the startup folder, a fixed prefix and the current year, month, day,
        ' hour, minute and second with no zero padding, so month 3 and day 7 come out as "37".
        ' File.Create replaces any file that already has the same name.
        Dim LogFileCreation As FileStream = File.Create(Application.StartupPath & "\" & "Report Log GG Live - " & Today.Year.ToString().Trim & Today.Month.ToString.Trim() & Today.Day.ToString.Trim & Hour(Now).ToString.Trim & Minute(Now).ToString.Trim & Second(Now).ToString.Trim & ".csv")
        ' A header row with four semicolon-separated column names that match the four subitems
        ' written per list row below. GetBytes writes no byte-order mark, so the file starts
        ' directly with the header text.
        Dim LogFileContent As Byte() = New UTF8Encoding(True).GetBytes("Operazione; Data e Ora Operazione; Descrizione; Esito;" & Environment.NewLine)
        LogFileCreation.Write(LogFileContent, 0, LogFileContent.Length)

        ' Each list row becomes one CSV line. Every item needs at least four subitems (indexes 0
        ' to 3) or indexing throws. Only subitems 1 to 3 are trimmed, and every line ends with a
        ' trailing semicolon.
        For i As Integer = 0 To elaborazioni.Items.Count - 1 Step +1

            Dim LogFileContent1 As Byte() = New UTF8Encoding(True).GetBytes(elaborazioni.Items(i).SubItems(0).Text & ";" & elaborazioni.Items(i).SubItems(1).Text.Trim & ";" & elaborazioni.Items(i).SubItems(2).Text.Trim & ";" & elaborazioni.Items(i).SubItems(3).Text.Trim & ";" & Environment.NewLine)
            LogFileCreation.Write(LogFileContent1, 0, LogFileContent1.Length)

        Next

        ' Closing the stream flushes the buffered bytes to disk. The status label then shows the
        ' folder, not the full file name.
        LogFileCreation.Close()
        elaborazione.Text = "File Log creato in: " & Application.StartupPath
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' Runs the four import routines one after another in this fixed order. The status label is
        ' cleared only after all four have returned.
        leggi_aggiorna_programma()
        importa_gruppi_classifiche()
        importa_gruppi_classifiche_squadre()
        leggi_risultati_new()
        elaborazione.Text = ""
    End Sub
    Private Sub principale_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd

    End Sub


    Sub CreateContextMenu()
        ' Builds a tray menu with a single "Exit" entry and attaches it to the notify icon. This
        ' lets the application be ended while the form is hidden in the tray.
        Dim cm As New ContextMenu()
        Dim item As MenuItem = New MenuItem("Exit")
        cm.MenuItems.Add(item)
        NotifyIcon1.ContextMenu = cm
        ' The handler is attached after the item is added to the menu. Choosing Exit closes the
        ' form instead of just restoring it.
        AddHandler item.Click, AddressOf menuItem_Click
    End Sub

    Private Sub menuItem_Click(sender As Object, e As EventArgs)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Undoes what principale_Resize does on minimize: it shows the form, hides the tray icon, sets
    ''' the window back to Normal and puts the form back in the taskbar.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Show()
        NotifyIcon1.Visible = False
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True


    End Sub

    Private Sub principale_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Minimizing sends the form to the tray: the form is hidden and the icon shown.
        ' WindowState is set to Minimized again, so the form stays minimized until the
        ' double-click handler restores it to Normal.
        If Me.WindowState = FormWindowState.Minimized Then
            Call Me.Hide()
            NotifyIcon1.Visible = True
            Me.WindowState = FormWindowState.Minimized
            Me.ShowInTaskbar = False
        End If
    End Sub


    Private Sub wd_Tick(sender As Object, e As EventArgs) Handles wd.Tick
        ' Each timer tick checks the processing list for new rows to announce in the tray balloon.
        LeggiWatchDog()
    End Sub

    ' List rows already shown in the tray balloon.
    Private righewatchdog As Integer

    ' Shows the newest list row in the tray balloon when the list has grown since the last look.
    Private Sub LeggiWatchDog()
        ' Only growth past the last seen count triggers a balloon, and only the newest row is
        ' shown. From 4 seen rows to 7, just row index 6 appears and rows 4 and 5 are skipped. If
        ' the list is cleared, nothing shows again until it grows past the old count.
        If elaborazioni.Items.Count > righewatchdog Then
            righewatchdog = elaborazioni.Items.Count
            With elaborazioni.Items(righewatchdog - 1)
                ' The balloon text is the first column plus subitems 2 and 3, the description and
                ' the result. Each row therefore needs at least four subitems.
                NotifyIcon1.BalloonTipText = .Text & " - " & .SubItems(2).Text & " - " & .SubItems(3).Text
            End With
            ' The balloon is requested for 5000 milliseconds.
            NotifyIcon1.ShowBalloonTip(5000)
        End If
    End Sub


    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Builds the firing-order PDFs for the programmed competitions and uploads each one.
        odt_pdf()

    End Sub

    ''' <summary>
    ''' For each competition in the date window, and for each of its days, this builds a grid of
    ''' time slots and shooters in dtxg. It prints the grid as a landscape A4 PDF, uploads the file
    ''' by FTP and records its name in a MySQL table. Upload or database errors are logged per day
    ''' and the loop goes on; any other error ends the whole run with a single log row.
    ''' </summary>
    Private Sub odt_pdf()
        ' A Jet OLE DB connection to the database file named by xDataBase. Every query below goes
        ' through the data adapter's Fill, which opens and closes the connection itself when it
        ' finds it closed.
        Dim StringaConnessioneLocale As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim cnLocale As New OleDbConnection(StringaConnessioneLocale)
        Dim sql As String
        ' Taken once per run, so every error row logged during this run carries the same
        ' timestamp.
        Dim dataora As DateTime = Now
        Dim i As Integer
        Dim dtInizio As DateTime
        Dim dtfine As DateTime

        Try
            Dim ds1 As New DataSet
            Dim da1 As New OleDbDataAdapter
            Dim cmd As New OleDbCommand
            ' Column order matters, because the rows are later read by index: 0 Anno, 1 Gara, 2
            ' Denominazione1, 3 Nome_Societa, 4 the specialty description, 5 data_inizio, 6
            ' data_fine.
            sql = "Select Anno, Gara, Denominazione1, Nome_Societa,tabspecialita.descrizione, data_inizio, data_fine "
            sql = sql & "from Programma, tabspecialita  "
            ' Only programme rows with Gara_scorrere equal to "N" and a start date between
            ' datameno2 and data2, both limits included, are taken. The dates are turned into Jet
            ' #...# literals by generale.prepara_data_now.
            sql = sql & "where Gara_scorrere = " & Chr(34) & "N" & Chr(34) & " and tabspecialita.codice = programma.specialita and (programma.Data_Inizio >=#" & generale.prepara_data_now(datameno2) & "# and programma.Data_Inizio <= #" & generale.prepara_data_now(data2) & "#)"
            cmd.Connection = cnLocale
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            da1.SelectCommand = cmd
            ' This first Fill creates Tables(0). Every later Fill adds or refills a table under
            ' its own name, so Tables(0) stays the competition list for the whole run.
            da1.Fill(ds1, "programma")

            Dim gara As String
            Dim manifestazione As String
            Dim specialita As String
            Dim giorni As Long

            If ds1.Tables(0).Rows.Count > 0 Then

                For i = 0 To ds1.Tables(0).Rows.Count - 1

                    ' The variable gara takes column 3 (Nome_Societa) and manifestazione takes
                    ' column 2. Both are printed together in the page header.
                    gara = CStr(ds1.Tables(0).Rows(i).Item(3))
                    manifestazione = CStr(ds1.Tables(0).Rows(i).Item(2))
                    specialita = CStr(ds1.Tables(0).Rows(i).Item(4))
                    dtInizio = CDate(ds1.Tables(0).Rows(i).Item(5))
                    dtfine = CDate(ds1.Tables(0).Rows(i).Item(6))
                    ' giorni is the whole-day gap between start and end. A start two days before
                    ' the end gives giorni = 2 and days k = 1, 2, 3. If the end is before the
                    ' start, the loop does not run.
                    giorni = DateDiff(DateInterval.Day, dtInizio, dtfine)

                    ' A new grid for each competition. It is rebuilt for every day of that
                    ' competition, so each PDF holds one day only.
                    Dim dtxg As New DataTable

                    For k As Long = 1 To giorni + 1

                        ' Picks the lowest serie value among that day's batterie rows. If the day
                        ' has no rows, xseri keeps its initial value and the later queries filter
                        ' on that same value.
                        sql = "Select top 1 serie from batterie where anno = " & Chr(34) & ds1.Tables(0).Rows(i).Item(0).ToString & Chr(34) & " and Gara = " & ds1.Tables(0).Rows(i).Item(1).ToString & " and giorno = " & Chr(34) & k.ToString & Chr(34) & "   order by serie"
                        cmd.Connection = cnLocale
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sql
                        da1.SelectCommand = cmd
                        ' Tables are named after the day number and are reused by the next
                        ' competition. Their rows are cleared first so that Fill does not append
                        ' to the previous competition's data.
                        If Not ds1.Tables("seriemax" & k.ToString) Is Nothing Then
                            ds1.Tables("seriemax" & k.ToString).Rows.Clear()
                        End If
                        da1.Fill(ds1, "seriemax" & k.ToString)
                        Dim xseri As String = ""

                        If ds1.Tables("seriemax" & k.ToString).Rows.Count > 0 Then
                            xseri = ds1.Tables("seriemax" & k.ToString).Rows(0).Item(0).ToString.Trim
                        End If


                        ' The field list is filtered by year, competition and series but not by
                        ' day, sorted by field. Each distinct field becomes one group of five grid
                        ' columns.
                        sql = "select distinct(campo) from batterie where anno = " & Chr(34) & ds1.Tables(0).Rows(i).Item(0).ToString & Chr(34) & " and Gara = " & ds1.Tables(0).Rows(i).Item(1).ToString & " and serie = " & Chr(34) & xseri & Chr(34) & "    order by campo"
                        cmd.Connection = cnLocale
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sql
                        da1.SelectCommand = cmd
                        If Not ds1.Tables("campi" & k.ToString) Is Nothing Then
                            ds1.Tables("campi" & k.ToString).Rows.Clear()
                            ds1.Tables("campi" & k.ToString).Columns.Clear()
                        End If
                        da1.Fill(ds1, "campi" & k.ToString)

                        Dim primacella As Long

                        ' Both branches build the same layout: "Orario" followed by five columns
                        ' per field (Campo, Tiratore, Pettorale, CatQual, Serie). With fields 1, 2
                        ' and 3 that is 16 columns, and field n starts at column 1 + 5*(n-1). The
                        ' PDF code relies on this layout.
                        If k > 1 Then
                            dtxg.Rows.Clear()
                            dtxg.Columns.Clear()
                            dtxg.Columns.Add("Orario")
                            For j = 0 To ds1.Tables("campi" & k.ToString).Rows.Count - 1 Step +1
                                dtxg.Columns.Add("Campo " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("Tiratore " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("Pettorale " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("CatQual " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("Serie " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                            Next
                        Else
                            ' On day 1 the grid was just created for this competition, so this
                            ' clear only empties a table that is already empty.
                            If i > 0 Then
                                dtxg.Rows.Clear()
                                dtxg.Columns.Clear()
                            End If
                            dtxg.Columns.Add("Orario")
                            For j = 0 To ds1.Tables("campi" & k.ToString).Rows.Count - 1 Step +1
                                dtxg.Columns.Add("Campo " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("Tiratore " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("Pettorale " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("CatQual " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                                dtxg.Columns.Add("Serie " & ds1.Tables("campi" & k.ToString).Rows(j).Item(0).ToString)
                            Next
                        End If

                        ' The distinct start times for that day and series, in ascending order.
                        ' Each one becomes one squad block in the grid.
                        sql = "Select distinct(orario) from batterie where anno = " & Chr(34) & ds1.Tables(0).Rows(i).Item(0).ToString & Chr(34) & " and Gara = " & ds1.Tables(0).Rows(i).Item(1).ToString & " and giorno = " & Chr(34) & k.ToString & Chr(34) & " and serie =" & Chr(34) & xseri & Chr(34) & "  order by orario"
                        cmd.Connection = cnLocale
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sql
                        da1.SelectCommand = cmd
                        If Not ds1.Tables("orario" & k.ToString) Is Nothing Then
                            ds1.Tables("orario" & k.ToString).Rows.Clear()
                            ds1.Tables("orario" & k.ToString).Columns.Clear()
                        End If
                        da1.Fill(ds1, "orario" & k.ToString)


                        ' Each time slot gets six grid rows, one per shooter position 1 to 6, all
                        ' stamped with the time. Three times give 18 rows, grouped as rows 0-5,
                        ' 6-11 and 12-17.
                        For l = 0 To ds1.Tables("orario" & k.ToString).Rows.Count - 1 Step +1
                            For h = 1 To 6 Step +1
                                Dim r As DataRow = dtxg.Rows.Add
                                r.Item(0) = ds1.Tables("orario" & k.ToString).Rows(l).Item(0).ToString
                            Next
                        Next


                        ' Every batterie row for the day and series, ordered by time and then by
                        ' field. Column 7 is read as the time and column 3 as the field. The
                        ' columns Serie1-6, Progressivo1-6 and Reiscrizione1-6 describe the six
                        ' positions.
                        sql = "select * from batterie where anno = " & Chr(34) & ds1.Tables(0).Rows(i).Item(0).ToString & Chr(34) & " and Gara = " & ds1.Tables(0).Rows(i).Item(1).ToString & " and giorno = " & Chr(34) & k.ToString & Chr(34) & " and serie =" & Chr(34) & xseri & Chr(34) & "   order by Orario, campo"
                        cmd.Connection = cnLocale
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sql
                        da1.SelectCommand = cmd
                        If Not ds1.Tables("batteria" & k.ToString) Is Nothing Then
                            ds1.Tables("batteria" & k.ToString).Rows.Clear()
                            ds1.Tables("batteria" & k.ToString).Columns.Clear()
                        End If
                        da1.Fill(ds1, "batteria" & k.ToString)

                        Dim rr As Integer
                        ' The search for a matching block starts at primacella, the first row of
                        ' the block found last. Batterie rows come sorted by time, so the scan
                        ' only moves forward, and rows for other fields at the same time find the
                        ' same block.
                        primacella = 0
                        For rr = 0 To ds1.Tables("batteria" & k.ToString).Rows.Count - 1 Step +1
                            ' DoEvents lets the form repaint the progress text and handle other
                            ' events, including timer ticks and clicks, while the loop runs.
                            elaborazione.Text = "PDF: Elaborazione Batteria n. " & rr.ToString & " di " & ds1.Tables("batteria" & k.ToString).Rows.Count.ToString
                            Application.DoEvents()
                            For j = primacella To dtxg.Rows.Count - 1 Step +1

                                ' The grid time and the batterie time are compared as Objects. The
                                ' first row that matches is the first of its six-row block,
                                ' because rows were added in groups of six per time.
                                If dtxg.Rows(j).Item(0) = ds1.Tables("batteria" & k.ToString).Rows(rr).Item(7) Then

                                    ' Position v fills grid row j+v-1 and reads the columns Serie
                                    ' v, Progressivo v and Reiscrizione v. For v = 3 that is the
                                    ' third row of the block.
                                    For v = 1 To 6 Step +1
                                        dtxg.Rows(j + v - 1).Item("Campo " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) = ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim
                                        ' A position counts as occupied only when its Serie value
                                        ' is neither "0" nor blank. Otherwise the Tiratore and
                                        ' Campo cells of that row are blanked.
                                        If ds1.Tables("batteria" & k.ToString).Rows(rr).Item("Serie" & v.ToString).ToString.Trim <> "0" And ds1.Tables("batteria" & k.ToString).Rows(rr).Item("Serie" & v.ToString).ToString.Trim <> "" Then
                                            ' The bib column depends on the day: day 2 reads
                                            ' pettorale2. The shooter is found by year,
                                            ' competition, progressive number and re-entry value.
                                            sql = "select cognome_nome, pettorale" & k.ToString & " , Categoria, Qualifica from iscrizioni where anno = " & Chr(34) & ds1.Tables(0).Rows(i).Item(0).ToString & Chr(34) & " and Gara = " & ds1.Tables(0).Rows(i).Item(1).ToString & " and Progressivo = " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item("Progressivo" & v.ToString).ToString & " and Reiscrizione = " & Chr(34) & ds1.Tables("batteria" & k.ToString).Rows(rr).Item("Reiscrizione" & v.ToString).ToString & Chr(34)
                                            cmd.Connection = cnLocale
                                            cmd.CommandType = CommandType.Text
                                            cmd.CommandText = sql
                                            da1.SelectCommand = cmd
                                            ' The temporary table name joins day, grid row,
                                            ' position and field. Day 1, row 12, position 3 and
                                            ' field "2" give "tiratore 112 3 2". If a table with
                                            ' that name is left from before, it is emptied before
                                            ' refilling.
                                            If Not ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) Is Nothing Then
                                                ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Rows.Clear()
                                                ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Columns.Clear()
                                            End If

                                            da1.Fill(ds1, "tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim)

                                            If ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Rows.Count > 0 Then
                                                ' The name, bib, category and series of the first
                                                ' match are copied into the field's columns of this
                                                ' shooter row.
                                                dtxg.Rows(j + v - 1).Item("Tiratore " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) = ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Rows(0).Item(0).ToString.Trim
                                                dtxg.Rows(j + v - 1).Item("Pettorale " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) = ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Rows(0).Item(1).ToString.Trim
                                                ' CatQual is the category followed by "-" and the
                                                ' qualification, unless the qualification is "SSS".
                                                ' Category "X" with qualification "Y" prints "X-Y";
                                                ' with "SSS" it prints just "X".
                                                dtxg.Rows(j + v - 1).Item("CatQual " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) = ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Rows(0).Item(2).ToString.Trim + IIf(ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Rows(0).Item(3).ToString.Trim <> "SSS", "-" & ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Rows(0).Item(3).ToString.Trim, "")
                                                ' The Serie column takes the per-position value from
                                                ' the batterie row, not xseri.
                                                dtxg.Rows(j + v - 1).Item("Serie " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) = ds1.Tables("batteria" & k.ToString).Rows(rr).Item("Serie" & v.ToString)
                                            End If
                                            ds1.Tables("tiratore " & k.ToString & j.ToString & " " & v.ToString & " " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim).Dispose()

                                        Else
                                            dtxg.Rows(j + v - 1).Item("Tiratore " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) = ""
                                            dtxg.Rows(j + v - 1).Item("Campo " & ds1.Tables("batteria" & k.ToString).Rows(rr).Item(3).ToString.Trim) = ""
                                        End If
                                        ' primacella is the block's first row j (unchanged by v),
                                        ' so the next batterie row restarts its scan from this
                                        ' same block.
                                        primacella = j
                                    Next v
                                    ' One batterie row fills exactly one block, so the scan stops
                                    ' after the first match.
                                    Exit For
                                End If

                            Next j
                        Next rr

                        ' A day with no squads yet has no page: its PDF would stop every later one.
                        If dtxg.Rows.Count = 0 Then Continue For
                        ' generazione del pdf
                        Dim pdffile As String = generale.codicelicenza & "-" & ds1.Tables(0).Rows(i).Item(0).ToString & "-" & ds1.Tables(0).Rows(i).Item(1).ToString & "-" & k.ToString & ".pdf"

                        ' The file goes into the startup folder as licence code, year, competition
                        ' and day. Competition 12 on day 2 gives "<code>-<year>-12-2.pdf", and a
                        ' later run for the same day reuses that name.
                        Dim writer As PdfWriter = New PdfWriter(Application.StartupPath & "\" & pdffile)

                        Dim pdf As PdfDocument = New PdfDocument(writer)
                        Dim document As iText.Layout.Document = New iText.Layout.Document(pdf)
                        ' iText takes the margins as top, right, bottom, left in points: no top or
                        ' bottom margin, and 36 points (half an inch) at each side.
                        document.SetMargins(0, 36, 0, 36)
                        ' The font file must exist in the startup folder. A missing file throws
                        ' outside the inner Try, so the outer handler ends the whole run.
                        Dim font As PdfFont = PdfFontFactory.CreateFont(Application.StartupPath & "\javatext.ttf")
                        '**********************************
                        'GESTIONE ROTAZIONE PAGINA
                        '**********************************

                        pdf.SetDefaultPageSize(iText.Kernel.Geom.PageSize.A4.Rotate())
                        '**********************************



                        Dim arrSeq1 As Long
                        ' The number of fields in the grid: 16 columns give (16-1)/5 = 3.
                        arrSeq1 = CLng((dtxg.Columns.Count - 1) / 5)
                        Dim k1 As Double
                        ' Each pass covers up to five fields on its own page or pages. With 12
                        ' fields, k1 takes 1, 6 and 11, giving groups of fields 1-5, 6-10 and
                        ' 11-12.
                        For k1 = 1 To (dtxg.Columns.Count - 1) / 5 Step +5
                            ' Every group after the first starts on a new page.
                            If k1 <> 1 Then
                                document.Add(New AreaBreak(iText.Layout.Properties.AreaBreakType.NEXT_PAGE))
                            End If
                            Dim t1 As Long
                            t1 = 0
                            Dim r1 As Boolean = True
                            Dim c1 As Integer = 0
                            Dim xkk As Long
                            ' xkk is the number of fields in this group. With 12 fields, k1 = 6
                            ' gives 5, and k1 = 11 gives 12-11+1 = 2.
                            If k1 + 5 <= arrSeq1 Then
                                xkk = 5
                            Else
                                xkk = CLng(arrSeq1 - k1 + 1)
                            End If
                            ' Three PDF columns per field: bib, name and category.
                            Dim table4 As Table = New Table(CInt(xkk * 3))

                            For j = 0 To dtxg.Rows.Count - 1 Step +1

                                ' t1 counts rows inside the current six-row block, and c1 counts
                                ' finished blocks. r1 = True asks for a header before the next
                                ' row.
                                t1 += 1
                                If r1 = True Then
                                    ' *****Gestione inserimento logo
                                    Dim fileSrc As String = Application.StartupPath & "\DITTA-ESEMPIO.jpg"
                                    Dim il As Single = 50
                                    ' The logo is loaded from the jpg in the startup folder each
                                    ' time a header is written. A missing file throws to the outer
                                    ' handler.
                                    Dim image As iText.Layout.Element.Image = New iText.Layout.Element.Image(iText.IO.Image.ImageDataFactory.Create(fileSrc))
                                    ' *****Fine Gestione inserimento logo
                                    If r1 = True And j <> 0 Then
                                        Dim pc1 As Cell = New Cell(1, CInt(xkk * 3)).Add(New Paragraph("==============================").SetFontSize(8))
                                        pc1.SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                        table4.AddCell(pc1)

                                        Dim pc2 As Cell = New Cell(1, CInt(xkk * 3)).Add(New Paragraph("Ditta Esempio - GestGare Software per il tiro a volo").SetFontSize(8))
                                        pc2.SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                        table4.AddCell(pc2)

                                        Dim pc3 As Cell = New Cell(1, CInt(xkk * 3)).Add(New Paragraph("Ordine di Tiro").SetFontSize(8))
                                        pc3.SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                        table4.AddCell(pc3)
                                    End If

                                    table4.SetHorizontalAlignment(iText.Layout.Properties.HorizontalAlignment.LEFT)
                                    table4.SetFont(font)
                                    table4.SetFontSize(12)
                                    ' The logo is scaled to 50 points wide in a borderless cell
                                    ' that spans all columns.
                                    Dim pc As Cell = New Cell(1, CInt(xkk * 3)).Add(image.SetWidth(il))
                                    pc.SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                    table4.AddCell(pc)


                                    ' Competition name and event on one line, with a fixed
                                    ' 10-point leading.
                                    Dim pc5 As Cell = New Cell(1, CInt(xkk * 3)).Add(New Paragraph(gara & " - " & manifestazione).SetFont(font).SetFixedLeading(10).SetFontSize(12))
                                    pc5.SetBorder(iText.Layout.Borders.Border.NO_BORDER)

                                    table4.AddCell(pc5)
                                    ' Left(..., 10) keeps the first ten characters of each date as
                                    ' formatted by the current culture. In a
                                    ' day/month/four-digit-year format that is the date without
                                    ' the time.
                                    Dim pc6 As Cell = New Cell(1, CInt(xkk * 3)).Add(New Paragraph(specialita & " , Data Inizio: " & Strings.Left(dtInizio.ToString, 10) & ", Data Fine: " & Strings.Left(dtfine.ToString, 10) & ", Giorno: " & k.ToString))
                                    pc6.SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                    table4.AddCell(pc6)
                                    Dim xkk1 As Long
                                    ' xkk1 is the last field number in the group: k1+4 for a full
                                    ' group, otherwise the last field. k1 = 11 with 12 fields
                                    ' gives 12.
                                    If k1 + 5 <= arrSeq1 Then
                                        xkk1 = k1 + 5 - 1
                                    Else
                                        xkk1 = k1 + (arrSeq1 - k1)
                                    End If
                                    For j2 As Integer = k1 To xkk1 Step +1
                                        ' Column 1+(j2-1)*5 is the "Campo n" column, so each field
                                        ' heading is its column name spanning the field's three
                                        ' PDF columns. For j2 = 2 that is column 6.
                                        Dim pc8 As Cell = New Cell(1, 3).Add(New Paragraph(dtxg.Columns(1 + ((j2 - 1) * 5)).ColumnName))
                                        table4.AddCell(pc8)
                                    Next
                                    table4.SetFontSize(8)
                                    r1 = False
                                End If

                                ' At the first row of each block, one caption per field shows the
                                ' time and the Serie of that field's position-1 row. The caption
                                ' is empty when position 1 is vacant.
                                If t1 = 1 Then
                                    Dim xkk2 As Long
                                    ' The right side reduces to arrSeq1, so this is the same test
                                    ' as the one used for xkk.
                                    If k1 + 5 <= k1 + (arrSeq1 - k1) Then
                                        xkk2 = 5
                                    Else
                                        xkk2 = CLng(arrSeq1 - k1 + 1)
                                    End If
                                    For s = 1 To xkk2 Step +1
                                        Dim p As Integer
                                        ' p is the Serie column of field k1+s-1: field 1 gives 5,
                                        ' and field 6 gives 30.
                                        p = 5 * (k1 + s - 1)
                                        Dim pc7 As Cell = New Cell(1, 3).Add(New Paragraph("Orario: " & dtxg.Rows(j).Item(0).ToString & ", Serie: " & dtxg.Rows(j).Item(p).ToString))
                                        pc7.SetBorderLeft(iText.Layout.Borders.Border.NO_BORDER)
                                        pc7.SetBorderRight(iText.Layout.Borders.Border.NO_BORDER)
                                        table4.AddCell(pc7)
                                    Next
                                End If

                                Dim xkk3 As Long
                                If k1 + 5 <= arrSeq1 Then
                                    xkk3 = 5
                                Else
                                    xkk3 = CLng(arrSeq1 - k1 + 1)
                                End If
                                ' s steps over the Campo column of each field in the group. For k1
                                ' = 6 with five fields, s runs 26, 31, 36, 41, 46.
                                For s As Integer = ((k1 - 1) * 5) + 1 To (xkk3 + k1 - 1) * 5 Step +5

                                    'table 5
                                    Dim pc12 As Cell = New Cell(1, 1).Add(New Paragraph(dtxg.Rows(j).Item(s + 2).ToString))
                                    table4.AddCell(pc12)

                                    'table 5
                                    Dim pc11 As Cell = New Cell(1, 1).Add(New Paragraph(dtxg.Rows(j).Item(s + 1).ToString))
                                    table4.AddCell(pc11)

                                    'table 5
                                    Dim pc13 As Cell = New Cell(1, 1).Add(New Paragraph(dtxg.Rows(j).Item(s + 3).ToString))

                                    table4.AddCell(pc13)
                                Next

                                ' After six rows the block is complete. Every second block sets
                                ' r1, so the header repeats every 12 rows. Four time slots (24
                                ' rows) give headers before rows 0 and 12.
                                If t1 = 6 Then
                                    t1 = 0
                                    c1 = c1 + 1

                                    If c1 = 2 Then
                                        c1 = 0
                                        r1 = True
                                    End If
                                End If

                            Next
                            ' The whole group is added as one table, and iText flows it over as
                            ' many pages as needed.
                            document.Add(table4)

                        Next k1


                        ' Closing writes the finished PDF to disk. It must come before the file is
                        ' read back for upload.
                        document.Close()
                        '*************************************************
                        'instaurazione connessione ftp
                        '************************************************
                        Dim serverFTP As System.Net.FtpWebRequest = System.Net.WebRequest.Create("ftp://live.gestgare.example/liveresults/odt/" & pdffile)
                        ' The MySQL session requires SSL, has pooling off and disables
                        ' local-infile loading. The user and password come from GloUser and
                        ' GloPsw.
                        Dim strConnBatch As String = "server=live.gestgare.example;database=impostazioni;user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
                        Dim connBatch As New MySqlConnection(strConnBatch)
                        Try
                            ' Upload uses the FTP credentials in rigasetup(10) and rigasetup(11)
                            ' over explicit TLS.
                            serverFTP.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                            serverFTP.Credentials = New System.Net.NetworkCredential(rigasetup(10), rigasetup(11))
                            serverFTP.EnableSsl = True

                            ' The whole PDF is read into memory, and its length is declared as the
                            ' upload size.
                            Dim caricaFileLoc As Byte() = File.ReadAllBytes(Application.StartupPath & "\" & pdffile)

                            serverFTP.ContentLength = caricaFileLoc.Length

                            'connessione batch
                            Using requestStream As Stream = serverFTP.GetRequestStream()
                                ' The database row is written only if writing the bytes to the FTP
                                ' stream did not throw.
                                requestStream.Write(caricaFileLoc, 0, caricaFileLoc.Length)
                                requestStream.Close()
                                connBatch.Open()
                                ' The upsert lets a rerun for the same day refresh Pdf instead of
                                ' failing when the insert hits an existing key.
                                sql = "insert into storicopdfodt (CodiceSocieta, Anno, Gara, Giorno, Pdf) Values ("
                                sql = sql & "@codicesocieta , @anno , @gara , @giorno , @pdf) ON DUPLICATE KEY UPDATE Pdf = @pdf"

                                Dim cmdc As New MySqlCommand(sql, connBatch)
                                cmdc.Parameters.AddWithValue("@codicesocieta", generale.codicelicenza)
                                cmdc.Parameters.AddWithValue("@anno", ds1.Tables(0).Rows(i).Item(0).ToString)
                                cmdc.Parameters.AddWithValue("@gara", ds1.Tables(0).Rows(i).Item(1).ToString)
                                ' The day is passed as the loop counter k, the same number used in
                                ' the file name.
                                cmdc.Parameters.AddWithValue("@giorno", k)
                                cmdc.Parameters.AddWithValue("@pdf", pdffile)

                                cmdc.ExecuteNonQuery()
                            End Using

                        Catch ex As Exception
                            ' Upload or database errors add one list row with the same four
                            ' columns that Button3 exports, and processing goes on with the next
                            ' day.
                            Dim item As New ListViewItem
                            item.Text = "PDF Ordine di tiro"
                            item.SubItems.Add(dataora.ToString)
                            item.SubItems.Add("Elaborazone PDF Ordine di tiro")
                            item.SubItems.Add("ERROR - " & ex.Message)
                            elaborazioni.Items.Add(item)

                        End Try

                        ' The connection is closed whether or not the upload and insert succeeded.
                        ' It is never open when the Open call was not reached.
                        If connBatch.State = ConnectionState.Open Then
                            connBatch.Close()
                        End If
                        '************************************************************************
                        ' end connessione batch
                        '************************************************************************

                    Next

                Next i
            End If
        Catch ex As Exception

            ' Errors outside the per-day Try (Access queries, grid building, PDF creation, or a
            ' missing font or logo) stop the whole run and leave a single list row.
            Dim itemLoc As New ListViewItem
            itemLoc.Text = "PDF Ordine di tiro"
            itemLoc.SubItems.Add(dataora.ToString)
            itemLoc.SubItems.Add("Elaborazone PDF Ordine di tiro")
            itemLoc.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(itemLoc)

        End Try
        ' Runs after both the normal and the error path, clearing the progress text and closing
        ' the Access connection.
        elaborazione.Text = ""
        cnLocale.Close()
    End Sub

End Class
