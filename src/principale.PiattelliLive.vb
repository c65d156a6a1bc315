' Copies live target scores into the remote MySQL results database. For each competition in the
' local Jet database whose date window covers the current time, the code walks its active squads,
' reads each squad's line-up, then each shooter's target string, and rewrites the matching
' risultatiriga row. leggi_ep0001_mysql reads line-ups from a local MySQL EP0001 database,
' leggi_ep0001_mdb reads them from a Jet file, and leggi_elfipa runs the Jet variant with every EP
' read pointed at XPath. Within a run, one DataSet holds the queried tables under per-competition,
' per-squad and per-position names, and one OleDbCommand and adapter are repointed from query to
' query. The series length PiattelliSerie is fixed by the first result row found, and target
' strings are reduced to '1', '0' and blanks and counted before each update. Any exception ends
' the whole run and is recorded as a single error row in the elaborazioni list.
Imports MySql.Data.MySqlClient
Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Line-ups always come from the local MySQL EP0001 database. Results come from the same
    ''' database when GloEPMode is not 0, and from one of the two EP Jet files otherwise.
    ''' </summary>
    Private Sub leggi_ep0001_mysql()
        Dim aprimdb As String
        Dim aprimdbep As String
        Dim aprimdbepc As String
        Dim str As String
        ' Three Jet connection strings: the main programme database, which serves only programma
        ' and BATTERIE, and two EP files. GloEP001C decides between the two EP files when results
        ' are read from Jet.
        aprimdb = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        aprimdbep = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBaseEp
        aprimdbepc = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & XDataBaseEpC
        ' Never opened explicitly; each OleDbDataAdapter.Fill opens it when it is closed and
        ' closes it again afterwards.
        Dim Conn As New OleDb.OleDbConnection(aprimdb)
        ' mysql
        Dim conngg As New MySql.Data.MySqlClient.MySqlConnection("server=db-server.example;database=" & generale.codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE")
        ' Captured once at the start, so an error row shows when the run began, not when it
        ' failed.
        Dim xoral As Date = Now
        Try
            ' This is opened explicitly because ExecuteNonQuery needs an open connection, while the
            ' adapters' Fill calls open and close their own. A server out of reach is an error line
            ' too, and the next tick tries again.
            conngg.Open()

            ' Shared by the whole run: "programma", then "programma0", "programma1"… per
            ' competition, then "programmaepc1" to "programmaepc6" per shooter position.
            Dim ds As New DataSet
            Dim myAdapter As New OleDb.OleDbDataAdapter

            Dim myCommand As New OleDb.OleDbCommand
            Dim lstr As String
            ' Competitions whose window includes the current moment, both ends inclusive; the date
            ' text comes from generale.prepara_data_now and is wrapped in Jet's # delimiters.
            str = "select * from programma where programma.data_inizio <= #" & generale.prepara_data_now(Now) &
            "# and programma.data_fine >= #" & generale.prepara_data_now(Now) & "#"

            myCommand.Connection = Conn
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = str
            myAdapter.SelectCommand = myCommand
            ' Being the first table filled, "programma" becomes ds.Tables(0), which the loops
            ' below read as the competition list; its column 0 is used as the year and column 1 as
            ' the competition number.
            myAdapter.Fill(ds, "programma")
            ' Stays 0 until the first result row of the run is found, then holds 25 or 50 for all
            ' later shooters and competitions.
            Dim PiattelliSerie As Integer = 0
            Dim xcampo As String
            Dim xbatteria As String
            If ds.Tables(0).Rows.Count > 0 Then
                For xindseq = 0 To ds.Tables(0).Rows.Count - 1 Step +1
                    ' The counter is zero-based, so with three competitions the label reads "0 di
                    ' 3" for the first one.
                    elaborazione.Text = "Importazione piattelli " & xindseq.ToString & " di " & ds.Tables(0).Rows.Count.ToString

                    ' ANNO is compared as quoted text and GARA as a bare number. Only squads with
                    ' FLAG_STATO=1 are taken, ordered by squad and series.
                    lstr = "SELECT * FROM BATTERIE WHERE " _
                                & "ANNO='" & ds.Tables(0).Rows(xindseq).Item(0).ToString() & "' AND GARA=" & ds.Tables(0).Rows(xindseq).Item(1).ToString()
                    lstr = lstr & " AND FLAG_STATO=1 ORDER BY BATTERIA, SERIE"

                    ' Reset on every competition because the Jet result branch below moves the
                    ' shared command to an EP connection.
                    myCommand.Connection = Conn
                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandText = lstr
                    myAdapter.SelectCommand = myCommand
                    ' Each competition gets its own table name inside a fresh DataSet, so no
                    ' clearing is needed here.
                    myAdapter.Fill(ds, "programma" & xindseq.ToString)

                    ' One BATTERIE row per squad; its column 2 serves as the day, and its numbered
                    ' columns carry per-position data for up to six shooters.
                    For xprov = 0 To ds.Tables("programma" & xindseq.ToString).Rows.Count - 1 Step +1

                        Dim xNomi As String = ""

                        ' Line-up lookup for the squad's day, field and squad, all concatenated as
                        ' bare numbers.
                        xNomi = "SELECT * FROM NOMI WHERE " _
                            & "GARA=" & ds.Tables(0).Rows(xindseq).Item(1).ToString & " AND GIORNO=" & ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item(2).ToString
                        xNomi = xNomi & " AND N_CAMPO=" & ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Campo").ToString & " AND BATTERIA=" & ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Batteria").ToString

                        ' mdb ep0001 è in locale per forza
                        Dim conngg1 As New MySql.Data.MySqlClient.MySqlConnection("server=localhost;database=EP0001;user id=epuser;password=<password>;port=3306;SslMode=none;UseCompression=True")
                        Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter()
                        Adapter.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(xNomi, conngg1)
                        Dim Table As New DataTable()

                        Adapter.Fill(Table)

                        ' A squad with no line-up row is skipped with no update at all.
                        If Table.Rows.Count > 0 Then

                            ' Only the first line-up row is read. Field and squad numbers are
                            ' taken from it, not from the BATTERIE row, and are held as strings
                            ' for the queries below.
                            xcampo = Table.Rows(0).Item("N_Campo")
                            xbatteria = Table.Rows(0).Item("Batteria")
                            ' Default discipline for the squad, replaced per shooter by the first
                            ' two characters of Specialita when a result row has one.
                            Dim xdisc As String = Table.Rows(0).Item("Disc")
                            ' Six positions per squad. The same index selects PettoraleN in the
                            ' line-up and BuoniPrecN, ProgressivoN and ReiscrizioneN in the squad
                            ' row, and it becomes Posizione in the update.
                            For xindice3 = 1 To 6 Step +1
                                Dim xpiattelli As String = ""
                                Dim xbuoni As Integer = 0
                                Dim xcerchi As Integer = 0
                                Dim xtotalep As Integer = 0
                                Dim xprec As Integer = 0
                                Dim xpett As Integer = 0
                                ' A blank bib leaves xpett at 0, and the position is then skipped.
                                If Table.Rows(0).Item("Pettorale" & xindice3).ToString.Trim <> "" Then
                                    xpett = Table.Rows(0).Item("Pettorale" & xindice3)
                                End If
                                If xpett > 0 Then
                                    ' A blank previous result is written as 0.
                                    If ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("BuoniPrec" & xindice3).ToString.Trim <> "" Then
                                        xprec = ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("BuoniPrec" & xindice3)
                                    End If
                                    Dim CicloStatoRisultati As Boolean = (ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Flag_Stato") = 2 And ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Flag_Risultati") = 1)
                                    ' verifica se esiste un record nella tabella risultati
                                    Dim xppiatt As String = ""
                                    ' Result row for this shooter; field, squad, competition and
                                    ' bib are concatenated, while only the series goes in as a
                                    ' parameter.
                                    lstr = "SELECT * FROM RISULTATI WHERE " _
                                                & "N_Campo=" & xcampo & " AND BATTERIA=" & xbatteria
                                    lstr = lstr & " AND Gara=" & ds.Tables(0).Rows(xindseq).Item(1).ToString _
                                        & " AND Pettorale=" & xpett.ToString & " AND SERIE=@serie"

                                    ' GloEPMode 0 reads results from a Jet EP file; any other
                                    ' value reads them from the local MySQL connection already
                                    ' used for the line-up.
                                    If GloEPMode = 0 Then
                                        Dim xaprimdb As String
                                        ' GloEP001C = 1 picks the XDataBaseEpC file; any other
                                        ' value picks xDataBaseEp.
                                        If GloEP001C = 1 Then
                                            xaprimdb = aprimdbepc

                                        Else
                                            xaprimdb = aprimdbep

                                        End If
                                        ' A fresh Jet connection per shooter; the shared command
                                        ' is pointed at it, which is why the BATTERIE query resets
                                        ' the connection before it runs.
                                        Dim ConnEP As New OleDb.OleDbConnection(xaprimdb)
                                        myCommand.Connection = ConnEP
                                        myCommand.CommandType = CommandType.Text
                                        myCommand.CommandText = lstr
                                        myCommand.Parameters.Clear()
                                        ' Jet binds parameters by position, so this single value
                                        ' fills the one @serie marker regardless of its name.
                                        myCommand.Parameters.AddWithValue("@serie", Table.Rows(0).Item("Serie").ToString)
                                        myAdapter.SelectCommand = myCommand
                                        ' Emptied first: Fill adds to a table of the same name, left by the previous squad.
                                        If ds.Tables.Contains("programmaepc" & xindice3) Then ds.Tables("programmaepc" & xindice3).Clear()
                                        myAdapter.Fill(ds, "programmaepc" & xindice3)
                                        ' Cleared again so that the next reuse of the shared
                                        ' command, for BATTERIE, carries no leftover parameter.
                                        myCommand.Parameters.Clear()
                                        If ds.Tables("programmaepc" & xindice3).Rows.Count > 0 Then
                                            If ds.Tables("programmaepc" & xindice3).Rows(0).Item("Specialita").ToString <> "" Then
                                                ' Only the first two characters count: a Specialita
                                                ' beginning with "DT" gives xdisc = "DT".
                                                xdisc = Microsoft.VisualBasic.Left(CStr(ds.Tables("programmaepc" & xindice3).Rows(0).Item("Specialita")), 2)
                                            End If
                                            ' This set-up only fires while PiattelliSerie is still
                                            ' 0, so the first result row of the whole run decides
                                            ' the value: 50 for DT, 25 for anything else.
                                            If PiattelliSerie = 0 And xdisc = "DT" Then
                                                PiattelliSerie = 50
                                            End If
                                            If PiattelliSerie = 0 Then
                                                PiattelliSerie = 25
                                            End If

                                            If ds.Tables("programmaepc" & xindice3).Rows(0).Item("Piattelli").ToString <> "" Then
                                                ' Raw target string, one character per target; it
                                                ' stays empty when the column is blank or no result
                                                ' row exists.
                                                xppiatt = ds.Tables("programmaepc" & xindice3).Rows(0).Item("Piattelli")
                                            End If
                                        End If
                                        ConnEP.Close()
                                    Else
                                        ' mysql
                                        Dim data As New MySql.Data.MySqlClient.MySqlDataAdapter()
                                        ' Uses conngg1, so results come from the same local EP0001
                                        ' database as the line-up.
                                        data.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(lstr, conngg1)
                                        data.SelectCommand.Parameters.AddWithValue("@serie", Table.Rows(0).Item("Serie").ToString)
                                        Dim rilev As New DataTable()

                                        data.Fill(rilev)

                                        If rilev.Rows.Count > 0 Then
                                            If rilev.Rows(0).Item("Specialita").ToString <> "" Then
                                                xdisc = Microsoft.VisualBasic.Left(CStr(rilev.Rows(0).Item("Specialita")), 2)
                                            End If
                                            If PiattelliSerie = 0 And xdisc = "DT" Then
                                                PiattelliSerie = 50
                                            End If
                                            If PiattelliSerie = 0 Then
                                                PiattelliSerie = 25
                                            End If
                                            If rilev.Rows(0).Item("Piattelli").ToString <> "" Then
                                                xppiatt = rilev.Rows(0).Item("Piattelli")
                                            End If
                                        End If
                                        ' fine mysql 
                                    End If

                                    xbuoni = 0
                                    xcerchi = 0

                                    ' Pads the target string so every position up to PiattelliSerie
                                    ' can be read. Mid past the end returns an empty string, which
                                    ' the loop also turns into a blank.
                                    If Len(xppiatt) < PiattelliSerie Then
                                        xppiatt = xppiatt + Space(PiattelliSerie - Len(xppiatt))
                                    End If
                                    Dim xtot1 As String = ""
                                    ' A run that started at 25 switches to 50 at the first DT
                                    ' shooter and stays at 50 for every later shooter, whatever
                                    ' their discipline.
                                    If PiattelliSerie = 25 And xdisc = "DT" Then
                                        PiattelliSerie = 50
                                    End If
                                    Dim xppiatt1 As String = ""
                                    Dim xpiatt As String = ""
                                    ' Example with PiattelliSerie 25 and "1102" read: padded with
                                    ' 21 blanks, the loop builds "110" plus 22 blanks, giving
                                    ' xbuoni 2 and xcerchi 1.
                                    For xnpiatt = 1 To PiattelliSerie Step +1
                                        xpiatt = Mid(xppiatt, xnpiatt, 1)

                                        ' Any character other than '1' or '0' becomes a blank but
                                        ' keeps its position, so the rebuilt string stays aligned
                                        ' with target numbers.
                                        If xpiatt <> "1" And xpiatt <> "0" Then
                                            xpiatt = " "
                                        End If
                                        xppiatt1 = " "
                                        If xpiatt = "2" Then
                                            xpiatt = " "
                                        End If
                                        If xpiatt = "1" Then
                                            xppiatt1 = "1"
                                            xbuoni = xbuoni + 1
                                        End If
                                        If xpiatt = "0" Then
                                            xppiatt1 = "0"
                                            xcerchi = xcerchi + 1
                                        End If
                                        ' One character is appended per pass, so xtot1 ends
                                        ' exactly PiattelliSerie characters long.
                                        xtot1 = xtot1 + xppiatt1
                                    Next
                                    xpiattelli = xtot1
                                    ' Blanks are not counted, so the total is the number of
                                    ' targets shot so far, not the series length.
                                    xtotalep = xbuoni + xcerchi
                                    ' Writes only when at least one target is a hit or a miss. An
                                    ' empty or all-blank result, including the no-result-row case,
                                    ' leaves the remote row untouched.
                                    If xpiattelli.Trim <> "" Then
                                        ' Looks up the remote result header for this competition,
                                        ' day, field, squad and series.
                                        str = "Select progressivo " & "From risultatitestata where " _
                                                   & "Anno = @anno and Gara = @gara and Giorno = @giorno"
                                        str = str & " and campo = @campo and Batteria = @batteria and Serie = @serie"


                                        ' lettura risultato mysql
                                        Dim dataG1 As New MySql.Data.MySqlClient.MySqlDataAdapter()
                                        dataG1.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(str, conngg)
                                        ' The year comes from the clock, not from the programma
                                        ' row's year column.
                                        dataG1.SelectCommand.Parameters.AddWithValue("@anno", Now.Date.Year)
                                        dataG1.SelectCommand.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(xindseq).Item(1))
                                        dataG1.SelectCommand.Parameters.AddWithValue("@giorno", ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item(2))
                                        dataG1.SelectCommand.Parameters.AddWithValue("@campo", xcampo)
                                        dataG1.SelectCommand.Parameters.AddWithValue("@batteria", xbatteria)
                                        dataG1.SelectCommand.Parameters.AddWithValue("@serie", Table.Rows(0).Item("Serie").ToString)
                                        Dim tableG1 As New DataTable()

                                        ' conngg is already open, so Fill leaves it open for the
                                        ' update below.
                                        dataG1.Fill(tableG1)
                                        ' fine mysql
                                        If tableG1.Rows.Count > 0 Then

                                            ' If several headers match, only the first returned
                                            ' one is updated.
                                            Dim xprog As Long = tableG1.Rows(0).Item(0)
                                            ' Rewrites the target string, hits, previous result
                                            ' and targets shot of one line, matched by header,
                                            ' entry number, re-entry and position.
                                            str = "update risultatiriga set Piattelli = @piattelli" _
                                                & ", TotaleBuoni = @buoni , RisultatoPrecedente = @prec , "
                                            str = str & "TotalePiattelli = @totale where Progressivo = @prog and ProgressivoIscr = @iscr" _
                                                & " and Reiscrizione = @reiscr and Posizione = @pos"

                                            ' aggiornamento riga
                                            Dim XMComm As New MySql.Data.MySqlClient.MySqlCommand(str, conngg)
                                            XMComm.Parameters.AddWithValue("@piattelli", xpiattelli)
                                            XMComm.Parameters.AddWithValue("@buoni", xbuoni)
                                            XMComm.Parameters.AddWithValue("@prec", xprec)
                                            XMComm.Parameters.AddWithValue("@totale", xtotalep)
                                            XMComm.Parameters.AddWithValue("@prog", xprog)
                                            ' Entry number and re-entry come from the BATTERIE row
                                            ' at the same position index as the bib.
                                            XMComm.Parameters.AddWithValue("@iscr", ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Progressivo" & xindice3))
                                            XMComm.Parameters.AddWithValue("@reiscr", ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Reiscrizione" & xindice3))
                                            XMComm.Parameters.AddWithValue("@pos", xindice3)
                                            ' If no line matches, zero rows change and no error is
                                            ' raised.
                                            XMComm.ExecuteNonQuery()
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' Closed per squad, whether or not a line-up was found.
                        conngg1.Close()

                    Next

                Next
            End If

            ' Skipped on an exception, which is why the Catch closes it as well.
            Conn.Close()
        Catch ex As Exception
            ' Any exception, from any competition, squad or shooter, stops the rest of the run;
            ' updates already executed stay in place.
            Dim xlista As New ListViewItem

            With xlista
                ' Columns: source, start time of the run, fixed description, then the exception
                ' message.
                .Text = "EP0001"
                .SubItems.Add(xoral.ToString)
                .SubItems.Add("Lettura risultati da elfipa mdb")
                .SubItems.Add("ERROR - " & ex.Message)
                elaborazioni.Items.Add(xlista)
            End With
            Conn.Close()
        End Try
        ' Runs on both the normal and the error path, so the remote connection is released after
        ' every run.
        conngg.Close()
    End Sub

    ''' <summary>
    ''' Same processing as leggi_ep0001_mysql, except that squad line-ups come from the Jet file at
    ''' xDataBaseEp instead of the local MySQL database. MySQL EP0001 is only used for results, when
    ''' GloEPMode is not 0. For "Elfipa" both line-ups and results come from the database at XPath.
    ''' </summary>
    Private Sub leggi_ep0001_mdb(Optional operazione As String = "EP0001")
        Dim aprimdb As String
        Dim aprimdbep As String
        Dim aprimdbepc As String
        ' Case-sensitive comparison: only the exact text "Elfipa" switches the method to XPath.
        Dim elfipa As Boolean = (operazione = "Elfipa")

        Dim str As String

        aprimdb = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        ' With Elfipa, both EP strings name XPath, so the GloEP001C choice below opens the same
        ' file either way.
        aprimdbep = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & IIf(elfipa, XPath, xDataBaseEp)
        aprimdbepc = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & IIf(elfipa, XPath, XDataBaseEpC)

        Dim Conn As New OleDb.OleDbConnection(aprimdb)

        ' mysql
        Dim conngg As New MySql.Data.MySqlClient.MySqlConnection("server=db-server.example;database=" & generale.codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE")

        ' Start time of the run, used for the error row and the remote error log.
        Dim xoral As Date = Now
        Try
            ' Opened explicitly because ExecuteNonQuery needs an open connection; a connection
            ' failure is logged as any other.
            conngg.Open()

            Dim ds As New DataSet
            Dim myAdapter As New OleDb.OleDbDataAdapter

            Dim myCommand As New OleDb.OleDbCommand
            Dim lstr As String
            str = "select * from programma where programma.data_inizio <= #" _
            & generale.prepara_data_now(Now) &
            "# and programma.data_fine >= #" & generale.prepara_data_now(Now) & "#"

            myCommand.Connection = Conn
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = str
            myAdapter.SelectCommand = myCommand
            ' Filled first, so it is ds.Tables(0), the competition list read by the loops below.
            myAdapter.Fill(ds, "programma")
            ' Fixed by the first result row of the run, like its counterpart in
            ' leggi_ep0001_mysql.
            Dim PiattelliSerie As Integer = 0
            Dim xcampo As String
            Dim xbatteria As String
            If ds.Tables(0).Rows.Count > 0 Then
                For xindseq = 0 To ds.Tables(0).Rows.Count - 1 Step +1
                    elaborazione.Text = "Importazione piattelli " & xindseq.ToString & " di " & ds.Tables(0).Rows.Count.ToString
                    ' Lets the label repaint and pending window messages run between competitions;
                    ' other handlers of the form can execute at this point.
                    Application.DoEvents()
                    lstr = "SELECT * FROM BATTERIE WHERE " _
                                & "ANNO='" & ds.Tables(0).Rows(xindseq).Item(0).ToString() & "' AND GARA=" & ds.Tables(0).Rows(xindseq).Item(1).ToString
                    lstr = lstr & " AND FLAG_STATO=1 ORDER BY BATTERIA, SERIE"

                    myCommand.Connection = Conn
                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandText = lstr
                    myAdapter.SelectCommand = myCommand
                    ' One table per competition index, unique within this run's DataSet.
                    myAdapter.Fill(ds, "programma" & xindseq.ToString)

                    For xprov = 0 To ds.Tables("programma" & xindseq.ToString).Rows.Count - 1 Step +1

                        Dim xNomi As String = ""
                        xNomi = "SELECT * FROM NOMI WHERE " _
                            & "GARA=" & ds.Tables(0).Rows(xindseq).Item(1).ToString & " AND GIORNO=" & ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item(2).ToString
                        xNomi = xNomi & " AND N_CAMPO=" & ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Campo").ToString _
                                & " AND BATTERIA=" & ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Batteria").ToString

                        ' Line-up connection for this squad; the Jet result branch later repoints
                        ' the shared command elsewhere, and the next squad sets it back here.
                        Dim ConnEP As New OleDb.OleDbConnection(aprimdbep)
                        myCommand.Connection = ConnEP
                        myCommand.CommandType = CommandType.Text
                        myCommand.CommandText = xNomi
                        myAdapter.SelectCommand = myCommand
                        ' Emptied first: Fill adds to a table of the same name, left by the previous competition.
                        If ds.Tables.Contains("programmaep" & xprov) Then ds.Tables("programmaep" & xprov).Clear()
                        ' Named by squad index, so the same name recurs for every competition and
                        ' needs the clearing above.
                        myAdapter.Fill(ds, "programmaep" & xprov)

                        If ds.Tables("programmaep" & xprov).Rows.Count > 0 Then
                            ' Only the first line-up row is used; field and squad numbers come
                            ' from it and feed both the result and header queries.
                            xcampo = ds.Tables("programmaep" & xprov).Rows(0).Item("N_Campo")
                            xbatteria = ds.Tables("programmaep" & xprov).Rows(0).Item("Batteria")
                            Dim xdisc As String = ds.Tables("programmaep" & xprov).Rows(0).Item("Disc")


                            ' Positions 1 to 6; the index links PettoraleN, BuoniPrecN,
                            ' ProgressivoN and ReiscrizioneN and becomes Posizione in the update.
                            For xindice3 = 1 To 6 Step +1
                                Dim xpiattelli As String = ""
                                Dim xbuoni As Integer = 0
                                Dim xcerchi As Integer = 0
                                Dim xtotalep As Integer = 0
                                Dim xprec As Integer = 0
                                Dim xpett As Integer = 0
                                ' A blank bib leaves 0 and skips the position.
                                If ds.Tables("programmaep" & xprov).Rows(0).Item("Pettorale" & xindice3).ToString.Trim <> "" Then
                                    xpett = ds.Tables("programmaep" & xprov).Rows(0).Item("Pettorale" & xindice3)
                                End If
                                If xpett > 0 Then
                                    If ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("BuoniPrec" & xindice3).ToString.Trim <> "" Then
                                        xprec = ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("BuoniPrec" & xindice3)
                                    End If
                                    Dim CicloStatoRisultati As Boolean = (ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Flag_Stato") = 2 And ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Flag_Risultati") = 1)
                                    ' verifica se esiste un record nella tabella risultati
                                    Dim xppiatt As String = ""
                                    ' Same result query as the MySQL variant; only the series is a
                                    ' parameter.
                                    lstr = "SELECT * FROM RISULTATI WHERE N_Campo=" & xcampo.ToString & " AND BATTERIA=" & xbatteria.ToString & " AND Gara=" & ds.Tables(0).Rows(xindseq).Item(1).ToString & " AND Pettorale=" & xpett.ToString & " AND SERIE=@serie"

                                    ' Elfipa always reads results from Jet at XPath; otherwise
                                    ' GloEPMode 0 means Jet and any other value means local MySQL.
                                    If GloEPMode = 0 Or elfipa Then
                                        Dim xaprimdb As String
                                        If GloEP001C = 1 Then
                                            xaprimdb = aprimdbepc
                                        Else
                                            xaprimdb = aprimdbep

                                        End If
                                        ' A separate connection, so ConnEP stays available for the
                                        ' close at the end of the squad.
                                        Dim ConnEP001C As New OleDb.OleDbConnection(xaprimdb)

                                        myCommand.Connection = ConnEP001C
                                        myCommand.CommandType = CommandType.Text
                                        myCommand.CommandText = lstr
                                        myCommand.Parameters.Clear()
                                        ' The series comes from the first line-up row and is
                                        ' passed as text.
                                        myCommand.Parameters.AddWithValue("@serie", ds.Tables("programmaep" & xprov).Rows(0).Item("Serie").ToString)
                                        myAdapter.SelectCommand = myCommand
                                        ' Emptied first: Fill adds to a table of the same name, left by the previous squad.
                                        If ds.Tables.Contains("programmaepc" & xindice3) Then ds.Tables("programmaepc" & xindice3).Clear()
                                        myAdapter.Fill(ds, "programmaepc" & xindice3)
                                        ' Cleared so the next squad's line-up query, run through
                                        ' the same command, carries no parameter.
                                        myCommand.Parameters.Clear()
                                        If ds.Tables("programmaepc" & xindice3).Rows.Count > 0 Then
                                            If ds.Tables("programmaepc" & xindice3).Rows(0).Item("Specialita").ToString <> "" Then
                                                ' The first two characters of Specialita replace the
                                                ' line-up discipline for this shooter.
                                                xdisc = Microsoft.VisualBasic.Left(CStr(ds.Tables("programmaepc" & xindice3).Rows(0).Item("Specialita")), 2)
                                            End If
                                            ' PiattelliSerie is fixed by the first result row of the
                                            ' whole run and carries over to later shooters and
                                            ' competitions.
                                            If PiattelliSerie = 0 And xdisc = "DT" Then
                                                PiattelliSerie = 50
                                            End If
                                            If PiattelliSerie = 0 Then
                                                PiattelliSerie = 25
                                            End If

                                            If ds.Tables("programmaepc" & xindice3).Rows(0).Item("Piattelli").ToString <> "" Then
                                                xppiatt = ds.Tables("programmaepc" & xindice3).Rows(0).Item("Piattelli")
                                            End If
                                        End If
                                        ConnEP001C.Close()
                                    Else
                                        ' mysql mdb EP0001 in locale
                                        Dim conngg1 As New MySql.Data.MySqlClient.MySqlConnection("server=localhost;database=EP0001;user id=epuser;password=<password>;port=3306;SslMode=none;UseCompression=True")
                                        Dim data As New MySql.Data.MySqlClient.MySqlDataAdapter()
                                        data.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(lstr, conngg1)
                                        data.SelectCommand.Parameters.AddWithValue("@serie", ds.Tables("programmaep" & xprov).Rows(0).Item("Serie").ToString)
                                        Dim rilev As New DataTable()

                                        data.Fill(rilev)

                                        If rilev.Rows.Count > 0 Then
                                            If rilev.Rows(0).Item("Specialita").ToString <> "" Then
                                                xdisc = Microsoft.VisualBasic.Left(CStr(rilev.Rows(0).Item("Specialita")), 2)
                                            End If
                                            If PiattelliSerie = 0 And xdisc = "DT" Then
                                                PiattelliSerie = 50
                                            End If
                                            If PiattelliSerie = 0 Then
                                                PiattelliSerie = 25
                                            End If
                                            If rilev.Rows(0).Item("Piattelli").ToString <> "" Then
                                                xppiatt = rilev.Rows(0).Item("Piattelli")
                                            End If
                                        End If
                                        ' fine mysql mdb EP0001 in locale
                                    End If

                                    xbuoni = 0
                                    xcerchi = 0

                                    ' Example: with a series of 25 and "1101" read, 21 blanks are
                                    ' added so every position can be read.
                                    If Len(xppiatt) < PiattelliSerie Then
                                        xppiatt = xppiatt + Space(PiattelliSerie - Len(xppiatt))
                                    End If
                                    Dim xtot1 As String = ""
                                    ' Once switched to 50 for a DT shooter, PiattelliSerie stays
                                    ' 50 for the rest of the run.
                                    If PiattelliSerie = 25 And xdisc = "DT" Then
                                        PiattelliSerie = 50
                                    End If
                                    Dim xppiatt1 As String = ""
                                    Dim xpiatt As String = ""
                                    ' Each pass keeps a '1' (hit) or '0' (miss) and turns anything
                                    ' else into a blank, so the rebuilt string is PiattelliSerie
                                    ' characters long.
                                    For xnpiatt = 1 To PiattelliSerie Step +1
                                        xpiatt = Mid(xppiatt, xnpiatt, 1)

                                        If xpiatt <> "1" And xpiatt <> "0" Then
                                            xpiatt = " "
                                        End If
                                        xppiatt1 = " "

                                        If xpiatt = "2" Then
                                            xpiatt = " "
                                        End If
                                        If xpiatt = "1" Then
                                            xppiatt1 = "1"
                                            xbuoni = xbuoni + 1
                                        End If
                                        If xpiatt = "0" Then
                                            xppiatt1 = "0"
                                            xcerchi = xcerchi + 1
                                        End If
                                        xtot1 = xtot1 + xppiatt1
                                    Next
                                    xpiattelli = xtot1
                                    ' Hits plus misses: the number of targets shot so far.
                                    xtotalep = xbuoni + xcerchi
                                    ' Nothing is written unless at least one target is a hit or a
                                    ' miss.
                                    If xpiattelli.Trim <> "" Then
                                        str = "Select progressivo " & "From risultatitestata where " _
                                                   & "Anno = @anno and Gara = @gara and Giorno = @giorno"
                                        str = str & " and campo = @campo and Batteria = @batteria and Serie = @serie"

                                        ' lettura risultato mysql
                                        Dim dataG1 As New MySql.Data.MySqlClient.MySqlDataAdapter()
                                        dataG1.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(str, conngg)
                                        ' Year from the clock, not from the programma row.
                                        dataG1.SelectCommand.Parameters.AddWithValue("@anno", Now.Date.Year)
                                        dataG1.SelectCommand.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(xindseq).Item(1))
                                        dataG1.SelectCommand.Parameters.AddWithValue("@giorno", ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item(2))
                                        dataG1.SelectCommand.Parameters.AddWithValue("@campo", xcampo)
                                        dataG1.SelectCommand.Parameters.AddWithValue("@batteria", xbatteria)
                                        dataG1.SelectCommand.Parameters.AddWithValue("@serie", ds.Tables("programmaep" & xprov).Rows(0).Item("Serie").ToString)
                                        Dim tableG1 As New DataTable()

                                        ' conngg is already open, so Fill leaves it open for the
                                        ' update.
                                        dataG1.Fill(tableG1)
                                        ' fine mysql
                                        If tableG1.Rows.Count > 0 Then

                                            ' First matching header only; with no header the
                                            ' update is skipped.
                                            Dim xprog As Long = tableG1.Rows(0).Item(0)
                                            str = "update risultatiriga set Piattelli = @piattelli" _
                                                & ", TotaleBuoni = @buoni , RisultatoPrecedente = @prec , "
                                            str = str & "TotalePiattelli = @totale where Progressivo = @prog and ProgressivoIscr = @iscr" _
                                                & " and Reiscrizione = @reiscr and Posizione = @pos"

                                            ' aggiornamento riga
                                            Dim XMComm As New MySql.Data.MySqlClient.MySqlCommand(str, conngg)
                                            XMComm.Parameters.AddWithValue("@piattelli", xpiattelli)
                                            XMComm.Parameters.AddWithValue("@buoni", xbuoni)
                                            XMComm.Parameters.AddWithValue("@prec", xprec)
                                            XMComm.Parameters.AddWithValue("@totale", xtotalep)
                                            XMComm.Parameters.AddWithValue("@prog", xprog)
                                            ' Entry number and re-entry for this position come
                                            ' from the BATTERIE row.
                                            XMComm.Parameters.AddWithValue("@iscr", ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Progressivo" & xindice3))
                                            XMComm.Parameters.AddWithValue("@reiscr", ds.Tables("programma" & xindseq.ToString).Rows(xprov).Item("Reiscrizione" & xindice3))
                                            XMComm.Parameters.AddWithValue("@pos", xindice3)
                                            ' A line that does not exist yields zero affected
                                            ' rows, not an error.
                                            XMComm.ExecuteNonQuery()
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' Closed per squad.
                        ConnEP.Close()
                    Next

                Next
            End If

            ' Skipped on an exception; the Catch closes it instead.
            Conn.Close()
        Catch ex As Exception
            Dim xlista As New ListViewItem

            With xlista
                ' The operation name is the first column, so Elfipa failures are labelled "Elfipa"
                ' and the rest "EP0001".
                .Text = operazione
                .SubItems.Add(xoral.ToString)
                .SubItems.Add("Lettura risultati da elfipa mdb")
                ' SubItems(0) is the Text, so SubItems(2) is this description and SubItems(3) this
                ' message, which is how the log call picks them.
                .SubItems.Add("ERROR - " & ex.Message)
                elaborazioni.Items.Add(xlista)
            End With
            ' Only Elfipa errors reach the remote log, once a day.
            If elfipa Then scrivilogerrori(xlista.Text, xoral, xlista.SubItems(2).Text, xlista.SubItems(3).Text)
            Conn.Close()
        End Try
        ' Runs after both the normal and the error path.
        conngg.Close()
    End Sub

    ' Elfipa (sources F and A) lays out line-ups and targets as EP0001 does (NOMI, RISULTATI), in
    ' the database at XPath.
    Private Sub leggi_elfipa()
        ' The exact text "Elfipa" makes leggi_ep0001_mdb read line-ups and results from XPath, and
        ' log its errors remotely.
        leggi_ep0001_mdb("Elfipa")
    End Sub

End Class
