' Uploads the A, B and Q series results of competitions running today from the local Access
' database to the MySQL server. One Jet query joins programme, squads, entries and results. For
' each row the method finds or creates the matching header in risultatitestata, keeps its key, and
' adds a parameterised value tuple to one multi-row upsert into risultatiriga. The upsert runs
' once after the loop, and only then are the queued Access updates run to clear Flag_Risultati.
' Any failure is shown in the elaborazioni list, logged through scrivilogerrori, and ends the
' method with both connections closed.
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Needs the form-level xDataBase (Access file path), codicelicenza (server database name),
    ''' GloUser and GloPsw to be set before it is called.
    ''' </summary>
    Private Sub leggi_risultati_serie_a_b_q()
        Dim sSQL As String
        Dim provider As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim MyConn As OleDbConnection
        MyConn = New OleDbConnection(provider)

        Dim datarif As DateTime

        Dim dsRisultati As DataSet
        Dim MyAdapter As OleDbDataAdapter
        Dim MyCommand As OleDbCommand


        ' datarif is used only to timestamp the error entry written in the Catch block.
        datarif = Now

        elaborazione.Text = "Importazione risultati ..."

        ' With pooling off, each Open gives a new physical connection, so conn1 must stay open
        ' between an insert and the LAST_INSERT_ID query that follows it.
        Dim connstring As String = "server=db.server.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim conn1 As New MySqlConnection(connstring)
        Dim progressivorisultati As Long

        Try
            ' DataG is the actual shooting day: the start date plus Giorno minus one, so day 1 is
            ' the start date and day 3 is two days later. An entry joins a squad if it sits in any
            ' of the six progressivoN/reiscrizioneN slots. Only series A, B or Q of competitions
            ' whose date range contains today are read. Column positions matter: later code reads
            ' the result by index (0 anno, 1 gara, 2 DataG, 3 Giorno, 4 Campo, 5 Batteria, 7
            ' Serie, 9 Squadra, 11 GruppoFinaleISSF, 12 Progressivo, 13 reiscrizione).
            sSQL = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno, " _
                       & " batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet," & vbNewLine _
                       & "batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1," & vbNewLine _
                       & "iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_Posizione1, iscrizioni.Pettorale1," & vbNewLine _
                       & "programma.piattelliserie, batterie.flag_stato,risultati.barrage, risultati.americano1 " & vbNewLine _
                       & "From programma, batterie, iscrizioni, risultati Where" & vbNewLine _
                       & "programma.Anno = batterie.anno And programma.Gara = batterie.gara And" & vbNewLine _
                       & "programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And" & vbNewLine _
                       & "programma.Anno = risultati.anno And programma.Gara = risultati.gara And" & vbNewLine _
                       & "risultati.progressivo =  iscrizioni.progressivo and risultati.reiscrizione = iscrizioni.reiscrizione and" & vbNewLine _
                       & "((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or" & vbNewLine _
                       & "(batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or                     " & vbNewLine _
                       & "(batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or" & vbNewLine _
                       & "(batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or" & vbNewLine _
                       & "(batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or" & vbNewLine _
                       & "(batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione))" & vbNewLine _
                       & " and not isnumeric(batterie.serie)  and (batterie.serie = ""A"" or batterie.serie = ""B"" or batterie.serie = ""Q"") and " & vbNewLine _
                       & " programma.data_inizio <= #" & prepara_data_now(Now()) & "# and programma.data_fine >= #" & prepara_data_now(Now()) & "#  " & vbNewLine _
                       & "order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"

            dsRisultati = New DataSet

            MyAdapter = New OleDbDataAdapter

            MyCommand = New OleDbCommand

            MyCommand.Connection = MyConn
            MyCommand.CommandType = CommandType.Text
            MyCommand.CommandText = sSQL
            MyAdapter.SelectCommand = MyCommand
            ' Fill opens MyConn itself and closes it again because it was closed beforehand.
            MyAdapter.Fill(dsRisultati, "programma")

            ' With no rows nothing is sent and conn1 is never opened.
            If dsRisultati.Tables(0).Rows.Count > 0 Then

                conn1.Open()

                Dim sql2 As String = ""
                Dim sql3 As String = ""
                Dim sql4 As String = ""
                Dim orario As String
                Dim sql1 As String
                ' com1 collects the parameters of every row, so the whole batch goes to the server
                ' in one statement after the loop.
                Dim com1 As New MySqlCommand
                ' Flag_Risultati resets, run once the results are on the server.
                Dim azzeramenti As New List(Of OleDbCommand)


                ' Fallback start time as two-digit hours and minutes joined by a dot, e.g. 9:05
                ' gives "09.05".
                orario = Microsoft.VisualBasic.Right("00" & Now.TimeOfDay.Hours.ToString, 2) & "." & _
                          Microsoft.VisualBasic.Right("00" & Now.TimeOfDay.Minutes.ToString, 2)

                For i As Integer = 0 To dsRisultati.Tables(0).Rows.Count - 1
                    If (conn1.State = ConnectionState.Closed) Then
                        conn1.Open()
                    End If

                    ' The counter is zero-based, so with 10 rows the label runs from "0 di 10" to
                    ' "9 di 10".
                    elaborazione.Text = "Importazione risultati " & i.ToString & " di " & dsRisultati.Tables(0).Rows.Count.ToString


                    ' A header is identified by competition, day, date, field, squad number and
                    ' series; every entry of the same squad shares it.
                    sSQL = "select progressivo from risultatitestata where Anno = @Anno and "
                    sSQL = sSQL & " Gara = @Gara and "
                    sSQL = sSQL & " DataG = @DataG and "
                    sSQL = sSQL & " Giorno = @Giorno and "
                    sSQL = sSQL & " Campo = @Campo and "
                    sSQL = sSQL & " Batteria = @Batteria and "
                    sSQL = sSQL & " Serie = @Serie"

                    Dim MyAdapter1 As New MySqlDataAdapter
                    MyAdapter1.SelectCommand = New MySqlCommand(sSQL, conn1)
                    MyAdapter1.SelectCommand.Parameters.AddWithValue("@Anno", dsRisultati.Tables(0).Rows(i)(0))
                    MyAdapter1.SelectCommand.Parameters.AddWithValue("@Gara", dsRisultati.Tables(0).Rows(i)(1))
                    MyAdapter1.SelectCommand.Parameters.AddWithValue("@DataG", convertidata(dsRisultati.Tables(0).Rows(i)(2).ToString))
                    MyAdapter1.SelectCommand.Parameters.AddWithValue("@Giorno", dsRisultati.Tables(0).Rows(i)(3))
                    MyAdapter1.SelectCommand.Parameters.AddWithValue("@Campo", dsRisultati.Tables(0).Rows(i)(4))
                    MyAdapter1.SelectCommand.Parameters.AddWithValue("@Batteria", dsRisultati.Tables(0).Rows(i)(5))
                    MyAdapter1.SelectCommand.Parameters.AddWithValue("@Serie", dsRisultati.Tables(0).Rows(i)(7).ToString)
                    Dim myData1 As New DataTable

                    MyAdapter1.Fill(myData1)
                    'se la batteria non esiste la creo
                    If (myData1.Rows.Count = 0) Then
                        ' Runs once per new header; later rows of the same squad find it through
                        ' the select above.
                        sSQL = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                        Dim command As MySqlCommand = New MySqlCommand()
                        ' Parameters @p0 to @p11 follow the twelve insert columns and the first
                        ' twelve query columns. Z=11 is the only one without a trailing comma, so
                        ' the list ends "@p11 )".
                        For Z = 0 To 11

                            sSQL = sSQL & "@p" & Z.ToString & " "
                            If (Z = 11) Then
                                ' An empty GruppoFinaleISSF is stored as 0.
                                command.Parameters.AddWithValue("@p" & Z.ToString, IIf(dsRisultati.Tables(0).Rows(i)(Z).ToString = "", 0, dsRisultati.Tables(0).Rows(i)(Z)))
                            Else
                                If (Z = 2) Then
                                    command.Parameters.AddWithValue("@p" & Z.ToString, convertidata(dsRisultati.Tables(0).Rows(i)(Z).ToString))
                                Else
                                    If (Z = 8) Then
                                        If (dsRisultati.Tables(0).Rows(i)(Z).ToString = "") Then
                                            ' A squad with no time of its own takes the current
                                            ' time computed before the loop.
                                            command.Parameters.AddWithValue("@p" & Z.ToString, orario)
                                        Else
                                            command.Parameters.AddWithValue("@p" & Z.ToString, dsRisultati.Tables(0).Rows(i)(Z).ToString)
                                        End If
                                    Else
                                        If (Z = 6) Then
                                            ' The BatteriaInternet slot takes column 5 (Batteria),
                                            ' not column 6.
                                            command.Parameters.AddWithValue("@p" & Z.ToString, dsRisultati.Tables(0).Rows(i)(5).ToString)
                                        Else
                                            command.Parameters.AddWithValue("@p" & Z.ToString, dsRisultati.Tables(0).Rows(i)(Z).ToString)
                                        End If
                                    End If
                                End If
                                ' Every slot except the last adds a comma, so no stray separator
                                ' is left before the closing bracket.
                                sSQL = sSQL & " , "
                            End If
                        Next
                        sSQL = sSQL & ")"

                        command.CommandText = sSQL
                        command.Connection = conn1
                        command.ExecuteNonQuery()

                        ' The new header's key is read back as the last one this connection
                        ' inserted.
                        sSQL = "Select LAST_INSERT_ID()"
                        Dim MyAdapter3 As New MySqlDataAdapter
                        MyAdapter3.SelectCommand = New MySqlCommand(sSQL, conn1)

                        Dim myData3 As New DataTable

                        MyAdapter3.Fill(myData3)

                        If myData3.Rows.Count > 0 Then
                            progressivorisultati = myData3.Rows(0)(0)
                        End If

                        MyAdapter3.Dispose()
                    Else
                        progressivorisultati = myData1.Rows(0)(0)
                    End If
                    'Prepariamo la query sql per le prove
                    MyAdapter1.Dispose()

                    ' Sets the same column list each time; it is only used once, when the
                    ' statement is assembled after the loop.
                    sql4 = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                    ' Names are made unique per row by the row index, e.g. row 3 uses @r3_0 to
                    ' @r3_7, so all tuples can share com1.
                    Dim pr As String = "@r" & i.ToString & "_"
                    sql2 = sql2 & "(" & pr & "0 , " & pr & "1 , " & pr & "2 , "
                    com1.Parameters.AddWithValue(pr & "0", progressivorisultati)
                    com1.Parameters.AddWithValue(pr & "1", dsRisultati.Tables(0).Rows(i)(12))
                    com1.Parameters.AddWithValue(pr & "2", dsRisultati.Tables(0).Rows(i)(13))
                    sql2 = sql2 & pr & "3 , " & pr & "4 , "
                    com1.Parameters.AddWithValue(pr & "3", dsRisultati.Tables(0).Rows(i)("n_posizione1"))
                    com1.Parameters.AddWithValue(pr & "4", dsRisultati.Tables(0).Rows(i)("pettorale1"))
                    Dim vstringarisultato As String = ""
                    If dsRisultati.Tables(0).Rows(i)("serie").ToString = "A" Then
                        ' The score string is one "1" per hit: series A uses barrage and series B
                        ' or Q use americano1. A value of 3 gives "111", and a null gives an empty
                        ' string.
                        For z1 = 1 To IIf(Not IsDBNull(dsRisultati.Tables(0).Rows(i)("barrage")), dsRisultati.Tables(0).Rows(i)("barrage"), 0)
                            vstringarisultato += "1"
                        Next
                    Else
                        For z1 = 1 To IIf(Not IsDBNull(dsRisultati.Tables(0).Rows(i)("americano1")), dsRisultati.Tables(0).Rows(i)("americano1"), 0)
                            vstringarisultato += "1"
                        Next
                    End If

                    ' RisultatoPrecedente and TotalePiattelli are sent as literal 0 and Flag1,
                    ' Flag2, Flag3 and FlagS as NULL. TotaleBuoni is the length of the score
                    ' string.
                    sql2 = sql2 & " " & pr & "5 , " & pr & "6  , 0 ,  0 , "
                    sql2 = sql2 & " NULL , NULL ,NULL ,NULL , " & pr & "7) , "
                    com1.Parameters.AddWithValue(pr & "5", vstringarisultato)
                    com1.Parameters.AddWithValue(pr & "6", vstringarisultato.Length)
                    com1.Parameters.AddWithValue(pr & "7", dsRisultati.Tables(0).Rows(i)("flag_stato").ToString)

                    ' Clears Flag_Risultati on the local squad row to mark it as sent, once the
                    ' batched upsert below has run. Anno, Giorno and Serie are quoted as text,
                    ' while Gara, Batteria and Squadra are written unquoted.
                    sSQL = "Update batterie set Flag_Risultati = 0 where Flag_Risultati = 1 "
                    sSQL = sSQL & " and Anno = """ & dsRisultati.Tables(0).Rows(i)(0).ToString & """ and "
                    sSQL = sSQL & " Gara = " & dsRisultati.Tables(0).Rows(i)(1).ToString & " and "
                    sSQL = sSQL & " Giorno = """ & dsRisultati.Tables(0).Rows(i)(3).ToString & """ and "
                    sSQL = sSQL & " Batteria = " & dsRisultati.Tables(0).Rows(i)(5).ToString & " and "
                    sSQL = sSQL & " Serie = """ & dsRisultati.Tables(0).Rows(i)(7).ToString & """ and "
                    sSQL = sSQL & " Squadra = " & dsRisultati.Tables(0).Rows(i)(9).ToString & "  "
                    ' The command is bound to the Access connection here but only queued. It runs
                    ' after the upsert, so a failed upload leaves the flags set.
                    If MyConn.State = ConnectionState.Closed Then
                        MyConn.Open()
                    End If
                    Dim command1 As OleDbCommand = New OleDbCommand(sSQL, MyConn)
                    azzeramenti.Add(command1)

                Next
                ' On an existing key the row is rewritten from the new values, except Flag1,
                ' Flag2, Flag3 and FlagS, which keep what they hold on the server.
                sql3 = " ON DUPLICATE KEY UPDATE "
                sql3 = sql3 & " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr), Reiscrizione = values(reiscrizione) , "
                sql3 = sql3 & " Posizione =values(posizione) ,Pettorale = values(pettorale) , "
                sql3 = sql3 & " FlagStato =  values(flagstato) ,  "
                sql3 = sql3 & " Piattelli = values(piattelli) , TotaleBuoni = values(totalebuoni) , RisultatoPrecedente =values(risultatoprecedente), TotalePiattelli = values(totalepiattelli)  "
                ' Each tuple ends with ") , ", so cutting the last three characters removes the
                ' final separator and leaves the statement ending in ")".
                sql1 = sql4 & Microsoft.VisualBasic.Left(sql2, sql2.Length - 3) & sql3

                ' Headers created during the loop are already on the server even if this statement
                ' fails.
                If (conn1.State = ConnectionState.Closed) Then conn1.Open()
                com1.CommandText = sql1
                com1.Connection = conn1

                ' All result rows are inserted or updated in this one call.
                com1.ExecuteNonQuery()
                ' Reached only if the upsert did not throw, so Flag_Risultati is cleared only
                ' after the results are on the server.
                For Each azzeramento In azzeramenti
                    azzeramento.ExecuteNonQuery()
                Next
            End If

        Catch ex As Exception
            ' The entry has four columns: section, datarif, operation and the error message.
            Dim lv1 As New ListViewItem
            lv1.Text = "Ordine di tiro"
            lv1.SubItems.Add(datarif.ToString)
            lv1.SubItems.Add("Importazione risultati")
            lv1.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(lv1)
            ' The just-added list item is read back, and its date column is parsed again with
            ' CDate, to feed the error log.
            Call scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, CDate(elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text), elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
            MyConn.Close()
            If conn1.State = ConnectionState.Open Then conn1.Close()
            Exit Sub
        End Try

        ' Normal exit: conn1 was opened only when rows were found, while MyConn may have been
        ' opened in the loop.
        If conn1.State = ConnectionState.Open Then
            conn1.Close()
        End If
        MyConn.Close()


    End Sub
End Class
