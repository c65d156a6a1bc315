Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pushes the local results of lettered series to the online MySQL database for every
    ''' competition whose date range includes today. Series whose Serie value is numeric, "A", "B"
    ''' or "Q" are left out. For each selected shooter row it finds or creates a header in
    ''' risultatitestata and adds one tuple to a single multi-row upsert into risultatiriga. After
    ''' that upsert it clears Flag_Risultati on the matching local batterie rows. Any exception adds
    ''' an entry to the elaborazioni list, logs it through scrivilogerrori, closes both connections
    ''' and leaves without resetting any flag.
    ''' </summary>
    Private Sub leggi_risultati_serie_non_numeriche()
        ' Jet OLE DB connection to the local Access file named by xDataBase; it is opened lazily,
        ' first by the adapter Fill and later explicitly for the flag resets.
        Dim strConnessione As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim olconnessione As New OleDbConnection(strConnessione)
        Dim strsql As String
        Dim dsdati2 As DataSet
        Dim adoncomand As OleDbCommand
        Dim adoncomand2 As OleDbCommand
        Dim riga As Integer
        Dim riga_progressivo As Long
        ' Captured once at start so the error entry shows when this import began, not when it
        ' failed.
        Dim data_main As DateTime = Now

        elaborazione.Text = "Importazione risultati ..."
        ' The MySQL database name is the licence code. With pooling off, every Open makes a new
        ' session, which matters for LAST_INSERT_ID below.
        Dim strconn As String = "server=results-db.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim conn As New MySqlConnection(strconn)
        Dim adocmdMySql As MySqlDataAdapter
        Dim adosqlcomand As MySqlCommand
        Dim cmdrecord As MySqlCommand
        Dim strsqlrecord As String
        Dim strupdate As String
        Dim stringa As String
        Dim stringa_riga As String
        Dim riga_data As String
        Dim i As Integer

        Try
            ' Later code reads the result by ordinal, so the select list order is a contract: 0
            ' anno, 1 gara, 2 DataG, 3 Giorno, 4 Campo, 5 batteria, 6 BatteriaInternet, 7 Serie, 8
            ' Orario, 9 Squadra, 10 MatPom, 11 GruppoFinaleISSF, 12 Progressivo, 13 reiscrizione.
            ' DataG is the actual day: a start date plus Giorno 3 minus 1 gives the third day. An
            ' entrant joins a battery through any of its six progressivoN/reiscrizioneN slots.
            ' Flag_Risultati is not part of the selection.
            strsql = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno,  batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet," & vbNewLine &
                "batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1," & vbNewLine &
                "iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF, iscrizioni.PettoraleF," & vbNewLine &
                "programma.piattelliserie, batterie.flag_stato,risultati.SerieF_1,risultati.SerieF_2, risultati.BuoniF, risultati.ZeriF, risultati.SerieI_1, " & vbNewLine &
                "risultati.SerieI_2, risultati.BuoniI, risultati.ZeriI,risultati.SerieJ_1,risultati.SerieJ_2, risultati.BuoniJ, risultati.ZeriJ," & vbNewLine &
                "risultati.SerieK_1,risultati.SerieK_2, risultati.BuoniK, risultati.ZeriK, risultati.SerieL_1, risultati.SerieL_2, risultati.BuoniL, risultati.ZeriL," & vbNewLine &
                "risultati.SerieM_1, risultati.SerieM_2, risultati.BuoniM, risultati.ZeriM, risultati.SerieS_1, risultati.SerieS_2, risultati.BuoniS, risultati.ZeriS,risultati.SerieV_1," & vbNewLine &
                "risultati.SerieV_2, risultati.BuoniV, risultati.ZeriV, iscrizioni.Pettorale1, risultati.PosizioneI, risultati.PosizioneJ, risultati.PosizioneL," & vbNewLine &
                "risultati.PosizioneK, risultati.PosizioneM, risultati.PosizioneS, risultati.PosizioneV" & vbNewLine &
                "From programma, batterie, iscrizioni, risultati Where" & vbNewLine &
                "programma.Anno = batterie.anno And programma.Gara = batterie.gara And" & vbNewLine &
                "programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And" & vbNewLine &
                "programma.Anno = risultati.anno And programma.Gara = risultati.gara And" & vbNewLine &
                "risultati.progressivo =  iscrizioni.progressivo and risultati.reiscrizione = iscrizioni.reiscrizione and" & vbNewLine &
                "((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or" & vbNewLine &
                "(batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or                     " & vbNewLine &
                "(batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or" & vbNewLine &
                "(batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or" & vbNewLine &
                "(batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or" & vbNewLine &
                "(batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione))" & vbNewLine &
                " and not isnumeric(batterie.serie)  and batterie.serie <> ""A"" and batterie.serie <> ""B"" and batterie.serie <> ""Q"" and " & vbNewLine &
                " programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "#  " & vbNewLine &
                "order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"

            dsdati2 = New DataSet
            Dim daiscr As New OleDbDataAdapter
            adoncomand = New OleDbCommand
            adoncomand.Connection = olconnessione
            adoncomand.CommandType = CommandType.Text
            adoncomand.CommandText = strsql
            daiscr.SelectCommand = adoncomand
            ' The adapter opens and closes the Jet connection itself for this read; the single
            ' result table is then reached as Tables(0).
            daiscr.Fill(dsdati2, "programma")

            ' With no matching rows nothing is sent to MySQL and no flag is touched.
            If dsdati2.Tables(0).Rows.Count > 0 Then
                ' Called only when there is something to import, and before the MySQL connection
                ' is opened.
                leggi_risultati_new()
                conn.Open()
                stringa = ""
                stringa_riga = ""
                riga_data = "00"
                Dim orario_risultato As String
                ' Builds an "HH.MM" string with both parts zero-padded by taking the last two
                ' characters. For example, 9:05 gives "009" → "09" and "005" → "05", so the result
                ' is "09.05". It is used as Orario when the battery has none.
                orario_risultato = Strings.Right(riga_data & Now.TimeOfDay.Hours.ToString, 2) & "." & Strings.Right("00" & Now.TimeOfDay.Minutes.ToString, 2)
                ' One command collects the parameters of every row; it gets its SQL text and runs
                ' only after the loop.
                adosqlcomand = New MySqlCommand()
                ' Flag_Risultati resets, run once the results are on the server.
                Dim azzeramenti As New List(Of OleDbCommand)
                For riga = 0 To dsdati2.Tables(0).Rows.Count - 1
                    ' Reopens the session if it was closed; header lookups and inserts below need
                    ' it open.
                    If conn.State = ConnectionState.Closed Then
                        conn.Open()
                    End If
                    'controllo se esiste gia'
                    elaborazione.Text = "Importazione risultati " & riga.ToString & " di " & dsdati2.Tables(0).Rows.Count.ToString
                    'parto con la grande verifica degli inserimenti 
                    strsql = "select progressivo from risultatitestata where Anno = @Anno and "
                    strsql = strsql & " Gara = @Gara and "
                    strsql = strsql & " DataG = @DataG and "
                    strsql = strsql & " Giorno = @Giorno and "
                    strsql = strsql & " Campo = @Campo and "
                    strsql = strsql & " Batteria = @Batteria and "
                    ' A header is identified by Anno, Gara, DataG, Giorno, Campo, Batteria and
                    ' Serie, so shooters of the same series share one progressivo.
                    strsql = strsql & " Serie = @Serie"

                    adocmdMySql = New MySqlDataAdapter
                    adocmdMySql.SelectCommand = New MySqlCommand(strsql, conn)
                    adocmdMySql.SelectCommand.Parameters.AddWithValue("@Anno", dsdati2.Tables(0).Rows(riga)(0))
                    adocmdMySql.SelectCommand.Parameters.AddWithValue("@Gara", dsdati2.Tables(0).Rows(riga)(1))
                    ' DataG is sent through convertidata from its string form, the same conversion
                    ' used when the header is inserted, so lookup and insert agree.
                    adocmdMySql.SelectCommand.Parameters.AddWithValue("@DataG", convertidata(dsdati2.Tables(0).Rows(riga)(2).ToString))
                    adocmdMySql.SelectCommand.Parameters.AddWithValue("@Giorno", dsdati2.Tables(0).Rows(riga)(3))
                    adocmdMySql.SelectCommand.Parameters.AddWithValue("@Campo", dsdati2.Tables(0).Rows(riga)(4))
                    adocmdMySql.SelectCommand.Parameters.AddWithValue("@Batteria", dsdati2.Tables(0).Rows(riga)(5))
                    adocmdMySql.SelectCommand.Parameters.AddWithValue("@Serie", dsdati2.Tables(0).Rows(riga)(7).ToString)
                    Dim tabellasql As New DataTable
                    adocmdMySql.Fill(tabellasql)
                    ' Creates the header only if the lookup found none. Otherwise the existing
                    ' progressivo is reused, so reruns do not duplicate headers.
                    If tabellasql.Rows.Count = 0 Then
                        ' Placeholders @p0..@p11 line up with query ordinals 0..11 and with this
                        ' column list in the same order, with MatPom feeding MattinaPomeriggio.
                        strsql = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                        cmdrecord = New MySqlCommand()
                        For i = 0 To 11
                            Select Case i
                                Case 2
                                    ' The date goes through convertidata rather than being passed
                                    ' as the raw Jet value.
                                    cmdrecord.Parameters.AddWithValue("@p" & i.ToString, convertidata(dsdati2.Tables(0).Rows(riga)(i).ToString))
                                Case 8
                                    ' An empty Orario is replaced with the current time computed
                                    ' before the loop.
                                    If dsdati2.Tables(0).Rows(riga)(i).ToString = "" Then
                                        cmdrecord.Parameters.AddWithValue("@p" & i.ToString, orario_risultato)
                                    Else
                                        cmdrecord.Parameters.AddWithValue("@p" & i.ToString, dsdati2.Tables(0).Rows(riga)(i).ToString)
                                    End If

                                Case 11
                                    ' An empty or null GruppoFinaleISSF becomes 0; otherwise the
                                    ' raw value is passed. IIf evaluates both branches, which is
                                    ' harmless here because both are simple reads.
                                    cmdrecord.Parameters.AddWithValue("@p" & i.ToString, IIf(dsdati2.Tables(0).Rows(riga)(i).ToString = "", 0, dsdati2.Tables(0).Rows(riga)(i)))

                                Case 6
                                    ' BatteriaInternet receives the batteria value (ordinal 5),
                                    ' not ordinal 6.
                                    cmdrecord.Parameters.AddWithValue("@p" & i.ToString, dsdati2.Tables(0).Rows(riga)(5).ToString)
                                Case Else
                                    cmdrecord.Parameters.AddWithValue("@p" & i.ToString, dsdati2.Tables(0).Rows(riga)(i).ToString)
                            End Select
                            ' Appends a comma after every placeholder except the last, giving
                            ' "(@p0 , @p1 … @p11 )".
                            strsql = strsql & "@p" & i.ToString & " "
                            If i <> 11 Then
                                strsql = strsql & " , "
                            End If
                        Next
                        strsql = strsql & ")"
                        cmdrecord.CommandText = strsql
                        cmdrecord.Connection = conn
                        cmdrecord.ExecuteNonQuery()
                        ' LAST_INSERT_ID is per session, so it must run on the same open
                        ' connection, right after the insert, to return the id that insert
                        ' generated.
                        strsqlrecord = "Select LAST_INSERT_ID()"
                        Dim adattatoreid As New MySqlDataAdapter
                        adattatoreid.SelectCommand = New MySqlCommand(strsqlrecord, conn)
                        Dim tabellasqlrecord2 As New DataTable
                        adattatoreid.Fill(tabellasqlrecord2)
                        If tabellasqlrecord2.Rows.Count > 0 Then
                            riga_progressivo = tabellasqlrecord2.Rows(0)(0)
                        End If
                        adattatoreid.Dispose()
                    Else
                        ' Existing header: its progressivo becomes the parent key for this
                        ' shooter's result row.
                        riga_progressivo = tabellasql.Rows(0)(0)
                    End If
                    adocmdMySql.Dispose()
                    ' A per-row prefix keeps the names unique inside the shared command; for
                    ' example, row 3 uses @r3_0..@r3_8.
                    Dim prefisso As String = "@r" & riga.ToString & "_"

                    'se serie diversa da f
                    If dsdati2.Tables(0).Rows(riga)("serie") <> "F" Then
                        ' For lettered series the position column is "posizione" plus the letter;
                        ' for example, Serie "K" reads PosizioneK. A null position skips the
                        ' result row, but the header above may already exist. A letter with no
                        ' Posizione column in the select throws and aborts the whole import via
                        ' the catch.
                        If Not IsDBNull(dsdati2.Tables(0).Rows(riga).Item("posizione" & dsdati2.Tables(0).Rows(riga)("serie"))) Then

                            ' The same column header is assigned each time a row is added; only
                            ' the VALUES part accumulates in stringa.
                            stringa_riga = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "

                            ' Tuple order: Progressivo, ProgressivoIscr, Reiscrizione, Posizione,
                            ' Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente (always
                            ' literal 0), TotalePiattelli, four NULL flags and FlagStato. Each
                            ' tuple ends in ") , ", which is trimmed once after the loop.
                            stringa = stringa & "(" & prefisso & "0 , " & prefisso & "1 , " & prefisso & "2 , "
                            stringa = stringa & prefisso & "3 , " & prefisso & "4 , "

                            stringa = stringa & " " & prefisso & "5 , " & prefisso & "6  , 0 ,  " & prefisso & "7 , "
                            stringa = stringa & " NULL , NULL ,NULL ,NULL , " & prefisso & "8) , "

                            adosqlcomand.Parameters.AddWithValue(prefisso & "0", riga_progressivo)
                            adosqlcomand.Parameters.AddWithValue(prefisso & "1", dsdati2.Tables(0).Rows(riga)(12))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "2", dsdati2.Tables(0).Rows(riga)(13))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "3", dsdati2.Tables(0).Rows(riga).Item("posizione" & dsdati2.Tables(0).Rows(riga)("serie")))
                            ' Non-final series take the bib from Pettorale1.
                            adosqlcomand.Parameters.AddWithValue(prefisso & "4", dsdati2.Tables(0).Rows(riga).Item("pettorale1"))
                            ' Piattelli is Serie<X>_1 padded with spazivuoti(25) and cut to 25
                            ' characters, followed by Serie<X>_2. For example, "1101" becomes
                            ' "1101" plus 21 spaces, then the second half.
                            adosqlcomand.Parameters.AddWithValue(prefisso & "5", Strings.Left(dsdati2.Tables(0).Rows(riga)("serie" & dsdati2.Tables(0).Rows(riga)("serie").ToString.Trim & "_1").ToString & spazivuoti(25), 25) & dsdati2.Tables(0).Rows(riga)("serie" & dsdati2.Tables(0).Rows(riga)("serie").ToString.Trim & "_2").ToString)
                            adosqlcomand.Parameters.AddWithValue(prefisso & "6", dsdati2.Tables(0).Rows(riga)("buoni" & dsdati2.Tables(0).Rows(riga)("serie").ToString.Trim))
                            ' TotalePiattelli adds zeri and buoni; for example, 21 buoni and 4
                            ' zeri give 25. Both values are late-bound Objects.
                            adosqlcomand.Parameters.AddWithValue(prefisso & "7", dsdati2.Tables(0).Rows(riga).Item("zeri" & dsdati2.Tables(0).Rows(riga)("serie")) + dsdati2.Tables(0).Rows(riga).Item("buoni" & dsdati2.Tables(0).Rows(riga)("serie")))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "8", dsdati2.Tables(0).Rows(riga)("flag_stato").ToString)
                        End If
                    Else
                        ' se serie = F
                        If Not IsDBNull(dsdati2.Tables(0).Rows(riga).Item("n_posizione" & dsdati2.Tables(0).Rows(riga)("serie"))) Then
                            ' Final series F has the same tuple layout, but the position comes
                            ' from iscrizioni.N_PosizioneF and a null there skips the row.
                            stringa_riga = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "

                            stringa = stringa & "(" & prefisso & "0 , " & prefisso & "1 , " & prefisso & "2 , "
                            stringa = stringa & prefisso & "3 , " & prefisso & "4 , "

                            stringa = stringa & " " & prefisso & "5 , " & prefisso & "6  , 0 ,  " & prefisso & "7 , "
                            stringa = stringa & " NULL , NULL ,NULL ,NULL , " & prefisso & "8) , "

                            adosqlcomand.Parameters.AddWithValue(prefisso & "0", riga_progressivo)
                            adosqlcomand.Parameters.AddWithValue(prefisso & "1", dsdati2.Tables(0).Rows(riga)(12))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "2", dsdati2.Tables(0).Rows(riga)(13))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "3", dsdati2.Tables(0).Rows(riga).Item("n_posizione" & dsdati2.Tables(0).Rows(riga)("serie")))
                            ' In the final, the bib comes from PettoraleF instead of Pettorale1.
                            adosqlcomand.Parameters.AddWithValue(prefisso & "4", dsdati2.Tables(0).Rows(riga).Item("pettoralef"))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "5", Strings.Left(dsdati2.Tables(0).Rows(riga)("serie" & dsdati2.Tables(0).Rows(riga)("serie").ToString.Trim & "_1").ToString & spazivuoti(25), 25) & dsdati2.Tables(0).Rows(riga)("serie" & dsdati2.Tables(0).Rows(riga)("serie").ToString.Trim & "_2").ToString)
                            adosqlcomand.Parameters.AddWithValue(prefisso & "6", dsdati2.Tables(0).Rows(riga)("buoni" & dsdati2.Tables(0).Rows(riga)("serie").ToString.Trim))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "7", dsdati2.Tables(0).Rows(riga).Item("zeri" & dsdati2.Tables(0).Rows(riga)("serie")) + dsdati2.Tables(0).Rows(riga).Item("buoni" & dsdati2.Tables(0).Rows(riga)("serie")))
                            adosqlcomand.Parameters.AddWithValue(prefisso & "8", dsdati2.Tables(0).Rows(riga)("flag_stato").ToString)
                        End If
                    End If
                    ' A reset is queued for each selected row, whether or not it produced a result
                    ' tuple. Only rows still at 1 are changed, matched on Anno, Gara, Giorno,
                    ' Batteria, Serie and Squadra.
                    strsqlrecord = "Update batterie set Flag_Risultati = 0 where Flag_Risultati = 1 "
                    strsqlrecord = strsqlrecord & " and Anno = ? and "
                    strsqlrecord = strsqlrecord & " Gara = ? and "
                    strsqlrecord = strsqlrecord & " Giorno = ? and "
                    strsqlrecord = strsqlrecord & " Batteria = ? and "
                    strsqlrecord = strsqlrecord & " Serie = ? and "
                    strsqlrecord = strsqlrecord & " Squadra = ?  "

                    ' Opened explicitly because the queued commands run later on this connection
                    ' and need it open then; it is closed at the end.
                    If olconnessione.State = ConnectionState.Closed Then
                        olconnessione.Open()
                    End If

                    adoncomand2 = New OleDbCommand(strsqlrecord, olconnessione)
                    ' OLE DB binds the "?" markers by position, so these six additions must stay
                    ' in the same order as the markers; the names are ignored.
                    adoncomand2.Parameters.AddWithValue("@Anno", dsdati2.Tables(0).Rows(riga)(0).ToString)
                    adoncomand2.Parameters.AddWithValue("@Gara", dsdati2.Tables(0).Rows(riga)(1))
                    adoncomand2.Parameters.AddWithValue("@Giorno", dsdati2.Tables(0).Rows(riga)(3).ToString)
                    adoncomand2.Parameters.AddWithValue("@Batteria", dsdati2.Tables(0).Rows(riga)(5))
                    adoncomand2.Parameters.AddWithValue("@Serie", dsdati2.Tables(0).Rows(riga)(7).ToString)
                    adoncomand2.Parameters.AddWithValue("@Squadra", dsdati2.Tables(0).Rows(riga)(9))
                    ' If the upsert below throws, the catch exits before this list runs, so no
                    ' flag is cleared for that run.
                    azzeramenti.Add(adoncomand2)
                Next
                ' When a tuple hits an existing unique or primary key in risultatiriga, the listed
                ' columns are overwritten with the new values. This lets a rerun refresh results
                ' instead of failing.
                strupdate = " ON DUPLICATE KEY UPDATE "
                strupdate = strupdate & " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr), Reiscrizione = values(reiscrizione) , "
                strupdate = strupdate & " Posizione =values(posizione) ,Pettorale = values(pettorale) , "
                strupdate = strupdate & " FlagStato =  values(flagstato) ,  "
                strupdate = strupdate & " Piattelli = values(piattelli) , TotaleBuoni = values(totalebuoni) , RisultatoPrecedente =values(risultatoprecedente), TotalePiattelli = values(totalepiattelli)  "
                ' stringa stays empty when every row was skipped for a null position; then no
                ' insert is sent.
                If stringa <> "" Then
                    ' Dropping the last three characters removes the trailing " , " and keeps the
                    ' closing parenthesis. For example, "… @r4_8) , " becomes "… @r4_8)".
                    strsqlrecord = stringa_riga & Strings.Left(stringa, stringa.Length - 3) & strupdate
                    If conn.State = ConnectionState.Closed Then
                        conn.Open()
                    End If

                    adosqlcomand.CommandText = strsqlrecord
                    adosqlcomand.Connection = conn
                    ' All result rows go in one statement carrying nine parameters per included
                    ' row.
                    adosqlcomand.ExecuteNonQuery()
                End If
                For Each azzeramento In azzeramenti
                    ' Resets run only after the upsert has succeeded, all on the still-open Jet
                    ' connection.
                    azzeramento.ExecuteNonQuery()
                Next


            End If
        Catch ex As Exception
            ' The error entry is the last item added to the list, and its four texts are passed
            ' straight to scrivilogerrori. Headers already inserted on MySQL are kept.
            Dim risultati As ListViewItem = New ListViewItem
            risultati.Text = "Ordine di tiro"
            risultati.SubItems.Add(data_main.ToString)
            risultati.SubItems.Add("Importazione risultati")
            risultati.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(risultati)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
            olconnessione.Close()
            If conn.State = ConnectionState.Open Then conn.Close()
            Exit Sub
        End Try
        ' Normal exit path; the catch closes connections itself because it leaves early.
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        olconnessione.Close()

    End Sub

End Class
