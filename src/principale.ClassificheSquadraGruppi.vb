' Publishes the rankings of competitions running today from a local Access database to a MySQL
' database. importa_classifiche_squadra turns team ranking rows (groups 300 to 499) into three
' semicolon-separated csv files and bulk-loads them with LOAD DATA LOCAL INFILE. Before that, for
' each competition, it calls scrivi_gruppi_squadra and deletes the competition's old rows.
' importa_gruppi_classifiche upserts individual ranking groups and their category rows one
' statement at a time, and importa_gruppi_classifiche_squadre publishes only the team groups
' through the same helper. Every failure becomes a row in the elaborazioni list and is passed to
' scrivilogerrori.
Imports System.IO
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads every team ranking row of the running competitions in one query, then walks it once.
    ''' Each row adds a line to the testata file, zero to six lines to the riga file and, for group
    ''' 300 only, series lines to the serie file. After the loop the three files are loaded into
    ''' their MySQL tables. If the query returns rows (2024,5), (2024,5), (2024,7), the
    ''' per-competition block runs on the first and third rows only.
    ''' </summary>
    Private Sub importa_classifiche_squadra()
        ' The Jet connection is never opened here; OleDbDataAdapter.Fill opens a closed connection
        ' for the query and closes it again.
        Dim stringa_di_connessione As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim cn As OleDbConnection = New OleDb.OleDbConnection(stringa_di_connessione)
        Dim sql, sql_delete As String
        Dim data_inizio As Date
        ' One start time is shared by every log entry this run writes, so all its errors group
        ' under the same timestamp.
        data_inizio = Now
        ' The MySQL schema name is taken from generale.codicelicenza. The LOAD DATA LOCAL statements
        ' may read only files in the csv folder (AllowLoadLocalInfileInPath).
        Dim stringa_di_connessione_mysql As String = "server=server.example;database=" & generale.codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;AllowLoadLocalInfileInPath=" & IO.Path.Combine(Application.StartupPath, "csv") & ";POOLING=FALSE"
        Dim cn_mysql As MySqlConnection = New MySqlConnection(stringa_di_connessione_mysql)
        Try
            Dim ds = New DataSet
            Dim da = New OleDbDataAdapter
            Dim cmd = New OleDbCommand
            'Carica gare da file access
            ' The sort by anno and gara keeps each competition's rows together. The change check
            ' inside the loop depends on this to clear and refresh each competition only once.
            sql = "select classifiche.Anno, classifiche.Gara,Cod_Gruppo, classifiche.Posizione, classifiche.Nome, " &
             " classifiche.Reiscrizione," & vbCrLf & " Totale, Tot_Qualifica, Tot_Finale, Serie1, Serie2," &
            vbCrLf & "Serie3, Serie4, Serie5, Serie6, Serie7, Serie8, SerieF, Barrage1, Barrage2, Barrage3," &
            vbCrLf & "Americano1, Americano2, Americano3, Progressivo1, Reiscrizione1, Progressivo2, Reiscrizione2, Progressivo3, Reiscrizione3, Progressivo4, Reiscrizione4" &
            vbCrLf & ", Progressivo5, Reiscrizione5, Progressivo6, Reiscrizione6" &
            vbCrLf & "from classifiche, programma" &
            vbCrLf & "where (Cod_Gruppo >= 300 and Cod_Gruppo < 500) and programma.anno = classifiche.anno and classifiche.gara = programma.gara" &
            vbCrLf & " and  programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "# " &
            "order by classifiche.anno, classifiche.gara, cod_gruppo, Posizione   "
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            da.SelectCommand = cmd
            ' Later code reads columns by position: 0 Anno, 1 Gara, 2 Cod_Gruppo, 3 Posizione, 4
            ' Nome. Reordering the select list changes what goes into each csv field. The date
            ' filter keeps competitions whose data_inizio to data_fine span includes today; the #
            ' marks are Jet date literals.
            da.Fill(ds, "programma")
            ' With no rows, no MySQL connection is opened and no csv file is created.
            If ds.Tables(0).Rows.Count > 0 Then
                cn_mysql.Open()
                ' The deletes and the loads below are one transaction.
                Dim transazione As MySqlTransaction = cn_mysql.BeginTransaction()
                ' Cleared by any failed load below, which turns the final Commit into a Rollback.
                Dim caricato As Boolean = True
                Dim gara_1, anno_1 As Long
                ' Both start at 0, so the first row starts a new competition unless its Anno and
                ' Gara are both 0.
                anno_1 = 0
                gara_1 = 0
                ' Slashes and colons from the current time are replaced with spaces because
                ' Windows file names cannot contain them; a time such as 10:15:30 becomes 10 15
                ' 30. The files must sit in the csv folder named in AllowLoadLocalInfileInPath.
                Dim nome_file As String = Application.StartupPath + "\csv\classifichetestata" + Now.ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                Dim file_testata As FileStream = File.Create(nome_file)

                Dim nome_file_riga As String = Application.StartupPath + "\csv\classificheriga" + Now.ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                Dim file_riga As FileStream = File.Create(nome_file_riga)

                Dim nome_file_serie As String = Application.StartupPath + "\csv\classificheserie" + Now.ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                Dim file_serie As FileStream = File.Create(nome_file_serie)
                For jj = 0 To ds.Tables(0).Rows.Count - 1

                    ' Reopens the MySQL connection if it is found closed before the rows are
                    ' written.
                    If cn_mysql.State = ConnectionState.Closed Then
                        cn_mysql.Open()
                    End If
                    ' Val turns the Access values into numbers so they compare with the Long
                    ' trackers. Or evaluates both sides, and a change of either key starts a new
                    ' competition.
                    If Val(ds.Tables(0).Rows(jj).Item(0)) <> anno_1 Or Val(ds.Tables(0).Rows(jj).Item(1)) <> gara_1 Then
                        anno_1 = Val(ds.Tables(0).Rows(jj).Item(0))
                        gara_1 = Val(ds.Tables(0).Rows(jj).Item(1))
                        ' The group names are written before the rows of that competition are
                        ' deleted and reloaded, on the same MySQL connection.
                        scrivi_gruppi_squadra(cn, cn_mysql, anno_1, gara_1)
                        ' These deletes run once per competition, before any file is loaded, so
                        ' the later loads replace its rows instead of adding to them. If a load
                        ' below fails, they are undone and the old rows stay.
                        sql_delete = "delete from classifichetestatasquadra where Anno = " & anno_1.ToString & " and Gara = " & gara_1.ToString
                        Dim cmd_delete = New MySqlCommand(sql_delete, cn_mysql)
                        cmd_delete.ExecuteNonQuery()
                        sql_delete = "delete from classificherigasquadra where Anno = " & anno_1.ToString & " and Gara = " & gara_1.ToString
                        cmd_delete = New MySqlCommand(sql_delete, cn_mysql)
                        cmd_delete.ExecuteNonQuery()
                        sql_delete = "delete from classificasquadraserie where Anno = " & anno_1.ToString & " and Gara = " & gara_1.ToString
                        cmd_delete = New MySqlCommand(sql_delete, cn_mysql)
                        cmd_delete.ExecuteNonQuery()
                    End If

                    'scrittura file testata
                    Dim testata As String = ""
                    ' Writes Anno;Gara;Cod_Gruppo;Posizione;Nome;Totale;Tot_Qualifica;Tot_Finale;
                    ' with an empty Tot_Qualifica written as 0. LOAD DATA gets no column list, so
                    ' this field order has to follow the column order of
                    ' classifichetestatasquadra.
                    testata = ds.Tables(0).Rows(jj).Item(0).ToString & ";" & ds.Tables(0).Rows(jj).Item(1).ToString & ";" & ds.Tables(0).Rows(jj).Item(2).ToString & ";" & ds.Tables(0).Rows(jj).Item(3).ToString & ";" & ds.Tables(0).Rows(jj).Item(4).ToString & ";"
                    testata += ds.Tables(0).Rows(jj).Item("Totale").ToString + ";" + IIf(ds.Tables(0).Rows(jj).Item("Tot_Qualifica").ToString = "", "0", ds.Tables(0).Rows(jj).Item("Tot_Qualifica").ToString) + ";" + ds.Tables(0).Rows(jj).Item("Tot_Finale").ToString + ";"
                    testata += Environment.NewLine
                    ' GetBytes never adds a byte order mark, so the files hold no BOM bytes ahead
                    ' of the first field.
                    Dim byteData() As Byte = New UTF8Encoding(True).GetBytes(testata)
                    file_testata.Write(byteData, 0, byteData.Length)

                    'scrittura file riga
                    testata = ""
                    ' Slots 1 to 6 each become a line only when their Progressivo is not empty.
                    ' For example, Progressivo2 = 17 and Reiscrizione2 = 0 on row 2024, 5, 300, 1
                    ' give 2024;5;300;1;2;17;0.
                    For xCiclo = 1 To 6
                        If Not ds.Tables(0).Rows(jj).Item("Progressivo" & xCiclo.ToString).ToString = "" Then
                            testata = ds.Tables(0).Rows(jj).Item(0).ToString & ";" & ds.Tables(0).Rows(jj).Item(1).ToString & ";" & ds.Tables(0).Rows(jj).Item(2).ToString & ";" & ds.Tables(0).Rows(jj).Item(3).ToString & ";"
                            testata = testata & xCiclo.ToString & ";" & ds.Tables(0).Rows(jj).Item("Progressivo" & xCiclo.ToString).ToString & ";" & ds.Tables(0).Rows(jj).Item("Reiscrizione" & xCiclo.ToString).ToString
                            testata += Environment.NewLine
                            Dim byteData1() As Byte = New UTF8Encoding(True).GetBytes(testata)
                            file_riga.Write(byteData1, 0, byteData1.Length)
                        End If
                    Next

                    'scrittura file serie

                    If ds.Tables(0).Rows(jj).Item(2) = 300 Then 'solo quando trova la generale individuale
                        ' Steps 1 to 8 read Serie1 to Serie8, and step 9 reads SerieF. A final
                        ' series is therefore stored with index 9.
                        For yCiclo = 1 To 9
                            Dim f As String = "F"
                            If yCiclo <> 9 Then
                                f = yCiclo.ToString
                            End If

                            ' Series are skipped only when empty, so a series value of 0 is still
                            ' written.
                            If Not ds.Tables(0).Rows(jj).Item("Serie" & f).ToString = "" Then
                                testata = ""
                                testata = ds.Tables(0).Rows(jj).Item(0).ToString + ";" + ds.Tables(0).Rows(jj).Item(1).ToString + ";" + ds.Tables(0).Rows(jj).Item(4) + ";"
                                testata = testata & "1;" & yCiclo.ToString & ";" & ds.Tables(0).Rows(jj).Item("Serie" & f).ToString & ";"
                                testata += Environment.NewLine
                                Dim byteData2() As Byte = New UTF8Encoding(True).GetBytes(testata)
                                file_serie.Write(byteData2, 0, byteData2.Length)
                            End If
                        Next

                        For zCiclo = 1 To 3
                            ' Barrage and americano values are skipped both when empty and when
                            ' equal to "0".
                            If Not ds.Tables(0).Rows(jj).Item("Barrage" & zCiclo.ToString).ToString = "0" And Not ds.Tables(0).Rows(jj).Item("Barrage" & zCiclo.ToString).ToString = "" Then
                                testata = ""
                                testata = ds.Tables(0).Rows(jj).Item(0).ToString + ";" + ds.Tables(0).Rows(jj).Item(1).ToString + ";" + ds.Tables(0).Rows(jj).Item(4) + ";"
                                testata = testata & "2;" & zCiclo.ToString & ";" & ds.Tables(0).Rows(jj).Item("Barrage" & zCiclo.ToString).ToString & ";"
                                testata += Environment.NewLine
                                Dim byteData2() As Byte = New UTF8Encoding(True).GetBytes(testata)
                                file_serie.Write(byteData2, 0, byteData2.Length)
                            End If
                        Next
                        For yCiclo = 1 To 3
                            If Not ds.Tables(0).Rows(jj).Item("Americano" & yCiclo.ToString).ToString = "0" And Not ds.Tables(0).Rows(jj).Item("Americano" & yCiclo.ToString).ToString = "" Then
                                testata = ""
                                testata = ds.Tables(0).Rows(jj).Item(0).ToString + ";" + ds.Tables(0).Rows(jj).Item(1).ToString + ";" + ds.Tables(0).Rows(jj).Item(4) + ";"
                                testata = testata & "3;" & yCiclo.ToString & ";" & ds.Tables(0).Rows(jj).Item("Americano" & yCiclo.ToString).ToString & ";"
                                testata += Environment.NewLine
                                Dim byteData2() As Byte = New UTF8Encoding(True).GetBytes(testata)
                                file_serie.Write(byteData2, 0, byteData2.Length)
                            End If
                        Next
                    End If
                Next
                ' The streams are closed before loading so that all written bytes are in the
                ' files.
                file_testata.Close()
                file_riga.Close()
                file_serie.Close()
                Dim cmd_load As MySqlCommand
                Dim query_load As String
                ' LOAD DATA LOCAL needs this server setting as well as AllowLoadLocalInfileInPath
                ' in the connection string. Changing a global variable needs a privilege on the
                ' server account, and a failure here goes to the outer Catch and skips all three
                ' loads.
                query_load = "SET GLOBAL local_infile = true;"
                cmd_load = New MySqlCommand(query_load, cn_mysql)
                cmd_load.ExecuteNonQuery()
                'Carica valori sul file di testata
                query_load = "LOAD DATA LOW_PRIORITY  LOCAL INFILE '" +
                nome_file.Replace("\", "/") & "' INTO TABLE classifichetestatasquadra FIELDS TERMINATED BY ';'  LINES TERMINATED BY '" & Environment.NewLine & "' ;"
                ' Each load has its own Try, so a failure in one table is logged and the other two
                ' loads still run; all of them are committed only if none failed. The files are
                ' deleted afterwards either way.
                Try
                    ' Backslashes in the path become forward slashes because a backslash is an
                    ' escape character inside a MySQL string literal. LINES TERMINATED BY uses
                    ' Environment.NewLine, the same terminator each csv line was written with.
                    cmd_load = New MySqlCommand(query_load, cn_mysql)
                    cmd_load.ExecuteNonQuery()
                Catch ex_load As Exception
                    ' Each log row holds the section name, the start time, the step and the
                    ' message. scrivilogerrori then reads these back from the last item just added
                    ' to elaborazioni.
                    Dim item_1 As New ListViewItem
                    item_1.Text = "Classifiche Squadra"
                    item_1.SubItems.Add(data_inizio.ToString)
                    item_1.SubItems.Add("Importazione classifiche testata")
                    item_1.SubItems.Add("ERROR LOAD LOCAL INFILE testata - " & ex_load.Message)
                    caricato = False
                    elaborazioni.Items.Add(item_1)
                    scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
                End Try


                'Carica valori sul file di riga
                query_load = "LOAD DATA LOW_PRIORITY LOCAL INFILE '" +
                nome_file_riga.Replace("\", "/") & "' INTO TABLE classificherigasquadra FIELDS TERMINATED BY ';'  LINES TERMINATED BY '" & Environment.NewLine & "' ;"
                Try
                    cmd_load = New MySqlCommand(query_load, cn_mysql)
                    cmd_load.ExecuteNonQuery()
                Catch ex_load As Exception
                    Dim item_1 As New ListViewItem
                    item_1.Text = "Classifiche Squadra"
                    item_1.SubItems.Add(data_inizio.ToString)
                    item_1.SubItems.Add("Importazione classifiche riga")
                    item_1.SubItems.Add("ERROR  LOAD LOCAL INFILE riga - " & ex_load.Message)
                    caricato = False
                    elaborazioni.Items.Add(item_1)
                    scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
                End Try

                'Carica valori sul file della serie
                query_load = "LOAD DATA LOW_PRIORITY  LOCAL INFILE '" +
                nome_file_serie.Replace("\", "/") & "' INTO TABLE classificasquadraserie FIELDS TERMINATED BY ';'  LINES TERMINATED BY '" & Environment.NewLine & "' ;"
                Try
                    cmd_load = New MySqlCommand(query_load, cn_mysql)
                    cmd_load.ExecuteNonQuery()
                Catch ex_load As Exception
                    Dim item_1 As New ListViewItem
                    item_1.Text = "Classifiche Squadra"
                    item_1.SubItems.Add(data_inizio.ToString)
                    item_1.SubItems.Add("Importazione classifiche serie")
                    item_1.SubItems.Add("ERROR  LOAD LOCAL INFILE riga - " & ex_load.Message)
                    caricato = False
                    elaborazioni.Items.Add(item_1)
                    scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
                End Try
                ' Only this Commit makes the deletes and the three loads permanent. With caricato
                ' False, the old rows of every competition in the run are kept.
                If caricato Then transazione.Commit() Else transazione.Rollback()

                ' The csv files are removed after both Commit and Rollback.
                File.Delete(nome_file)
                File.Delete(nome_file_riga)
                File.Delete(nome_file_serie)

            End If
        Catch ex As Exception
            ' This handler covers the query, the file writing, the deletes and the SET GLOBAL
            ' step. It does not call Commit, so nothing written on this path is committed here.
            Dim item_1 As New ListViewItem
            item_1.Text = "Classifiche Squadra"
            item_1.SubItems.Add(data_inizio.ToString)
            item_1.SubItems.Add("Importazione classifiche")
            item_1.SubItems.Add("ERROR  - " & ex.Message)
            elaborazioni.Items.Add(item_1)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        ' The connection is closed whether or not the import succeeded.
        If cn_mysql.State = ConnectionState.Open Then
            cn_mysql.Close()
        End If
    End Sub

    ''' <summary>
    ''' For each group row of a running competition, this method upserts the group and then up to 50
    ''' category rows. Once per competition it also upserts group 0 as GENERALE INDIVIDUALE. Each
    ''' statement runs on its own with no transaction, so rows written before an exception stay.
    ''' </summary>
    Private Sub importa_gruppi_classifiche()
        Dim stringa_di_connessione As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim cn As OleDbConnection = New OleDb.OleDbConnection(stringa_di_connessione)
        Dim sql As String
        Dim data_inizio As Date
        data_inizio = Now
        ' No local infile path is set because this method only runs single-row statements.
        Dim stringa_di_connessione_mysql As String = "server=server.example;database=" & generale.codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim cn_mysql As MySqlConnection = New MySqlConnection(stringa_di_connessione_mysql)
        Try
            Dim ds = New DataSet
            Dim da = New OleDbDataAdapter
            Dim cmd = New OleDbCommand
            ' Columns are read by position from gruppiclassifiche.*, so 0 Anno, 1 Gara, 2 Gruppo,
            ' 3 Descrizione depend on that table's column order. Sorting by anno and gara keeps
            ' each competition's groups together for the change check below.
            sql = "select gruppiclassifiche.* from gruppiclassifiche, programma " +
            "where gruppiclassifiche.anno = programma.anno and gruppiclassifiche.gara = programma.gara" +
            " and  programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "# " &
            "order by programma.anno, programma.gara, gruppo"
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            da.SelectCommand = cmd
            da.Fill(ds, "programma")
            If ds.Tables(0).Rows.Count > 0 Then
                cn_mysql.Open()
                ' Both trackers start at 0, so the first row starts a new competition unless its
                ' Anno and Gara are both 0.
                Dim anno As Long
                Dim gara As Long
                For ii = 0 To ds.Tables(0).Rows.Count - 1
                    If cn_mysql.State = ConnectionState.Closed Then
                        cn_mysql.Open()
                    End If
                    ' Gara is compared as read from Access without Val, and Or checks both keys.
                    If anno <> Val(ds.Tables(0).Rows(ii).Item(0)) Or gara <> ds.Tables(0).Rows(ii).Item(1) Then
                        anno = Val(ds.Tables(0).Rows(ii).Item(0))
                        gara = ds.Tables(0).Rows(ii).Item(1)
                        ' On a duplicate key only Descrizione is reset; an existing TipoFinale
                        ' stays as it is.
                        sql = "Insert into gruppiclassifiche (Anno, Gara, Gruppo, Descrizione,TipoFinale) VALUES ("
                        sql = sql & "@anno , @gara , 0 , "
                        sql = sql & "'GENERALE INDIVIDUALE', '') ON DUPLICATE KEY UPDATE Descrizione = 'GENERALE INDIVIDUALE'"
                        Dim comando_generale = New MySqlCommand(sql, cn_mysql)
                        comando_generale.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(ii).Item(0).ToString)
                        comando_generale.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(ii).Item(1).ToString)
                        comando_generale.ExecuteNonQuery()
                    End If
                    ' On a duplicate key only Descrizione is updated; TipoFinale is set only when
                    ' the row is first inserted.
                    sql = "Insert into gruppiclassifiche (Anno, Gara, Gruppo, Descrizione, TipoFinale) VALUES ("
                    sql = sql & "@anno , @gara , @gruppo , "
                    sql = sql & "@descrizione , @tipofinale ) ON DUPLICATE KEY UPDATE " &
                                      "Descrizione = @descrizione"
                    Dim comando_mysql = New MySqlCommand(sql, cn_mysql)
                    comando_mysql.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(ii).Item(0).ToString)
                    comando_mysql.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(ii).Item(1).ToString)
                    comando_mysql.Parameters.AddWithValue("@gruppo", ds.Tables(0).Rows(ii).Item(2).ToString)
                    comando_mysql.Parameters.AddWithValue("@descrizione", ds.Tables(0).Rows(ii).Item(3).ToString)
                    comando_mysql.Parameters.AddWithValue("@tipofinale", ds.Tables(0).Rows(ii).Item("TipoFinale").ToString)
                    comando_mysql.ExecuteNonQuery()
                    ' Slots Cat1/Qua1 to Cat50/Qua50 are written when either value is non-blank
                    ' after trimming, and the slot number is stored as Valore. For example, only
                    ' Cat3 being filled writes Valore 3 with an empty Qualifica. Slots that are
                    ' blank are skipped, and no statement touches their rows.
                    For jj = 1 To 50
                        If ds.Tables(0).Rows(ii).Item("Cat" & jj.ToString).ToString.Trim <> "" Or ds.Tables(0).Rows(ii).Item("Qua" & jj.ToString).ToString.Trim <> "" Then
                            sql = "insert into gruppiclassificheriga (Anno, Gara, Gruppo,Valore , Categoria,Qualifica) values ("
                            sql = sql & "@anno , @gara , @gruppo , " & jj.ToString & " , "
                            sql = sql & "@categoria , @qualifica) ON DUPLICATE KEY UPDATE"
                            sql = sql & " Categoria = @categoria , Qualifica = @qualifica"
                            Dim cmd_scrittura = New MySqlCommand(sql, cn_mysql)
                            cmd_scrittura.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(ii).Item(0).ToString)
                            cmd_scrittura.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(ii).Item(1).ToString)
                            cmd_scrittura.Parameters.AddWithValue("@gruppo", ds.Tables(0).Rows(ii).Item(2).ToString)
                            cmd_scrittura.Parameters.AddWithValue("@categoria", ds.Tables(0).Rows(ii).Item("Cat" & jj.ToString).ToString.Trim)
                            cmd_scrittura.Parameters.AddWithValue("@qualifica", ds.Tables(0).Rows(ii).Item("Qua" & jj.ToString).ToString.Trim)
                            cmd_scrittura.ExecuteNonQuery()
                        End If
                    Next
                Next
            End If
            cn.Close()
        Catch ex As Exception
            ' Unlike the other handlers, the message goes in the step column and ERROR in the last
            ' one.
            Dim item_1 As New ListViewItem
            item_1.Text = "Gruppi Classifiche"
            item_1.SubItems.Add(data_inizio.ToString)
            item_1.SubItems.Add("Importazione gruppi classifiche - " & ex.Message)
            item_1.SubItems.Add("ERROR")
            elaborazioni.Items.Add(item_1)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        If cn_mysql.State = ConnectionState.Open Then
            cn_mysql.Close()
        End If
    End Sub
    ''' <summary>
    ''' Publishes the team ranking groups of the running competitions, as importa_gruppi_classifiche
    ''' does for the individual ones.
    ''' </summary>
    Private Sub importa_gruppi_classifiche_squadre()
        Dim cn As OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase)
        Dim data_inizio As Date = Now
        Dim cn_mysql As MySqlConnection = New MySqlConnection("server=server.example;database=" & generale.codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE")
        Try
            Dim ds = New DataSet
            Dim da = New OleDbDataAdapter
            Dim cmd = New OleDbCommand
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            ' Only the keys of competitions whose date span includes today are read, and each one
            ' is handed to scrivi_gruppi_squadra.
            cmd.CommandText = "select anno, gara from programma where data_inizio <= #" & prepara_data_now(Now) & "# and data_fine >= #" & prepara_data_now(Now) & "# order by anno, gara"
            da.SelectCommand = cmd
            da.Fill(ds, "programma")
            If ds.Tables(0).Rows.Count > 0 Then
                cn_mysql.Open()
                For ii = 0 To ds.Tables(0).Rows.Count - 1
                    ' Every competition uses the one open MySQL connection. An exception in one
                    ' competition ends the loop, and the competitions after it are skipped for
                    ' this run.
                    scrivi_gruppi_squadra(cn, cn_mysql, Val(ds.Tables(0).Rows(ii).Item(0)), Val(ds.Tables(0).Rows(ii).Item(1)))
                Next
            End If
        Catch ex As Exception
            Dim item_1 As New ListViewItem
            item_1.Text = "Gruppi Classifiche Squadra"
            item_1.SubItems.Add(data_inizio.ToString)
            item_1.SubItems.Add("Importazione gruppi classifiche squadra")
            item_1.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(item_1)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        If cn_mysql.State = ConnectionState.Open Then
            cn_mysql.Close()
        End If
    End Sub

    ''' <summary>
    ''' Publishes one competition's team ranking groups (300 to 499) into gruppiclassifichesquadra.
    ''' </summary>
    Private Sub scrivi_gruppi_squadra(cn As OleDbConnection, cn_mysql As MySqlConnection, anno_1 As Long, gara_1 As Long)
        Dim sql As String
        Dim ds = New DataSet
        Dim da = New OleDbDataAdapter
        Dim cmd = New OleDbCommand
        ' Anno is compared as a quoted value and Gara as a number; groups from 500 up are
        ' individual ones.
        sql = "Select distinct(cod_gruppo), Descrizione from classifiche where cod_gruppo >= 300 And cod_gruppo < 500 And " &
                                       "Anno = " & Chr(34) & anno_1.ToString & Chr(34) & " and Gara = " & gara_1.ToString
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = sql
        da.SelectCommand = cmd
        ' When the competition has no team groups, the table is empty and nothing is written.
        da.Fill(ds, "classifichesquadra")
        For ii = 0 To ds.Tables("classifichesquadra").Rows.Count - 1
            ' Anno and Gara are Long values and are written into the statement as plain digits,
            ' while the group and its description go in as parameters.
            sql = "insert into gruppiclassifichesquadra ( Anno, Gara, Gruppo, Descrizione) values (" & anno_1.ToString & " , " & gara_1.ToString & " , "
            sql = sql & "@gruppo , @descrizione) ON DUPLICATE KEY UPDATE " &
                          "Descrizione =  @descrizione"
            Dim comando_mysql = New MySqlCommand(sql, cn_mysql)
            comando_mysql.Parameters.AddWithValue("@gruppo", ds.Tables("classifichesquadra").Rows(ii).Item(0).ToString)
            comando_mysql.Parameters.AddWithValue("@descrizione", ds.Tables("classifichesquadra").Rows(ii).Item(1).ToString)
            comando_mysql.ExecuteNonQuery()
        Next
    End Sub

End Class
