Imports System.Data.OleDb
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports System.IO
Imports System.Text
Imports iText.Kernel.Pdf
Imports iText.Kernel.Geom
Imports iText.Layout

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the shooting order of squads flagged in the local Jet database (batterie.Flag_Nomi =
    ''' 1) into the server tables risultatitestata and risultatiriga. Rows arrive sorted by
    ''' competition, day, field, squad and series, so a change of that key starts a new group, and
    ''' the group's old server header and rows are removed first. Every row then finds or creates
    ''' its group header. Shooter rows are gathered into one multi-row insert that is sent after the
    ''' loop, followed by the Flag_Nomi resets and odt_pdf. Any error is logged to the elaborazioni
    ''' list and the error log, and it stops the import.
    ''' </summary>
    Private Sub leggi_risultati_new()
        ' Server id of the current group's header. It comes from the header lookup or from
        ' LAST_INSERT_ID and is written into every shooter row of the group.
        Dim progressivotestata As Long
        ' Time given to headers whose batterie.Orario is empty. It starts as Nothing, which VB
        ' compares as equal to "", so the first group takes the current time.
        Dim orario As String
        Dim pettorale As Integer
        Dim connessione As String
        connessione = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim connessionerisultati As New OleDbConnection(connessione)
        Dim sql As String
        Dim begin_time As DateTime
        ' Start time, shown in the error entry if the import fails.
        begin_time = Now
        elaborazione.Text = "Importazione risultati ..."
        ' Lets the form repaint the label before the queries block the UI thread.
        Application.DoEvents()

        Dim intestazione_riga As String = ""
        ' Accumulates the VALUES tuples of every shooter row across all groups. They are sent as
        ' one insert after the loop.
        Dim righedainserire As String = ""
        Dim connectionString As String  ' usata per vb.net e mysql

        ' Pooling is off and cn stays open through the loop, so the header insert and the
        ' LAST_INSERT_ID query below run in the same server session.
        connectionString = "server=db-server.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"

        Dim cn As New MySqlConnection(connectionString)
        Try

            ' The code below reads this query by position: 0 anno, 1 gara, 2 DataG, 3 Giorno, 4
            ' Campo, 5 Batteria, 6 BatteriaInternet, 7 Serie, 8 Orario, 9 Squadra, 10 MatPom, 11
            ' GruppoFinaleISSF, 12 Progressivo, 13 Reiscrizione, 14-17 N_Posizione1/2/3/F, 18-21
            ' Pettorale1/2/3/F, 22 piattelliserie, and flag_stato last. DataG is data_inizio +
            ' giorno - 1, so day 1 is the start date. A shooter joins a squad when any of its six
            ' progressivo/reiscrizione pairs matches.
            sql = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno,  batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet," & vbNewLine & _
             "        batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1, iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF, iscrizioni.Pettorale1, iscrizioni.Pettorale2, iscrizioni.Pettorale3, iscrizioni.PettoraleF, programma.piattelliserie, batterie.flag_stato" & vbNewLine & _
             "        From programma, batterie, iscrizioni Where" & vbNewLine & _
             "        programma.Anno = batterie.anno And programma.Gara = batterie.gara And" & vbNewLine & _
             "        programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And" & vbNewLine & _
             "        ((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or" & vbNewLine & _
             "        (batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or" & vbNewLine & _
             "        (batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or" & vbNewLine & _
             "        (batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or" & vbNewLine & _
             "        (batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or" & vbNewLine & _
             "        (batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione)) " & vbNewLine & _
             vbNewLine & _
             "        And batterie.flag_nomi = 1 and                                                                                                     " & vbNewLine & _
             "          (programma.Data_Inizio >=#" & prepara_data_now(datameno2) & "# and programma.Data_fine <= #" & prepara_data_now(data2) & "#) " & vbNewLine & _
             "        order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"

            Dim ds As New DataSet
            Dim da As New OleDbDataAdapter
            Dim cmd As New OleDbCommand
            cmd.Connection = connessionerisultati
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            da.SelectCommand = cmd
            ' Fill opens and closes the Jet connection by itself.
            da.Fill(ds, "programma")

            ' With nothing flagged, the method returns before touching the server, so no headers
            ' are deleted and odt_pdf is not run.
            If Not ds.Tables(0).Rows.Count > 0 Then
                Exit Sub
            End If

            ' leggi_iscrizioni runs only when there is something to import.
            leggi_iscrizioni()


            cn.Open()
            Dim ordinamento As Integer

            Dim anno As Integer = 0
            Dim gara As String = ""
            Dim giorno As Integer = 0
            Dim campo As String = ""
            Dim batteria As Integer = 0
            Dim serie As String = ""
            Dim squadra As String = ""
            Dim RisultatiRigaDB As String
            ' Parameters of the final multi-row insert. parametro_riga names them @r0, @r1 and so
            ' on, in the order their placeholders are written into righedainserire.
            Dim parametririghe As New List(Of MySqlParameter)
            ' Flag_Nomi resets, run once the rows are on the server.
            Dim azzeramenti As New List(Of OleDbCommand)

            For ordinamento = 0 To ds.Tables(0).Rows.Count - 1
                If cn.State = ConnectionState.Closed Then cn.Open()

                ' Group key test on the same six fields the query sorts by, so each group is
                ' opened once. The starting values 0 and "" make the first row open a group.
                If anno <> ds.Tables(0).Rows(ordinamento)(0) _
                    Or gara <> ds.Tables(0).Rows(ordinamento)(1).ToString _
                    Or giorno <> ds.Tables(0).Rows(ordinamento)(3) _
                    Or campo <> ds.Tables(0).Rows(ordinamento)(4).ToString _
                    Or batteria <> ds.Tables(0).Rows(ordinamento)(5) _
                    Or serie <> ds.Tables(0).Rows(ordinamento)(7).ToString Then

                    anno = ds.Tables(0).Rows(ordinamento)(0)
                    gara = ds.Tables(0).Rows(ordinamento)(1).ToString
                    giorno = ds.Tables(0).Rows(ordinamento)(3)
                    campo = ds.Tables(0).Rows(ordinamento)(4).ToString
                    batteria = ds.Tables(0).Rows(ordinamento)(5)
                    serie = ds.Tables(0).Rows(ordinamento)(7).ToString

                    ' Later groups keep the previous time. When the squad changes and that time is
                    ' still the current minute, the minute goes up by one, for example 14.05
                    ' becomes 14.06. This gives squads imported in the same minute distinct times.
                    If orario = "" Then
                        orario = Microsoft.VisualBasic.Right("00" & Now.TimeOfDay.Hours.ToString, 2) & "." & Microsoft.VisualBasic.Right("00" & Now.TimeOfDay.Minutes.ToString, 2)
                    Else
                        If squadra <> ds.Tables(0).Rows(ordinamento)(9).ToString And orario = Microsoft.VisualBasic.Right("00" & Now.TimeOfDay.Hours.ToString, 2) & "." & Microsoft.VisualBasic.Right("00" & Now.TimeOfDay.Minutes.ToString, 2) Then
                            orario = Microsoft.VisualBasic.Left(orario, 2) & "." & Microsoft.VisualBasic.Right("00" & Val(Microsoft.VisualBasic.Right(orario, 2) + 1).ToString, 2)
                        End If
                    End If

                    ' Finds headers already on the server for this group. Series A, B and Q are
                    ' left out, so their headers and rows survive, while every other series is
                    ' rebuilt from scratch.
                    sql = "select progressivo from risultatitestata where Anno = @anno and "
                    sql = sql & " Gara = @gara and "
                    sql = sql & " DataG = @datag and "
                    sql = sql & " Giorno = @giorno and "
                    sql = sql & " Campo = @campo and "
                    sql = sql & " Batteria = @batteria and "
                    sql = sql & " Serie = @serie and (Serie <> 'A' and Serie <> 'B' and Serie <> 'Q')"
                    Dim adattatore As New MySqlDataAdapter
                    adattatore.SelectCommand = New MySqlCommand(sql, cn)
                    aggiungi_parametri_testata(adattatore.SelectCommand, ds.Tables(0).Rows(ordinamento))
                    Dim tabellarisultati As New DataTable
                    adattatore.Fill(tabellarisultati)
                    ' Rows are removed before their headers, so no risultatiriga row is left
                    ' pointing at a removed Progressivo. The ids come from the server query and
                    ' are concatenated as numbers.
                    If tabellarisultati.Rows.Count > 0 Then
                        For indice As Integer = 0 To tabellarisultati.Rows.Count - 1
                            sql = "delete from risultatiriga where Progressivo = " & tabellarisultati.Rows(indice)(0).ToString
                            Dim comando As New MySqlCommand(sql, cn)
                            comando.ExecuteNonQuery()
                        Next

                        For indice As Integer = 0 To tabellarisultati.Rows.Count - 1
                            sql = "delete from risultatitestata where Progressivo = " & tabellarisultati.Rows(indice)(0).ToString
                            Dim comando As New MySqlCommand(sql, cn)
                            comando.ExecuteNonQuery()
                        Next


                    End If
                    'inserimento delle testate
                End If

                ' The counter is zero-based, so the first row shows 0 of N.
                elaborazione.Text = "Importazione risultati " & ordinamento.ToString & " di " & ds.Tables(0).Rows.Count.ToString


                ' Runs for every row, without the A/B/Q filter. The first row of a rebuilt group
                ' finds nothing and inserts the header. The later rows of that group find it, and
                ' A/B/Q rows reuse the header kept above.
                sql = "select progressivo from risultatitestata where Anno = @anno and "
                sql = sql & " Gara = @gara and "
                sql = sql & " DataG = @datag and "
                sql = sql & " Giorno = @giorno and "
                sql = sql & " Campo = @campo and "
                sql = sql & " Batteria = @batteria and "
                sql = sql & " Serie = @serie"
                Dim adattatore2T As New MySqlDataAdapter
                adattatore2T.SelectCommand = New MySqlCommand(sql, cn)
                aggiungi_parametri_testata(adattatore2T.SelectCommand, ds.Tables(0).Rows(ordinamento))
                Dim tabellarisultatiT As New DataTable
                adattatore2T.Fill(tabellarisultatiT)
                If tabellarisultatiT.Rows.Count = 0 Then
                    ' Parameters @t0 to @t11 follow query columns 0 to 11 in order, and a comma
                    ' goes after each one except index 11.
                    sql = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                    Dim comando As New MySqlCommand
                    For indice As Integer = 0 To 11
                        Dim valore As Object
                        ' DataG goes through convertidata and an empty GruppoFinaleISSF becomes 0.
                        ' An empty Orario takes the computed orario, and an empty BatteriaInternet
                        ' takes Batteria (column 5). The other columns are sent as text.
                        If indice = 2 Then
                            valore = convertidata(ds.Tables(0).Rows(ordinamento)(indice).ToString)
                        Else
                            If indice = 11 Then
                                valore = IIf(ds.Tables(0).Rows(ordinamento)(indice).ToString = "", 0, ds.Tables(0).Rows(ordinamento)(indice))
                            Else
                                If indice = 8 Then
                                    If ds.Tables(0).Rows(ordinamento)(indice).ToString = "" Then
                                        valore = orario
                                    Else
                                        If indice = 6 Then
                                            valore = ds.Tables(0).Rows(ordinamento)(5).ToString
                                        Else
                                            valore = ds.Tables(0).Rows(ordinamento)(indice).ToString
                                        End If
                                    End If
                                Else
                                    If indice = 6 Then
                                        If ds.Tables(0).Rows(ordinamento)(indice).ToString = "" Then
                                            valore = ds.Tables(0).Rows(ordinamento)(indice - 1).ToString   'nei file di score non compare la batteria internet
                                        Else
                                            valore = ds.Tables(0).Rows(ordinamento)(indice).ToString
                                        End If
                                    Else
                                        valore = ds.Tables(0).Rows(ordinamento)(indice).ToString
                                    End If
                                End If
                            End If
                        End If
                        sql = sql & "@t" & indice.ToString & " "
                        comando.Parameters.AddWithValue("@t" & indice.ToString, valore)

                        If indice <> 11 Then sql = sql & " , "

                    Next
                    sql = sql & ")"
                    comando.CommandText = sql
                    comando.Connection = cn
                    comando.ExecuteNonQuery()

                    ' LAST_INSERT_ID is per session, so it runs on the same cn right after the
                    ' insert. If it returned no row, progressivotestata would keep the previous
                    ' group's id.
                    sql = "Select LAST_INSERT_ID()"

                    Dim adattatore2 As New MySqlDataAdapter


                    adattatore2.SelectCommand = New MySqlCommand(sql, cn)
                    Dim tabella1 As New DataTable
                    adattatore2.Fill(tabella1)
                    If tabella1.Rows.Count > 0 Then
                        progressivotestata = tabella1.Rows(0)(0)
                    End If
                    adattatore2.Dispose()
                Else
                    progressivotestata = tabellarisultatiT.Rows(0)(0)
                End If
                adattatore2T.Dispose()

                ' For a numeric series, posserie is the day (column 3), used below as a column
                ' offset. For a final (non-numeric series), it is N_PosizioneF, or 0 when null,
                ' and the bib is Pettorale1.
                Dim posserie As Integer
                If IsNumeric(ds.Tables(0).Rows(ordinamento)("serie")) Then 'risultato con serie numeriche 
                    posserie = Val(ds.Tables(0).Rows(ordinamento)(3))
                Else 'risultato di una finale
                    posserie = IIf(Not IsDBNull(ds.Tables(0).Rows(ordinamento)("n_posizionef")), ds.Tables(0).Rows(ordinamento)("n_posizionef"), 0)
                    pettorale = ds.Tables(0).Rows(ordinamento)("pettorale1")

                End If


                ' A zero posserie adds no row for this shooter, for example a final with no
                ' position. The header and the Flag_Nomi reset are still done.
                If posserie <> 0 Then

                    ' Each shooter adds one parenthesised tuple ending in " , ". Its values go
                    ' through parametro_riga, so they travel as @rN parameters of a single
                    ' command.
                    RisultatiRigaDB = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                    righedainserire = righedainserire & "(" & parametro_riga(parametririghe, progressivotestata) & " , " & parametro_riga(parametririghe, ds.Tables(0).Rows(ordinamento)(12)) & " , " & parametro_riga(parametririghe, ds.Tables(0).Rows(ordinamento)(13)) & " , "
                    If IsNumeric(ds.Tables(0).Rows(ordinamento)("serie")) Then
                        ' Day 1 reads column 14 (N_Posizione1) as Posizione and column 18
                        ' (Pettorale1) as Pettorale. Day 2 reads 13+2 = 15 and 17+2 = 19.
                        righedainserire = righedainserire & parametro_riga(parametririghe, ds.Tables(0).Rows(ordinamento)(13 + posserie)) & " , " & parametro_riga(parametririghe, ds.Tables(0).Rows(ordinamento)(17 + posserie)) & " , "
                    Else
                        righedainserire = righedainserire & parametro_riga(parametririghe, posserie) & " , " & parametro_riga(parametririghe, pettorale) & " , "
                    End If
                    ' Piattelli, TotaleBuoni, RisultatoPrecedente and TotalePiattelli start as ''
                    ' and zeros, and Flag1 to FlagS as NULL. FlagStato takes the last query
                    ' column, batterie.flag_stato.
                    righedainserire = righedainserire & "'' , 0 , 0 , 0 , "
                    righedainserire = righedainserire & " NULL , NULL ,NULL ,NULL , " & parametro_riga(parametririghe, ds.Tables(0).Rows(ordinamento)(ds.Tables(0).Columns.Count - 1).ToString) & ") "
                    righedainserire = righedainserire & " , "
                End If

                ' The Jet update that clears Flag_Nomi is only built and queued here. It runs
                ' after the server insert succeeds, so a failed import leaves the squad flagged
                ' and a later call reads it again. Several rows of one squad queue the same
                ' update; after the first one runs, Flag_Nomi = 1 matches nothing.
                sql = "Update batterie set Flag_Nomi = 0 where Flag_Nomi = 1 "
                sql = sql & " and Anno = " & """" & ds.Tables(0).Rows(ordinamento)(0).ToString & """ and "
                sql = sql & " Gara = " & ds.Tables(0).Rows(ordinamento)(1).ToString & " and "
                sql = sql & " Giorno = " & """" & ds.Tables(0).Rows(ordinamento)(3).ToString & """ and "
                sql = sql & " Batteria = " & ds.Tables(0).Rows(ordinamento)(5).ToString & " and "
                sql = sql & " Serie = " & """" & ds.Tables(0).Rows(ordinamento)(7).ToString & """ and "
                sql = sql & " Squadra = " & ds.Tables(0).Rows(ordinamento)(9).ToString & "  "


                ' Opens the Jet connection so the queued commands can execute after the loop.
                If connessionerisultati.State = ConnectionState.Closed Then connessionerisultati.Open()
                Dim comando2 As New OleDbCommand
                comando2.Connection = connessionerisultati
                comando2.CommandText = sql
                azzeramenti.Add(comando2)

                ' Remembered for the orario step, which compares the next group's squad with this
                ' one.
                squadra = ds.Tables(0).Rows(ordinamento)(9).ToString
            Next
            ' On a key clash, the existing row keeps its Piattelli, totals and Flag1 to FlagS.
            ' Only the ids, Posizione, Pettorale and FlagStato are overwritten.
            intestazione_riga = " ON DUPLICATE KEY UPDATE "
            intestazione_riga &= " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr) , Reiscrizione =  values(reiscrizione) , "
            intestazione_riga &= " Posizione =values(posizione) ,Pettorale =  values(pettorale) , "
            intestazione_riga &= " FlagStato =  values(flagstato) "
            ' No rows when every shooter's position is 0.
            If righedainserire <> "" Then
                ' Left(..., Length - 3) strips the trailing " , " after the last tuple.
                ' RisultatiRigaDB was set when the first tuple was added.
                sql = RisultatiRigaDB & Microsoft.VisualBasic.Left(righedainserire, righedainserire.Length - 3) & intestazione_riga

                If cn.State = ConnectionState.Closed Then cn.Open()
                Dim comando3 As New MySqlCommand(sql, cn)
                For Each parametro As MySqlParameter In parametririghe
                    comando3.Parameters.Add(parametro)
                Next
                comando3.ExecuteNonQuery()
            End If
            ' Flag resets run in the order they were queued, and only after the server insert.
            For Each azzeramento In azzeramenti
                azzeramento.ExecuteNonQuery()
            Next


            ' odt_pdf runs only when the whole import succeeded.
            odt_pdf()

        Catch ex As Exception
            ' The error entry is added to the list and then read back from its last item to write
            ' the error log. Both connections are closed before leaving.
            Dim aggiungioggetto As New ListViewItem
            aggiungioggetto.Text = "Ordine di tiro"
            aggiungioggetto.SubItems.Add(begin_time.ToString)
            aggiungioggetto.SubItems.Add("Importazione ordine di tiro")
            aggiungioggetto.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(aggiungioggetto)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(3).Text)
            connessionerisultati.Close()
            If cn.State = ConnectionState.Open Then cn.Close()
            Exit Sub
        End Try

        If cn.State = ConnectionState.Open Then cn.Close()
        connessionerisultati.Close()

    End Sub

    ''' <summary>
    ''' Builds a semicolon-separated file from the Jet results of numeric series 1 to 8, for
    ''' competitions running today and squads whose Flag_Nomi is 0. It then bulk-loads the file into
    ''' the server table risultati. First, the server headers of the first row's competition are
    ''' deleted. Errors are shown in a message box, and the connections are closed afterwards either
    ''' way.
    ''' </summary>
    Private Sub leggi_risultati()
        Dim connessione As String
        connessione = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim connessionerisultati As New OleDbConnection(connessione)
        Dim sql As String

        Dim righedainserire As String = ""
        Dim connectionString As String  ' usata per vb.net e mysql

        ' AllowLoadLocalInfileInPath names Application.StartupPath, the folder where the CSV below
        ' is written, so LOCAL INFILE can read the file from there.
        connectionString = "server=db-server.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;AllowLoadLocalInfileInPath=" & Application.StartupPath & ";POOLING=FALSE"

        Dim cn As New MySqlConnection(connectionString)
        Try


            ' Indices used below: 0-9 as in the shooting order query, 10-13 N_Posizione1/2/3/F,
            ' 14-17 Pettorale1/2/3/F, and 18-21 name, nation, category and qualification. Series 1
            ' to 6 then take four columns each from 22 (serie_1, Buoni, Zeri, BuoniPrec), and
            ' series 7 and 8 take three each from 46. piattelliserie and flag_stato are the last
            ' two columns.
            sql = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno,  batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet,
batterie.Serie, batterie.Orario, batterie.Squadra, iscrizioni.N_Posizione1, iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF ,iscrizioni.Pettorale1, iscrizioni.Pettorale2, iscrizioni.Pettorale3, iscrizioni.PettoraleF,  iscrizioni.Cognome_nome, iscrizioni.Nazione , iscrizioni.categoria,
 iscrizioni.qualifica ,                              
risultati.serie1_1,risultati.Buoni1, risultati.Zeri1, batterie.BuoniPrec1, risultati.serie2_1,risultati.Buoni2, risultati.Zeri2, batterie.BuoniPrec2, risultati.serie3_1,risultati.Buoni3, risultati.Zeri3, batterie.BuoniPrec3, risultati.serie4_1,
risultati.Buoni4, risultati.Zeri4, batterie.BuoniPrec4,risultati.serie5_1,risultati.Buoni5, risultati.Zeri5, batterie.BuoniPrec5,risultati.serie6_1,risultati.Buoni6, risultati.Zeri6, batterie.BuoniPrec6,
risultati.serie7_1,risultati.Buoni7, risultati.Zeri7,risultati.serie8_1,risultati.Buoni8, risultati.Zeri8,risultati.serieF_1,BuoniF, ZeriF, risultati.SerieI_1, BuoniI,ZeriI, risultati.SerieJ_1, BuoniJ, ZeriJ, risultati.SerieK_1, BuoniK, ZeriK, risultati.SerieL_1, BuoniL, ZeriL, SerieM_1, BuoniM, ZeriM, 
risultati.Totale1, risultati.totalef, otiannullato1, otiannullato2, otiannullato3, otiannullato4, otiannullato5, otiannullato6, otiannullato7, otiannullato8, otiannullato9, otiannullato10, programma.piattelliserie, batterie.flag_stato
from programma, batterie, iscrizioni, risultati where
programma.Anno = batterie.anno and Programma.Gara = batterie.gara and
programma.Anno = iscrizioni.anno and Programma.Gara = iscrizioni.gara and
programma.Anno = risultati.anno and risultati.Gara = iscrizioni.gara and
((batterie.progressivo1 = iscrizioni.progressivo and batterie.reiscrizione1 = iscrizioni.reiscrizione) or 
(batterie.progressivo2 = iscrizioni.progressivo and batterie.reiscrizione2 = iscrizioni.reiscrizione) or    
(batterie.progressivo3 = iscrizioni.progressivo and batterie.reiscrizione3 = iscrizioni.reiscrizione) or 
(batterie.progressivo4 = iscrizioni.progressivo and batterie.reiscrizione4 = iscrizioni.reiscrizione) or 
(batterie.progressivo5 = iscrizioni.progressivo and batterie.reiscrizione5 = iscrizioni.reiscrizione) or 
(batterie.progressivo6 = iscrizioni.progressivo and batterie.reiscrizione6 = iscrizioni.reiscrizione))                                                                                                        
and                                                                                                   
risultati.progressivo = iscrizioni.progressivo and risultati.reiscrizione = iscrizioni.reiscrizione and
 programma.data_inizio <= ? and programma.data_fine >= ? and batterie.flag_nomi = 0 and (batterie.serie = """ & "1" & """ or
batterie.serie = """ & "2" & """ or batterie.serie = """ & "3" & """ or batterie.serie = """ & "4" & """ or batterie.serie = """ & "5" & """ or batterie.serie = """ & "6" & """ or
batterie.serie = """ & "7" & """ or batterie.serie = """ & "8" & """)
order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie,  iscrizioni.Pettorale1, iscrizioni.Pettorale2, iscrizioni.Pettorale3, iscrizioni.pettoralef "


            Dim ds As New DataSet
            Dim da As New OleDbDataAdapter
            Dim cmd As New OleDbCommand
            cmd.Connection = connessionerisultati
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            ' The competitions running today.
            cmd.Parameters.AddWithValue("@inizio", Today)
            ' OleDb ignores the parameter names. The two values bind to the ? markers in order:
            ' data_inizio <= today and data_fine >= today.
            cmd.Parameters.AddWithValue("@fine", Today)
            da.SelectCommand = cmd
            da.Fill(ds, "programma")

            ' Only the first row's Anno and Gara are used for the delete, so headers of other
            ' competitions in the result stay on the server.
            If ds.Tables(0).Rows.Count > 0 Then
                cn.Open()

                sql = "Delete from risultatitestata where Anno = @anno  and Gara = @gara"
                Dim comando1 As New MySqlCommand(sql, cn)
                comando1.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(0)(0))
                comando1.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(0)(1))
                comando1.ExecuteNonQuery()
                ' The slashes and colons of Now.ToString become spaces because Windows file names
                ' cannot contain them.
                Dim filedoconsegnare As String = Application.StartupPath & "\" & "RISULTATI" & Now.ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                Dim file1 As FileStream = File.Create(filedoconsegnare)

                For ordinamento As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    If cn.State = ConnectionState.Closed Then cn.Open()
                    ' Each CSV line is built fresh and written before the next row.
                    righedainserire = ""
                    ' Fields 0 to 9 are written in query order, with DataG (index 2) passed
                    ' through convertidata.
                    For indicedati As Integer = 0 To 9
                        If indicedati <> 2 Then
                            righedainserire &= ds.Tables(0).Rows(ordinamento)(indicedati).ToString & ";"
                        Else
                            righedainserire &= convertidata(ds.Tables(0).Rows(ordinamento)(indicedati).ToString) & ";"
                        End If
                    Next

                    Dim batteria As String = ds.Tables(0).Rows(ordinamento)(3).ToString.Trim
                    ' posserie is the day number. With giorno 2, the next two fields are column 11
                    ' (N_Posizione2) and column 15 (Pettorale2).
                    Dim posserie As Integer = Val(batteria)
                    righedainserire &= ds.Tables(0).Rows(ordinamento)(10 + posserie - 1).ToString.Trim & ";" 'numero partecipanti della batteria
                    righedainserire &= ds.Tables(0).Rows(ordinamento)(14 + posserie - 1).ToString.Trim & ";" 'numero di serie delle batterie della categoria
                    righedainserire &= ";" ' campo mai usato
                    For indicedati As Integer = 18 To 21 ' i controlli da 18 a 21 sono tutti i campi relativi agli iscritti
                        righedainserire &= ds.Tables(0).Rows(ordinamento)(indicedati).ToString & ";"
                    Next
                    ' Series 1 to 6 take four columns each from 22, series 7 and 8 three each from 46.
                    Dim primacolonna As Integer = IIf(Val(ds.Tables(0).Rows(ordinamento)(7)) < 7, 22 + 4 * (Val(ds.Tables(0).Rows(ordinamento)(7)) - 1), 46 + 3 * (Val(ds.Tables(0).Rows(ordinamento)(7)) - 7))
                    ' Serie 3 gives 22 + 4*2 = 30, so serie3_1, Buoni3 and Zeri3 are written.
                    ' Serie 8 gives 46 + 3*1 = 49. Only three columns are taken, so BuoniPrec of
                    ' series 1 to 6 is not written.
                    For indicedati As Integer = primacolonna To primacolonna + 2
                        righedainserire &= ds.Tables(0).Rows(ordinamento)(indicedati).ToString & ";" 'colonne da 22 a 27 che danno i risultati

                    Next
                    ' Count - 2 is programma.piattelliserie. The last column, written after four
                    ' empty fields, is batterie.flag_stato.
                    Dim numerocolonne As Integer = ds.Tables(0).Columns.Count - 2
                    righedainserire &= ds.Tables(0).Rows(ordinamento)(numerocolonne).ToString & ";" ' la colonna successiva sarebbe vuota--> agg.
                    numerocolonne += 1
                    righedainserire &= ";;;;" & ds.Tables(0).Rows(ordinamento)(numerocolonne).ToString ' Totale piattelli
                    righedainserire &= System.Environment.NewLine
                    ' GetBytes returns only the encoded text, so each write appends one UTF-8
                    ' line.
                    Dim info As Byte() = New UTF8Encoding(True).GetBytes(righedainserire)
                    file1.Write(info, 0, info.Length)

                Next


                file1.Close()


                ' Inside the SQL literal the path uses forward slashes. The line terminator is the
                ' same Environment.NewLine used when writing, so each written line loads as one
                ' row.
                sql = "LOAD DATA LOW_PRIORITY LOCAL INFILE '" & filedoconsegnare.Replace("\", "/") & "' INTO TABLE risultati FIELDS TERMINATED BY ';' " & " LINES TERMINATED BY '" & System.Environment.NewLine & "' ;"
                ' A load failure is shown and swallowed here. The file stays in the startup
                ' folder.
                Try
                    If cn.State = ConnectionState.Closed Then cn.Open()
                    Dim caricamento As New MySqlCommand(sql, cn)
                    caricamento.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        connessionerisultati.Close()
        If cn.State = ConnectionState.Open Then cn.Close()

    End Sub

    ''' <summary>
    ''' Binds the seven header key parameters from query columns 0, 1, 2, 3, 4, 5 and 7, and is
    ''' shared by both header lookups. DataG goes through convertidata, and Serie is sent as text so
    ''' lettered series such as A, B or Q compare as strings.
    ''' </summary>
    Private Sub aggiungi_parametri_testata(comando As MySqlCommand, riga As DataRow)
        comando.Parameters.AddWithValue("@anno", riga(0))
        comando.Parameters.AddWithValue("@gara", riga(1))
        comando.Parameters.AddWithValue("@datag", convertidata(riga(2).ToString))
        comando.Parameters.AddWithValue("@giorno", riga(3))
        comando.Parameters.AddWithValue("@campo", riga(4))
        comando.Parameters.AddWithValue("@batteria", riga(5))
        comando.Parameters.AddWithValue("@serie", riga(7).ToString)
    End Sub

    Private Function parametro_riga(parametri As List(Of MySqlParameter), valore As Object) As String
        Dim nome As String = "@r" & parametri.Count.ToString
        parametri.Add(New MySqlParameter(nome, valore))
        Return nome
    End Function

    ''' <summary>
    ''' Runs one refresh cycle. The timer stays off while the work runs, so a tick cannot start
    ''' another cycle during the long imports (which call DoEvents). It is re-enabled only at the
    ''' end.
    ''' </summary>
    Private Sub Temporizzatore_Tick(sender As Object, e As EventArgs) Handles temporizzatore.Tick
        temporizzatore.Enabled = False
        ' After a stop through Button2 this flag is set. The next cycle then first reloads
        ' programma, iscrizioni and the ranking groups, and clears the flag.
        If oktemporizzatore Then
            ' necessari al sistema per elaborare le classifiche.
            leggi_aggiorna_programma()
            leggi_iscrizioni()
            importa_gruppi_classifiche()
            importa_gruppi_classifiche_squadre()
            oktemporizzatore = False
        End If
        ' Order matters. Shooting order headers and rows are written first, then the other result
        ' imports run. aggiorna_stato_batteria follows and copies Flag_Stato into rows that now
        ' exist.
        leggi_risultati_new()
        leggi_risultati_db()
        leggi_risultati_serie_non_numeriche()
        leggi_risultati_serie_a_b_q()
        aggiorna_stato_batteria()
        resetta_controlli()
        temporizzatore.Enabled = True
    End Sub

    ''' <summary>
    ''' Copies Batterie.Flag_Stato of the running competitions' squads into FlagStato of the live
    ''' rows under each squad's header.
    ''' </summary>
    Private Sub aggiorna_stato_batteria()
        ' Fill opens and closes the Jet connection, so only the server connection is closed below.
        Dim cn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase)
        Dim begin_time As DateTime = Now
        Dim cnMy As New MySqlConnection("server=db-server.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE")
        Try
            ' Selects every squad and series of competitions whose date range includes today.
            Dim sql As String = "select batterie.anno, batterie.gara, batterie.giorno, batterie.campo, batterie.batteria, batterie.serie, batterie.flag_stato from batterie, programma" &
                " where programma.anno = batterie.anno and programma.gara = batterie.gara and programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "#"
            Dim ds As New DataSet
            Dim da As New OleDbDataAdapter
            Dim cmd As New OleDbCommand
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            da.SelectCommand = cmd
            da.Fill(ds, "batterie")
            If ds.Tables(0).Rows.Count > 0 Then
                cnMy.Open()
                For Each riga As DataRow In ds.Tables(0).Rows
                    ' Sends one update per squad and series. Rows are joined to their header by
                    ' Progressivo and matched on the header key except DataG.
                    sql = "update risultatiriga, risultatitestata set risultatiriga.FlagStato = @stato where risultatiriga.Progressivo = risultatitestata.Progressivo" &
                        " and risultatitestata.Anno = @anno and risultatitestata.Gara = @gara and risultatitestata.Giorno = @giorno and risultatitestata.Campo = @campo" &
                        " and risultatitestata.Batteria = @batteria and risultatitestata.Serie = @serie"
                    Dim comando As New MySqlCommand(sql, cnMy)
                    comando.Parameters.AddWithValue("@stato", riga("flag_stato").ToString)
                    comando.Parameters.AddWithValue("@anno", riga(0))
                    comando.Parameters.AddWithValue("@gara", riga(1))
                    comando.Parameters.AddWithValue("@giorno", riga(2))
                    comando.Parameters.AddWithValue("@campo", riga(3))
                    comando.Parameters.AddWithValue("@batteria", riga(4))
                    comando.Parameters.AddWithValue("@serie", riga(5).ToString)
                    comando.ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            ' Errors are logged the same way as import errors. A failure skips the remaining
            ' updates of this cycle.
            Dim aggiungioggetto As New ListViewItem
            aggiungioggetto.Text = "Stato batterie"
            aggiungioggetto.SubItems.Add(begin_time.ToString)
            aggiungioggetto.SubItems.Add("Aggiornamento stato batterie")
            aggiungioggetto.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(aggiungioggetto)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(3).Text)
        End Try
        If cnMy.State = ConnectionState.Open Then cnMy.Close()
    End Sub

    ' Clears the progress label once a tick is over, as Button4 does.
    Private Sub resetta_controlli()
        elaborazione.Text = ""
    End Sub

    ''' <summary>
    ''' Toggles the four timers together, so they stay in step only if they start in the same state.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        temporizzatore.Enabled = Not temporizzatore.Enabled
        timerfast.Enabled = Not timerfast.Enabled
        timerprogrammaiscrizioni.Enabled = Not timerprogrammaiscrizioni.Enabled
        timerclassifiche.Enabled = Not timerclassifiche.Enabled

        Dim aggiungioggetto As New ListViewItem
        ' Stopping enables Button3 to Button5 and sets oktemporizzatore, so the next start reloads
        ' the base tables. Starting disables those buttons while the timers run.
        If temporizzatore.Enabled = False Then
            Button2.Text = "Start!"
            aggiungioggetto.Text = "Stop service"
            aggiungioggetto.SubItems.Add(Now.ToString)
            aggiungioggetto.SubItems.Add("Stoppato GG Live")
            aggiungioggetto.SubItems.Add("SUCCESS")
            elaborazioni.Items.Add(aggiungioggetto)
            Button3.Enabled = True
            ' azzero il flag per caricare la tabella programma
            oktemporizzatore = True
            Button4.Enabled = True
            Button5.Enabled = True
        Else
            Button2.Text = "Stop!"
            aggiungioggetto.Text = "Start service"
            aggiungioggetto.SubItems.Add(Now.ToString)
            aggiungioggetto.SubItems.Add("Avviato GG Live")
            aggiungioggetto.SubItems.Add("SUCCESS")
            elaborazioni.Items.Add(aggiungioggetto)
            Button3.Enabled = False
            Button4.Enabled = False
            Button5.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Uses the same pattern as Temporizzatore_Tick: the timer is disabled while programma and the
    ''' ranking groups reload, then re-enabled.
    ''' </summary>
    Private Sub timerprogrammaiscrizioni_Tick(sender As Object, e As EventArgs) Handles timerprogrammaiscrizioni.Tick
        timerprogrammaiscrizioni.Enabled = False
        leggi_aggiorna_programma()
        importa_gruppi_classifiche()
        importa_gruppi_classifiche_squadre()
        timerprogrammaiscrizioni.Enabled = True

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Application.Exit()


    End Sub

End Class
