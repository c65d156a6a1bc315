Imports MySql.Data.MySqlClient

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pushes the results of numbered series "1" to "8" to MySQL, only for local batteries whose
    ''' flag_risultati is 1 and for competitions running today. A row is skipped when its series
    ''' score string is blank. For kept rows, a risultatitestata header is found or created, and one
    ''' tuple is added to a single risultatiriga upsert whose parameters come from
    ''' aggiungi_parametro. The flag reset is queued only when the score string has the full
    ''' expected length, so incomplete series are picked up again on the next run.
    ''' </summary>
    Private Sub leggi_risultati_db()
        Dim stringaconnessione As String
        stringaconnessione = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase

        Dim MyADOConnectionJet As New System.Data.OleDb.OleDbConnection(stringaconnessione)
        Dim MyADOConnectiondb As MySqlConnection
        Dim comando As String

        Dim selectCommand As System.Data.OleDb.OleDbCommand
        Dim selectdatatable As System.Data.DataTable
        Dim selectdataset As DataSet
        Dim datadapter As System.Data.OleDb.OleDbDataAdapter
        Dim comandoazzeramento As System.Data.OleDb.OleDbCommand
        Dim selectcommanddb As MySqlCommand
        Dim selectdtadapterdb As MySqlDataAdapter
        Dim selectdtadapterdb1 As MySqlDataAdapter
        Dim progressivo As Long
        ' Start time shown in the error entry if the import fails.
        Dim orario_ordine_tiro As Date
        Dim statement_modifica As String
        Dim datatable_result As System.Data.DataTable
        Dim xp As Integer
        Dim oradb As String

        orario_ordine_tiro = Now
        elaborazione.Text = "Importazione risultati ..."
        ' Lets the status label repaint before the blocking Jet query runs.
        Application.DoEvents()

        Dim stringaconnessionedb As String = "server=dbhost.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        MyADOConnectiondb = New MySqlConnection(stringaconnessionedb)

        Try
            ' Ordinals used below: 0–13 as in the lettered import; 14–17 N_Posizione1,2,3,F; 18–21
            ' Pettorale1,2,3,F. Series 1–6 use groups of four starting at 22 (Serie_1, Buoni,
            ' BuoniPrec, Zeri). Series 7 and 8 use groups of three at 46 and 49 (Serie_1, Buoni,
            ' Zeri). Then come 52 piattelliserie, 53 flag_stato, the F fields, Serie1_2..Serie8_2
            ' and 66 specialita.
            comando = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno, " &
                          " batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet,
batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1, 
iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF, iscrizioni.Pettorale1, iscrizioni.Pettorale2, iscrizioni.Pettorale3, iscrizioni.PettoraleF, 
risultati.Serie1_1, risultati.Buoni1,batterie.BuoniPrec1, risultati.Zeri1, risultati.Serie2_1, risultati.Buoni2,batterie.BuoniPrec2, risultati.Zeri2,risultati.Serie3_1, risultati.Buoni3, batterie.BuoniPrec3,
risultati.Zeri3,risultati.Serie4_1, risultati.Buoni4,batterie.BuoniPrec4, risultati.Zeri4,risultati.Serie5_1, risultati.Buoni5,batterie.BuoniPrec5, risultati.Zeri5,risultati.Serie6_1, 
risultati.Buoni6,batterie.BuoniPrec6, risultati.Zeri6,risultati.Serie7_1, risultati.Buoni7, risultati.Zeri7,risultati.Serie8_1, risultati.Buoni8, risultati.Zeri8,
programma.piattelliserie, batterie.flag_stato,risultati.SerieF_1,risultati.SerieF_2, risultati.BuoniF, risultati.ZeriF, risultati.Serie1_2,risultati.Serie2_2,
risultati.Serie3_2,risultati.Serie4_2,risultati.Serie5_2,risultati.Serie6_2,risultati.Serie7_2,risultati.Serie8_2, programma.specialita
From programma, batterie, iscrizioni, risultati Where
programma.Anno = batterie.anno And programma.Gara = batterie.gara And
programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And
programma.Anno = risultati.anno And programma.Gara = risultati.gara And
risultati.progressivo =  iscrizioni.progressivo and risultati.reiscrizione = iscrizioni.reiscrizione and   
((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or
(batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or
(batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or
(batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or
(batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or
(batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione))
And batterie.flag_risultati = 1 And                                                                                                       
programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "# and (batterie.serie = " & Chr(34) & "1" & Chr(34) & " or
batterie.serie = " & Chr(34) & "2" & Chr(34) & " or batterie.serie = " & Chr(34) & "3" & Chr(34) & " or batterie.serie = " & Chr(34) & "4" & Chr(34) & " or batterie.serie = " & Chr(34) & "5" & Chr(34) & " or batterie.serie = " & Chr(34) & "6" & Chr(34) & " or
batterie.serie = " & Chr(34) & "7" & Chr(34) & " or batterie.serie = " & Chr(34) & "8" & Chr(34) & ")
order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"

            selectdataset = New DataSet
            datadapter = New System.Data.OleDb.OleDbDataAdapter
            selectCommand = New System.Data.OleDb.OleDbCommand
            selectCommand.Connection = MyADOConnectionJet
            selectCommand.CommandType = CommandType.Text
            selectCommand.CommandText = comando
            datadapter.SelectCommand = selectCommand
            datadapter.Fill(selectdataset, "programma")

            ' No flagged rows means no MySQL session and no resets.
            If selectdataset.Tables(0).Rows.Count > 0 Then
                leggi_risultati_new()
                MyADOConnectiondb.Open()
                Dim statement_insert As String = ""
                Dim statement_vuota As String = ""
                ' Shared by every result tuple; aggiungi_parametro appends to it and names each
                ' entry after its index.
                Dim parametri_riga As New List(Of MySqlParameter)
                ' Flag_Risultati resets, run once the results are on the server.
                Dim azzeramenti As New List(Of System.Data.OleDb.OleDbCommand)
                Dim posiz As Integer = 0
                oradb = "00"

                ' "HH.MM" with zero padding; for example, 14:07 gives "14.07". It is the fallback
                ' Orario for new headers.
                oradb = Strings.Right(oradb & (Now.TimeOfDay.Hours).ToString, 2) & "." & Strings.Right("00" & (Now.TimeOfDay.Minutes).ToString, 2)
                For i = 0 To selectdataset.Tables(0).Rows.Count - 1
                    If MyADOConnectiondb.State = ConnectionState.Closed Then
                        MyADOConnectiondb.Open()
                    End If

                    elaborazione.Text = "Importazione risultati " & i.ToString & " di " & selectdataset.Tables(0).Rows.Count.ToString


                    Dim xok As Boolean = True

                    ' Serie is a string compared with 7 through late binding. Series 1–6 locate
                    ' Serie_1 at 22 + (n − 1) × 4; for example, "3" gives 30. Series 7–8 use 46 +
                    ' (n − 7) × 3; for example, "8" gives 49.
                    If selectdataset.Tables(0).Rows(i).Item(7) < 7 Then
                        xp = 22 + (Val(selectdataset.Tables(0).Rows(i).Item(7)) - 1) * 4
                        ' A blank first score half marks the series as not yet shot, so the row
                        ' gets no header, no result and no reset.
                        If selectdataset.Tables(0).Rows(i).Item(xp).ToString.Trim = "" Then
                            xok = False
                        End If

                    Else
                        xp = 46 + (Val(selectdataset.Tables(0).Rows(i).Item(7)) - 7) * 3
                        If selectdataset.Tables(0).Rows(i).Item(xp).ToString.Trim = "" Then
                            xok = False
                        End If
                    End If

                    If xok Then


                        comando = "select progressivo from risultatitestata where Anno = @Anno and "
                        comando = comando & " Gara = @Gara and "
                        comando = comando & " DataG = @DataG and "
                        comando = comando & " Giorno = @Giorno and "
                        comando = comando & " Campo = @Campo and "
                        comando = comando & " Batteria = @Batteria and "
                        comando = comando & " BatteriaInternet = @BatteriaInternet and "
                        ' Unlike the lettered import, the header key also includes
                        ' BatteriaInternet.
                        comando = comando & " Serie = @Serie"

                        selectdtadapterdb = New MySqlDataAdapter
                        selectdtadapterdb.SelectCommand = New MySqlCommand(comando, MyADOConnectiondb)
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@Anno", selectdataset.Tables(0).Rows(i).Item(0))
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@Gara", selectdataset.Tables(0).Rows(i).Item(1))
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@DataG", convertidata(selectdataset.Tables(0).Rows(i).Item(2).ToString))
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@Giorno", selectdataset.Tables(0).Rows(i).Item(3))
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@Campo", selectdataset.Tables(0).Rows(i).Item(4))
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@Batteria", selectdataset.Tables(0).Rows(i).Item(5))
                        ' BatteriaInternet is matched against batteria (ordinal 5), the same value
                        ' the insert below stores in that column, so lookup and insert agree.
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@BatteriaInternet", selectdataset.Tables(0).Rows(i).Item(5))
                        selectdtadapterdb.SelectCommand.Parameters.AddWithValue("@Serie", selectdataset.Tables(0).Rows(i).Item(7).ToString)
                        datatable_result = New System.Data.DataTable
                        selectdtadapterdb.Fill(datatable_result)
                        If datatable_result.Rows.Count = 0 Then
                            ' Header insert with its own command and @v0..@v11 names, mapping
                            ' query ordinals 0..11 to the column list in order.
                            comando = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                            selectcommanddb = New MySqlCommand()
                            For j = 0 To 11
                                Dim valore As Object
                                Select Case j
                                    Case 2
                                        valore = convertidata(selectdataset.Tables(0).Rows(i).Item(j).ToString)
                                    Case 8
                                        If selectdataset.Tables(0).Rows(i).Item(j).ToString = "" Then
                                            valore = oradb
                                        Else
                                            valore = selectdataset.Tables(0).Rows(i).Item(j).ToString
                                        End If
                                    Case 6
                                        valore = selectdataset.Tables(0).Rows(i).Item(5).ToString
                                    Case 11
                                        ' An empty GruppoFinaleISSF is sent as the string "0";
                                        ' other values are sent as their string form.
                                        valore = IIf(selectdataset.Tables(0).Rows(i).Item(j).ToString = "", "0", selectdataset.Tables(0).Rows(i).Item(j).ToString)
                                    Case Else
                                        valore = selectdataset.Tables(0).Rows(i).Item(j).ToString
                                End Select
                                comando = comando & "@v" & j.ToString & " "
                                selectcommanddb.Parameters.AddWithValue("@v" & j.ToString, valore)
                                If j <> 11 Then
                                    comando = comando & " , "
                                End If
                            Next j
                            comando = comando & ")"
                            selectcommanddb.CommandText = comando
                            selectcommanddb.Connection = MyADOConnectiondb
                            selectcommanddb.ExecuteNonQuery()

                            ' Must run on the same open session as the insert to get the id that
                            ' insert generated.
                            comando = "Select LAST_INSERT_ID()"
                            selectdtadapterdb1 = New MySqlDataAdapter
                            selectdtadapterdb1.SelectCommand = New MySqlCommand(comando, MyADOConnectiondb)
                            selectdatatable = New System.Data.DataTable
                            selectdtadapterdb1.Fill(selectdatatable)
                            If selectdatatable.Rows.Count > 0 Then
                                progressivo = selectdatatable.Rows(0).Item(0)
                            End If
                            selectdtadapterdb1.Dispose()
                        Else
                            progressivo = datatable_result.Rows(0).Item(0)
                        End If
                        selectdtadapterdb.Dispose()


                        If xok Then

                            ' Also serves as the marker, checked after the loop, that at least one
                            ' tuple was added.
                            statement_vuota = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                            ' Progressivo is written into the SQL text as a number;
                            ' ProgressivoIscr and Reiscrizione go through parameters.
                            statement_insert = statement_insert & "(" & progressivo.ToString & " , " & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item(12)) & " , " & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item(13)) & " , "
                            'Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS

                            Dim xg As Integer
                            ' Giorno picks the day's position and bib. Position comes from 13 +
                            ' Giorno and bib from 17 + Giorno; for example, Giorno 2 reads
                            ' N_Posizione2 (15) and Pettorale2 (19), and Giorno 4 reads
                            ' N_PosizioneF and PettoraleF.
                            xg = Val(selectdataset.Tables(0).Rows(i).Item(3))
                            statement_insert = statement_insert & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item(13 + xg)) & " , " & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item(17 + xg)) & " , "
                            Dim x As Integer
                            If IsNumeric(selectdataset.Tables(0).Rows(i).Item(7)) Then
                                posiz = 0
                                If selectdataset.Tables(0).Rows(i).Item(7) < 7 Then
                                    ' For series 1–6, TotaleBuoni is x+1, RisultatoPrecedente is
                                    ' BuoniPrec at x+2, and TotalePiattelli is Buoni plus Zeri at
                                    ' x+3. For example, series 2 gives x = 26, so the values come
                                    ' from 27, 28 and 27 + 29. Piattelli is Serie_1 padded to 25
                                    ' characters followed by the trimmed Serie_2.
                                    x = 22 + (Val(selectdataset.Tables(0).Rows(i).Item(7)) - 1) * 4
                                    'progressivoiscr, reiscrizione, posizione, pettorale, piattelli
                                    statement_insert = statement_insert & " " & aggiungi_parametro(parametri_riga, Strings.Left(selectdataset.Tables(0).Rows(i).Item(x).ToString & spazivuoti(25), 25) & selectdataset.Tables(0).Rows(i)("Serie" & selectdataset.Tables(0).Rows(i).Item(7).ToString & "_2").ToString.Trim) & " , " & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item(x + 1)) & " , " & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item(x + 2)) & " , " & aggiungi_parametro(parametri_riga, (selectdataset.Tables(0).Rows(i).Item(x + 1) + selectdataset.Tables(0).Rows(i).Item(x + 3))) & "  , "
                                Else
                                    ' Series 7–8 have no BuoniPrec column, so RisultatoPrecedente
                                    ' is a literal 0 and Zeri sits at x+2. For example, series 7
                                    ' gives x = 46, so TotalePiattelli is 47 + 48.
                                    x = 46 + (Val(selectdataset.Tables(0).Rows(i).Item(7)) - 7) * 3
                                    statement_insert = statement_insert & " " & aggiungi_parametro(parametri_riga, Strings.Left(selectdataset.Tables(0).Rows(i).Item(x).ToString & spazivuoti(25), 25) & selectdataset.Tables(0).Rows(i)("Serie" & selectdataset.Tables(0).Rows(i).Item(7).ToString & "_2").ToString.Trim) & " , " & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item(x + 1)) & " , 0 , " & aggiungi_parametro(parametri_riga, (selectdataset.Tables(0).Rows(i).Item(x + 1) + selectdataset.Tables(0).Rows(i).Item(x + 2))) & "  , "
                                End If
                            Else
                                ' Counter-based layout that walks the four-column groups from 22
                                ' in order.
                                posiz = posiz + 1
                                x = 22 + (posiz - 1) * 4
                                statement_insert = statement_insert & " " & aggiungi_parametro(parametri_riga, (selectdataset.Tables(0).Rows(i).Item(x)).ToString) & " , " & aggiungi_parametro(parametri_riga, (selectdataset.Tables(0).Rows(i).Item(x + 1))) & " , " & aggiungi_parametro(parametri_riga, (selectdataset.Tables(0).Rows(i).Item(x + 2))) & " , " & aggiungi_parametro(parametri_riga, (selectdataset.Tables(0).Rows(i).Item(x + 1) + selectdataset.Tables(0).Rows(i).Item(x + 3))) & "  , "
                            End If
                            ' Closes the tuple with four NULL flags and FlagStato; the trailing "
                            ' , " is removed before execution.
                            statement_insert = statement_insert & " NULL , NULL ,NULL ,NULL , " & aggiungi_parametro(parametri_riga, selectdataset.Tables(0).Rows(i).Item("flag_stato").ToString) & ") , "

                            Dim ccaratteri As Integer
                            ' Expected length of a complete score string: 15 characters for
                            ' specialita "DT", 25 otherwise.
                            ccaratteri = IIf(selectdataset.Tables(0).Rows(i).Item("specialita").ToString.Trim = "DT", 15, 25)


                            ' The reset is queued only when the Serie_1 string at x, trimmed, has
                            ' exactly the expected length. For example, a 20-character string
                            ' where 25 are expected keeps flag_risultati at 1, so the row is
                            ' selected and upserted again on the next run.
                            If selectdataset.Tables(0).Rows(i).Item(x).ToString.Trim <> "" And selectdataset.Tables(0).Rows(i).Item(x).ToString.Trim.Length = ccaratteri Then
                                comando = "Update batterie set Flag_Risultati = 0 where Flag_Risultati = 1 "
                                comando = comando & " and Anno = ? and "
                                comando = comando & " Gara = ? and "
                                comando = comando & " Giorno = ? and "
                                comando = comando & " Batteria = ? and "
                                comando = comando & " Serie = ? and "
                                comando = comando & " Squadra = ?  "

                                If MyADOConnectionJet.State = ConnectionState.Closed Then
                                    MyADOConnectionJet.Open()
                                End If

                                ' Parameters bind positionally to the "?" markers, so the order of
                                ' the additions below must match them.
                                comandoazzeramento = New System.Data.OleDb.OleDbCommand(comando, MyADOConnectionJet)
                                comandoazzeramento.Parameters.AddWithValue("@Anno", selectdataset.Tables(0).Rows(i).Item(0).ToString)
                                comandoazzeramento.Parameters.AddWithValue("@Gara", selectdataset.Tables(0).Rows(i).Item(1))
                                comandoazzeramento.Parameters.AddWithValue("@Giorno", selectdataset.Tables(0).Rows(i).Item(3).ToString)
                                comandoazzeramento.Parameters.AddWithValue("@Batteria", selectdataset.Tables(0).Rows(i).Item(5))
                                comandoazzeramento.Parameters.AddWithValue("@Serie", selectdataset.Tables(0).Rows(i).Item(7).ToString)
                                comandoazzeramento.Parameters.AddWithValue("@Squadra", selectdataset.Tables(0).Rows(i).Item(9))
                                azzeramenti.Add(comandoazzeramento)
                            End If

                        End If
                    End If

                Next i

                ' Colliding tuples overwrite the existing risultatiriga row, so repeated imports
                ' of a still-flagged series update it in place.
                statement_modifica = " ON DUPLICATE KEY UPDATE "
                statement_modifica = statement_modifica & " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr), Reiscrizione = values(reiscrizione) , "
                statement_modifica = statement_modifica & " Posizione =values(posizione) ,Pettorale = values(pettorale) , "
                statement_modifica = statement_modifica & " FlagStato =  values(flagstato) ,  "
                statement_modifica = statement_modifica & " Piattelli = values(piattelli) , TotaleBuoni = values(totalebuoni) , RisultatoPrecedente =values(risultatoprecedente), TotalePiattelli = values(totalepiattelli)  "

                ' Empty when every row was skipped as blank; then no upsert is sent.
                If statement_vuota.Trim <> "" Then

                    Dim statement_insert_totale As String
                    ' Removes the trailing " , " after the last ")" and appends the update clause.
                    statement_insert_totale = statement_vuota & Strings.Left(statement_insert, statement_insert.Length - 3) & statement_modifica
                    If MyADOConnectiondb.State = ConnectionState.Closed Then
                        MyADOConnectiondb.Open()
                    End If

                    selectcommanddb = New MySqlCommand(statement_insert_totale, MyADOConnectiondb)
                    ' The names in the text (@p0…) match the list because each was produced from
                    ' the list's own count at the moment of adding.
                    selectcommanddb.Parameters.AddRange(parametri_riga.ToArray())
                    selectcommanddb.ExecuteNonQuery()
                End If
                For Each azzeramento In azzeramenti
                    ' Resets run only after the upsert succeeded; a failure above leaves all flags
                    ' at 1.
                    azzeramento.ExecuteNonQuery()
                Next

            End If
        Catch ex As Exception
            ' Records the error in the on-screen list, logs it, closes both connections and exits,
            ' skipping every queued reset.
            Dim li As ListViewItem
            li = New ListViewItem
            li.Text = "Ordine di tiro"
            li.SubItems.Add(orario_ordine_tiro.ToString)
            li.SubItems.Add("Importazione risultati")
            li.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(li)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
            MyADOConnectionJet.Close()
            If MyADOConnectiondb.State = ConnectionState.Open Then MyADOConnectiondb.Close()
            Exit Sub
        End Try


        ' Normal exit: closes both connections.
        If MyADOConnectiondb.State = ConnectionState.Open Then
            MyADOConnectiondb.Close()
        End If
        MyADOConnectionJet.Close()


    End Sub

    Private Function aggiungi_parametro(parametri As List(Of MySqlParameter), valore As Object) As String
        Dim nome As String = "@p" & parametri.Count.ToString
        parametri.Add(New MySqlParameter(nome, valore))
        Return nome
    End Function


End Class
