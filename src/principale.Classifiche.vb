' Copies the standings of every competition whose programme dates include today from the local
' Access database to the MySQL server. One query reads each result row. That row may upsert a
' group into gruppiclassifiche, add a prize to premi, write a header line to one CSV and, for
' group 0, write per-series lines to a second CSV. A second query adds final-series lines for
' groups 1 to 299. Inside one transaction, the per-race deletes queued during the loop run and
' both CSVs are bulk-loaded; the transaction commits only if both loads succeed. Every failure
' becomes an entry in the elaborazioni list and goes to scrivilogerrori.
Imports System.Data.OleDb
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Data.SqlClient

Partial Public Class principale
    Inherits System.Windows.Forms.Form

#Region "Importazione Database"
    Private Sub importa_classifiche()
        Dim query, connString As String
        Dim cn As OleDbConnection
        Dim i As Integer
        ' The Jet connection is never opened here; OleDbDataAdapter.Fill opens a closed connection
        ' itself and closes it again afterwards.
        connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + xDataBase
        cn = New OleDbConnection(connString)

        ' Captured once so that every error entry written by this method carries the same start
        ' time.
        Dim inizio As Date = Now()

        ' Holds the deletes queued during the loop, two per distinct Anno/Gara pair, with j
        ' counting them; they run later inside the transaction, just before the bulk loads.
        Dim cancellazioni(1000) As String

        Dim j As Integer = 0

        ' The CSV files below are created in the csv folder under the application directory, which
        ' is the folder this connection string names for LOCAL INFILE; pooling is off, so Open and
        ' Close create and drop a real connection.
        Dim connstringmysql As String = "server=dbserver.example;database=" + codicelicenza + ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;AllowLoadLocalInfileInPath=" & IO.Path.Combine(Application.StartupPath, "csv") & ";POOLING=FALSE"
        Dim cmysql As New MySqlConnection(connstringmysql)
        Try
            Dim ds As New DataSet
            Dim da As New OleDbDataAdapter
            Dim cmd As New OleDbCommand

            ' Column positions used below: 0 Anno, 1 Gara, 2 Cod_Gruppo, 3 Posizione, 4
            ' Progressivo, 5 Reiscrizione, 6 to 9 the totals, 10 to 17 Serie1 to Serie8, 18
            ' SerieF, 19 to 21 barrages, 22 to 24 Americano, 25 descrizione, 26 premiato. Groups
            ' 300 to 499 are excluded, and the #...# literals are Jet date syntax.
            query = "select classifiche.Anno, classifiche.Gara,Cod_Gruppo, classifiche.Posizione, classifiche.Progressivo, classifiche.Reiscrizione,
            N_Piattelli, Totale, Tot_Qualifica, Tot_Finale, Serie1, Serie2,
            Serie3, Serie4, Serie5, Serie6, Serie7, Serie8, SerieF, Barrage1, Barrage2, Barrage3,
            Americano1, Americano2, Americano3, classifiche.descrizione, classifiche.premiato
            from classifiche, programma
            where (Cod_Gruppo < 300 OR Cod_Gruppo >=500) and programma.anno = classifiche.anno and classifiche.gara = programma.gara
             and  programma.data_inizio <= #" & prepara_data_now(Now()) & "# and programma.data_fine >= #" & prepara_data_now(Now()) & "# order by classifiche.anno, classifiche.gara, cod_gruppo, Posizione   "

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = query
            da.SelectCommand = cmd
            ' This is the first table filled into the DataSet, so it is read back as Tables(0).
            da.Fill(ds, "programma")

            Dim k As Integer
            Dim tot_riga As String

            ' With no matching rows, MySQL is never opened and no CSV file is created.
            If ds.Tables(0).Rows.Count > 0 Then
                cmysql.Open()
                Dim cmdmysql As MySqlCommand
                Dim anno As Long = 0
                Dim gara As Long = 0
                ' The timestamp is made file-name friendly by turning slashes and colons into
                ' spaces.
                Dim NomeFileCsvTestata As String = Application.StartupPath + "\csv\classifichetestata" + Now.ToString.Replace("/", " ").Replace(":", " ") + ".csv"
                Dim fsTestata As FileStream = File.Create(NomeFileCsvTestata)

                Dim NomeFileCsvRiga As String = Application.StartupPath + "\csv\classificheriga" + Now.ToString.Replace("/", " ").Replace(":", " ") + ".csv"
                Dim fsRiga As FileStream = File.Create(NomeFileCsvRiga)
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    ' Reopens the MySQL connection if something closed it between rows.
                    If cmysql.State = ConnectionState.Closed Then
                        cmysql.Open()
                    End If
                    'Inserire su anagrafica gruppi
                    'inseriamo su gruppi classifiche per poi inserire le classifiche individuali
                    If ds.Tables(0).Rows(i)(2) >= 500 Then
                        Dim annogruppo As Long = Val(ds.Tables(0).Rows(i)(0))
                        Dim garagruppo As Long = Val(ds.Tables(0).Rows(i)(1))

                        query = "insert into gruppiclassifiche(anno, gara, gruppo, descrizione, TipoFinale) values(" & annogruppo.ToString & " , " & garagruppo.ToString & " , " & ds.Tables(0).Rows(i)(2).ToString & " , @descrizione, '')  ON DUPLICATE KEY UPDATE Descrizione = @descrizione"
                        cmdmysql = New MySqlCommand(query, cmysql)
                        cmdmysql.Parameters.AddWithValue("@descrizione", CStr(ds.Tables(0).Rows(i)(25)))
                        cmdmysql.ExecuteNonQuery()

                    End If

                    'inseriamo su classifiche individuali

                    If Not Val(ds.Tables(0).Rows(i)(0)) = anno Or Not Val(ds.Tables(0).Rows(i)(1)) = gara Then
                        anno = Val(ds.Tables(0).Rows(i)(0))
                        gara = Val(ds.Tables(0).Rows(i)(1))
                        cancellazioni(j) = "delete from classifichetestata where Anno = " & anno.ToString & " and Gara = " & gara.ToString
                        j = j + 1
                        cancellazioni(j) = "delete from classificheriga where Anno = " & anno.ToString & " and Gara = " & gara.ToString
                        j = j + 1
                        'inseriamo anche i premi
                        query = "delete from premi where Anno = " & anno.ToString & " and Gara = " & gara.ToString
                        cmdmysql = New MySqlCommand(query, cmysql)
                        cmdmysql.ExecuteNonQuery()
                    End If


                    ' The last column is premiato; a non-null, non-zero value adds a prize row
                    ' keyed by race, group, Progressivo and Reiscrizione.
                    If Not IsDBNull(ds.Tables(0).Rows(i)(ds.Tables(0).Columns.Count - 1)) Then
                        If ds.Tables(0).Rows(i)(ds.Tables(0).Columns.Count - 1) <> 0 Then
                            query = "Insert Into Premi (Anno, Gara,CodiceGruppo,Progressivo, Reiscrizione) values (" & ds.Tables(0).Rows(i)(0).ToString & " , "
                            query = query & ds.Tables(0).Rows(i)(1).ToString & " , " & ds.Tables(0).Rows(i)(2).ToString & " , " & ds.Tables(0).Rows(i)(4).ToString & " , " & ds.Tables(0).Rows(i)(5).ToString & ")"
                            cmdmysql = New MySqlCommand(query, cmysql)
                            cmdmysql.ExecuteNonQuery()
                        End If
                    End If

                    ' Header line: columns 0 to 9 each followed by a semicolon, with null or
                    ' non-numeric text written as 0. For example, 2024, 5, 0, 1, 123, 0, 200, 195,
                    ' 170 and 25 give "2024;5;0;1;123;0;200;195;170;25;".
                    tot_riga = ""
                    For k = 0 To 9

                        tot_riga = tot_riga + IIf(Not IsNumeric(ds.Tables(0).Rows(i)(k).ToString), "0", ds.Tables(0).Rows(i)(k).ToString) + ";"

                    Next
                    tot_riga = tot_riga + Environment.NewLine


                    ' Encoding.GetBytes never adds the byte-order mark, so the file holds only the
                    ' line text.
                    Dim contenutotestata As [Byte]() = (New UTF8Encoding(True)).GetBytes(tot_riga)
                    fsTestata.Write(contenutotestata, 0, contenutotestata.Length)


                    ' Per-series detail lines are written only for group code 0.
                    If ds.Tables(0).Rows(i)(2) = 0 Then

                        ' Series 1 to 8 and SerieF become type 1 with number k-9, so SerieF is
                        ' series 9. An empty value (null) is skipped. Each detail line is
                        ' anno;gara;progressivo;reiscrizione;type;number;value; so Serie3 with 24
                        ' gives "...;1;3;24;".
                        For k = 10 To 18
                            If Not ds.Tables(0).Rows(i)(k).ToString = "" Then
                                tot_riga = ""
                                For r = 0 To 1
                                    tot_riga = tot_riga + ds.Tables(0).Rows(i)(r).ToString + ";"
                                Next
                                For r = 4 To 5
                                    tot_riga = tot_riga + ds.Tables(0).Rows(i)(r).ToString + ";"
                                Next
                                tot_riga = tot_riga + "1;" + (k - 9).ToString + ";" + ds.Tables(0).Rows(i)(k).ToString + ";"
                                tot_riga = tot_riga + Environment.NewLine

                                Dim contenutoriga As [Byte]() = (New UTF8Encoding(True)).GetBytes(tot_riga)
                                fsRiga.Write(contenutoriga, 0, contenutoriga.Length)

                            End If
                        Next
                        ' Barrages become type 2 with numbers 1 to 3 (k-18). Unlike the series, a
                        ' value is skipped only when its text is exactly 0.
                        For k = 19 To 21
                            If Not ds.Tables(0).Rows(i)(k).ToString = "0" Then
                                tot_riga = ""
                                For r = 0 To 1
                                    tot_riga = tot_riga + ds.Tables(0).Rows(i)(r).ToString + ";"
                                Next
                                For r = 4 To 5
                                    tot_riga = tot_riga + ds.Tables(0).Rows(i)(r).ToString + ";"
                                Next
                                tot_riga = tot_riga + "2;" + (k - 18).ToString + ";" + ds.Tables(0).Rows(i)(k).ToString + ";"
                                tot_riga = tot_riga + Environment.NewLine

                                Dim contenutoriga As [Byte]() = (New UTF8Encoding(True)).GetBytes(tot_riga)
                                fsRiga.Write(contenutoriga, 0, contenutoriga.Length)

                            End If
                        Next
                        ' Americano results become type 3 with numbers 1 to 3 (k-21), using the
                        ' same zero test as the barrages.
                        For k = 22 To 24
                            If Not ds.Tables(0).Rows(i)(k).ToString = "0" Then
                                tot_riga = ""
                                For r = 0 To 1
                                    tot_riga = tot_riga + ds.Tables(0).Rows(i)(r).ToString + ";"
                                Next
                                For r = 4 To 5
                                    tot_riga = tot_riga + ds.Tables(0).Rows(i)(r).ToString + ";"
                                Next
                                tot_riga = tot_riga + "3;" + (k - 21).ToString + ";" + ds.Tables(0).Rows(i)(k).ToString + ";"
                                tot_riga = tot_riga + Environment.NewLine
                                Dim contenutoriga As [Byte]() = (New UTF8Encoding(True)).GetBytes(tot_riga)
                                fsRiga.Write(contenutoriga, 0, contenutoriga.Length)

                            End If
                        Next

                    End If

                Next
                'inseriamo le eventuali serie di finale diversi dal trofeo
                query = "select classifiche.Anno, classifiche.Gara,Cod_Gruppo, classifiche.Posizione, classifiche.Progressivo, classifiche.Reiscrizione,
                        SerieF
                        from classifiche, programma
                        where not isnull(SerieF) and Cod_Gruppo > 0 and Cod_Gruppo < 300 and programma.anno = classifiche.anno and classifiche.gara = programma.gara
                         and  programma.data_inizio <= #" & prepara_data_now(Now()) & "# and programma.data_fine >= #" & prepara_data_now(Now()) & "# order by classifiche.anno, classifiche.gara, cod_gruppo, Posizione   "

                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = query
                da.SelectCommand = cmd
                ' The same command and adapter are reused; this second fill becomes Tables(1).
                da.Fill(ds, "serief")
                Dim tot_riga_serie_finale As String
                Dim contenutoriga_serie_finale As [Byte]()
                If ds.Tables(1).Rows.Count > 0 Then
                    For i = 0 To ds.Tables(1).Rows.Count - 1
                        tot_riga_serie_finale = ""
                        For r = 0 To 1
                            tot_riga_serie_finale = tot_riga_serie_finale + ds.Tables(1).Rows(i)(r).ToString + ";"
                        Next
                        For r = 4 To 5
                            tot_riga_serie_finale = tot_riga_serie_finale + ds.Tables(1).Rows(i)(r).ToString + ";"
                        Next
                        tot_riga_serie_finale = tot_riga_serie_finale + "1;9;" + ds.Tables(1).Rows(i)(6).ToString + ";"
                        tot_riga_serie_finale = tot_riga_serie_finale + Environment.NewLine

                        contenutoriga_serie_finale = (New UTF8Encoding(True)).GetBytes(tot_riga_serie_finale)
                        fsRiga.Write(contenutoriga_serie_finale, 0, contenutoriga_serie_finale.Length)
                    Next
                End If
                ' Both streams are closed before loading, so the server reads fully written files.
                fsTestata.Close()
                fsRiga.Close()

                ' The queued deletes run only now, after both files are written and just before
                ' the bulk loads, in one transaction with them.
                Dim transazione As MySqlTransaction = cmysql.BeginTransaction()
                ' Stays True unless a load fails. When nothing was queued it is still True, and an
                ' empty transaction is committed.
                Dim caricato As Boolean = True
                ' The queued deletes run in queue order, header then row for each race, clearing
                ' those races before the fresh data is loaded.
                For i = 0 To j - 1

                    Dim cmdd As New MySqlCommand(cancellazioni(i), cmysql)
                    cmdd.ExecuteNonQuery()
                Next

                ' The loads run only if at least one race was queued for deletion.
                If Not j = 0 Then
                    'leggiamo un file csv

                    Dim querycaricamento As String = "LOAD DATA LOW_PRIORITY  LOCAL INFILE '" + NomeFileCsvTestata.Replace("\", "/") + "' INTO TABLE classifichetestata FIELDS TERMINATED BY ';'  LINES TERMINATED BY '" & Environment.NewLine & "' ;"
                    ' Each load has its own Try, so a failed header load does not stop the row
                    ' load. If either fails, the deletes are undone and the old standings stay.
                    Try
                        cmdmysql = New MySqlCommand(querycaricamento, cmysql)
                        cmdmysql.ExecuteNonQuery()
                    Catch ex As Exception
                        Dim itm As ListViewItem = New ListViewItem
                        itm.Text = "Classifiche"
                        itm.SubItems.Add(inizio.ToString)
                        itm.SubItems.Add("Importazione classifiche individuali")
                        itm.SubItems.Add("ERROR  LOAD LOCAL INFILE testata - " & ex.Message)
                        caricato = False
                        Me.elaborazioni.Items.Add(itm)
                        ' The log call reads its four values back from the list item just added.
                        scrivilogerrori(Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).Text, CDate(Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(1).Text), Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(2).Text, Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(3).Text)
                    End Try
                    querycaricamento = "LOAD DATA LOW_PRIORITY LOCAL INFILE '" + NomeFileCsvRiga.Replace("\", "/") + "' INTO TABLE classificheriga FIELDS TERMINATED BY ';'  LINES TERMINATED BY '" & Environment.NewLine & "' ;"
                    Try
                        cmdmysql = New MySqlCommand(querycaricamento, cmysql)
                        cmdmysql.ExecuteNonQuery()

                    Catch ex As Exception
                        Dim itm As ListViewItem = New ListViewItem
                        itm.Text = "Classifiche"
                        itm.SubItems.Add(inizio.ToString)
                        itm.SubItems.Add("Importazione classifiche individuali")
                        itm.SubItems.Add("ERROR LOAD LOCAL INFILE riga - " & ex.Message)
                        caricato = False
                        Me.elaborazioni.Items.Add(itm)
                        scrivilogerrori(Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).Text, CDate(Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(1).Text), Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(2).Text, Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(3).Text)

                    End Try
                End If
                ' Rolling back restores the rows removed by the queued deletes whenever either
                ' bulk load failed.
                If caricato Then transazione.Commit() Else transazione.Rollback()

                ' Fill already closed the Jet connection; this call leaves it closed.
                cn.Close()
                ' The CSV files are deleted only on this path, after the transaction has ended.
                File.Delete(NomeFileCsvTestata)
                File.Delete(NomeFileCsvRiga)

            End If


        Catch ex As Exception
            Dim itm As ListViewItem = New ListViewItem
            itm.Text = "Classifiche"
            itm.SubItems.Add(inizio.ToString)
            itm.SubItems.Add("Importazione classifiche individuali ")
            ' i is the index of the row being processed in whichever loop ran last, which helps
            ' locate the failing record.
            itm.SubItems.Add("ERROR - " & i & " " & ex.Message)
            Me.elaborazioni.Items.Add(itm)
            scrivilogerrori(Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).Text, CDate(Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(1).Text), Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(2).Text, Me.elaborazioni.Items(Me.elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        ' Runs on both the success and the error path, so the MySQL connection is not left open
        ' after the method ends.
        If cmysql.State = ConnectionState.Open Then

            cmysql.Close()
        End If

    End Sub

#End Region

End Class
