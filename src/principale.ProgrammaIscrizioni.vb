' Copies data from a local Jet (Access) database into a remote MySQL server. The data covers the
' competition programme in a window around today, the cartridge and gun code tables, the
' registrations with their class spec values, and a company register. Each method opens its own
' OleDb and MySQL connections, reads a whole local result into a DataSet through an
' OleDbDataAdapter, then writes the rows remotely, mostly as INSERT ... ON DUPLICATE KEY UPDATE,
' so running it again updates rows instead of duplicating them. leggi_aggiorna_programma sets the
' shared fields datameno2 and data2, which leggi_iscrizioni also reads, and it ends by calling
' leggi_cartucce and leggi_fucili. Errors are caught inside each method, so a failure never stops
' the calls that follow.
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Upserts every row of the local TabCartucce into the remote cartucce table, one statement per
    ''' row, and reports progress in the elaborazione label.
    ''' </summary>
    Private Sub leggi_cartucce()
        Dim stringa_conn As String
        Dim selezione As String
        Dim connessione As OleDbConnection
        Dim parametri As OleDbCommand
        Dim selezionati As OleDbDataAdapter
        Dim registroprogramma As DataSet
        Dim importati As Integer
        Dim comando As MySqlCommand
        Dim connessioneMy As MySqlConnection
        Dim stringaconnMy As String

        elaborazione.Text = "Importazione cartucce in corso..."
        ' Lets the form repaint the label before the blocking database work, since all of this
        ' runs on the UI thread.
        Application.DoEvents()

        stringa_conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        connessione = New OleDbConnection(stringa_conn)

        ' Targets the database named by codicelicenza. With pooling off, Close really ends the
        ' session, so every call pays for a fresh TLS handshake.
        stringaconnMy = "server=db.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"

        connessioneMy = New MySqlConnection(stringaconnMy)

        Try

            ' The MySQL connection is opened before the read, so this method connects even when
            ' TabCartucce is empty, unlike leggi_fucili.
            connessioneMy.Open()


            selezione = "Select * from TabCartucce order by Codice"

            registroprogramma = New DataSet
            selezionati = New OleDbDataAdapter
            parametri = New OleDbCommand
            With parametri
                .Connection = connessione
                .CommandType = CommandType.Text
                .CommandText = selezione
            End With
            selezionati.SelectCommand = parametri
            ' Fill opens the closed OleDb connection itself and closes it again when done.
            selezionati.Fill(registroprogramma, "programma")

            If registroprogramma.Tables(0).Rows.Count > 0 Then
                For importati = 0 To registroprogramma.Tables(0).Rows.Count - 1
                    selezione = "Insert into cartucce (Codice, Descrizione) Values (@Codice , @Descrizione) "
                    ' A row whose key already exists remotely only gets its Descrizione
                    ' overwritten, so codes are never duplicated and descriptions follow the local
                    ' table.
                    selezione = selezione & " ON DUPLICATE KEY UPDATE Descrizione = @Descrizione"

                    comando = New MySqlCommand
                    With comando
                        .CommandText = selezione
                        .Connection = connessioneMy
                        ' Columns are taken by position (0 = code, 1 = description) and trimmed. A
                        ' DBNull becomes an empty string through ToString.
                        .Parameters.AddWithValue("@Codice", registroprogramma.Tables(0).Rows(importati).Item(0).ToString.Trim)
                        .Parameters.AddWithValue("@Descrizione", registroprogramma.Tables(0).Rows(importati).Item(1).ToString.Trim)
                    End With
                    comando.ExecuteNonQuery()
                Next
            End If
            connessione.Close()
        Catch ex As Exception
            ' The failure becomes a four-column row in elaborazioni: section, time, table being
            ' aligned, and the message prefixed with "ERROR - ".
            Dim linea As New ListViewItem
            linea.Text = "Cartucce"
            linea.SubItems.Add(Now.ToString)
            linea.SubItems.Add("Allineamento tabella 'cartucce'")
            linea.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(linea)
            ' Passes the texts of the list's last item, the row just added, to scrivilogerrori.
            Call scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        ' Runs whether or not an exception occurred. The state check avoids closing a connection
        ' that failed to open.
        If connessioneMy.State = ConnectionState.Open Then connessioneMy.Close()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Publishes the Programma rows starting between datameno2 and data2 into the remote programma
    ''' table, as an upsert on Anno and Gara with the columns copied by name, then aligns cartucce
    ''' and fucili, whose codes the registrations use.
    ''' </summary>
    Private Sub leggi_aggiorna_programma()
        Dim selezione As String
        Dim connessione As OleDbConnection
        Dim parametri As OleDbCommand
        Dim selezionati As OleDbDataAdapter
        Dim registroprogramma As DataSet
        Dim comando As MySqlCommand
        Dim connessioneMy As MySqlConnection

        elaborazione.Text = "Importazione programma in corso..."
        Application.DoEvents()
        ' Sets the shared window fields, which leggi_iscrizioni also reads. With today on the
        ' 10th, the window runs from the 8th to the 12th, both ends included by the >= and <=
        ' below.
        datameno2 = Today.AddDays(-2)
        data2 = Today.AddDays(2)

        connessione = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase)
        connessioneMy = New MySqlConnection("server=db.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE")
        Try
            ' The dates go into Jet #...# literals, formatted by prepara_data_now.
            selezione = "Select * from Programma where Data_Inizio >= #" & prepara_data_now(datameno2) & "# and Data_Inizio <= #" & prepara_data_now(data2) & "#"
            registroprogramma = New DataSet
            selezionati = New OleDbDataAdapter
            parametri = New OleDbCommand
            With parametri
                .Connection = connessione
                .CommandType = CommandType.Text
                .CommandText = selezione
            End With
            selezionati.SelectCommand = parametri
            selezionati.Fill(registroprogramma, "programma")

            If registroprogramma.Tables(0).Rows.Count > 0 Then
                ' Connects only when there is something to publish.
                connessioneMy.Open()
                For importati = 0 To registroprogramma.Tables(0).Rows.Count - 1
                    ' Columns go by name, as in importa_societa; values keep their type.
                    Dim campi As String = ""
                    Dim valori As String = ""
                    Dim aggiorna As String = ""
                    comando = New MySqlCommand
                    ' Column lists are rebuilt for each row from the DataTable schema. For columns
                    ' Anno, Gara the three strings become "Anno , Gara", "@valore0 , @valore1" and
                    ' "Anno = values(Anno) , Gara = values(Gara)".
                    For incolonna = 0 To registroprogramma.Tables(0).Columns.Count - 1
                        Dim nomeColonna As String = registroprogramma.Tables(0).Columns(incolonna).ColumnName
                        Dim nomeParametro As String = "@valore" & incolonna.ToString
                        If incolonna > 0 Then
                            campi = campi & " , "
                            valori = valori & " , "
                            aggiorna = aggiorna & " , "
                        End If
                        campi = campi & nomeColonna
                        valori = valori & nomeParametro
                        ' values(col) stands for the value the failed insert would have written,
                        ' so a duplicate key rewrites every column with the local data.
                        aggiorna = aggiorna & nomeColonna & " = values(" & nomeColonna & ")"
                        comando.Parameters.AddWithValue(nomeParametro, registroprogramma.Tables(0).Rows(importati).Item(incolonna))
                    Next
                    With comando
                        ' Each row gets its own command, so the parameter names @valore0,
                        ' @valore1, ... can repeat across rows without clashing.
                        .CommandText = "insert into programma (" & campi & ") VALUES (" & valori & ") ON DUPLICATE KEY UPDATE " & aggiorna
                        .Connection = connessioneMy
                    End With
                    comando.ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            Dim linea As New ListViewItem
            linea.Text = "Programma"
            linea.SubItems.Add(Now.ToString)
            linea.SubItems.Add("Allineamento tabella 'programma'")
            linea.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(linea)
            Call scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        If connessioneMy.State = ConnectionState.Open Then connessioneMy.Close()
        ' Both code tables are aligned after the programme, even when the programme step failed,
        ' because the catch does not leave the method.
        leggi_cartucce()
        leggi_fucili()
    End Sub

    ''' <summary>
    ''' Same upsert as leggi_cartucce, but reads TabFucili and writes to the remote fucili table.
    ''' </summary>
    Private Sub leggi_fucili()
        Dim stringa_conn As String
        Dim selezione As String
        Dim connessione As OleDbConnection
        Dim parametri As OleDbCommand
        Dim selezionati As OleDbDataAdapter
        Dim registroprogramma As DataSet
        Dim importati As Integer
        Dim comando As MySqlCommand
        Dim connessioneMy As MySqlConnection
        Dim stringaconnMy As String

        elaborazione.Text = "Importazione fucili in corso..."
        Application.DoEvents()

        stringa_conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        connessione = New OleDbConnection(stringa_conn)

        stringaconnMy = "server=db.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        connessioneMy = New MySqlConnection(stringaconnMy)

        Try


            selezione = "Select * from TabFucili order by Codice"

            registroprogramma = New DataSet
            selezionati = New OleDbDataAdapter
            parametri = New OleDbCommand
            With parametri
                .Connection = connessione
                .CommandType = CommandType.Text
                .CommandText = selezione
            End With
            selezionati.SelectCommand = parametri
            selezionati.Fill(registroprogramma, "programma")

            If registroprogramma.Tables(0).Rows.Count > 0 Then
                ' Opened only when rows exist, so an empty TabFucili never contacts the server.
                connessioneMy.Open()
                For importati = 0 To registroprogramma.Tables(0).Rows.Count - 1
                    selezione = "Insert into fucili (Codice, Descrizione) Values (@Codice , @Descrizione)"
                    selezione = selezione & " ON DUPLICATE KEY UPDATE Descrizione = @Descrizione"

                    comando = New MySqlCommand
                    With comando
                        .CommandText = selezione
                        .Connection = connessioneMy
                        .Parameters.AddWithValue("@Codice", registroprogramma.Tables(0).Rows(importati).Item(0).ToString.Trim)
                        .Parameters.AddWithValue("@Descrizione", registroprogramma.Tables(0).Rows(importati).Item(1).ToString.Trim)
                    End With
                    comando.ExecuteNonQuery()
                Next
            End If
            connessione.Close()
        Catch ex As Exception
            Dim linea As New ListViewItem
            linea.Text = "Fucili"
            linea.SubItems.Add(Now.ToString)
            linea.SubItems.Add("Allineamento tabella 'fucili'")
            linea.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(linea)
            Call scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        If connessioneMy.State = ConnectionState.Open Then connessioneMy.Close()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Sends all local registrations of the programme window to the remote iscrizioni table as a
    ''' single multi-row upsert. Non-empty Class_Spec1..9 values go in one more batch to
    ''' iscrizioniclassspec.
    ''' </summary>
    Private Sub leggi_iscrizioni()
        Dim stringa_conn As String
        Dim programma As String
        Dim selezione As String
        Dim connessione As OleDbConnection
        Dim parametri As OleDbCommand
        Dim selezionati As OleDbDataAdapter
        Dim registroprogramma As DataSet
        Dim comando As MySqlCommand
        Dim connessioneMy As MySqlConnection
        Dim stringaconnMy As String
        Dim InsertMySql As String
        Dim InsertIscrClassSpec As String = ""
        Dim UpdateMySql As String = ""
        Dim InsertClassSpec As String = ""
        Dim ValoriClassSpec As String = ""
        Dim DuplicateKeyu As String = ""

        Dim contaimp As Integer

        Dim HasClassSpec As Boolean

        elaborazione.Text = "Importazione iscrizioni in corso..."

        Application.DoEvents()

        stringa_conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        connessione = New OleDbConnection(stringa_conn)


        stringaconnMy = "server=db.example;database=" & codicelicenza & ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"

        connessioneMy = New MySqlConnection(stringaconnMy)

        Try

            ' Positions matter below: 0 Anno, 1 Gara, 2 Progressivo, 3 Reiscrizione, 4 Codice, 7
            ' Data_Nascita, 15 Calibro, 16 BibNumber, 17 to 25 Class_Spec1 to Class_Spec9.
            programma = "Select Iscrizioni.Anno, Iscrizioni.Gara, Progressivo, Iscrizioni.Reiscrizione, Codice, Cognome_Nome, Tessera, Data_Nascita, Nazione, Categoria, Qualifica, Squadra, Cat_Squadra, Fucile, Cartucce, Calibro, Iscrizioni.BibNumber, Class_Spec1, Class_Spec2, Class_Spec3, Class_Spec4, Class_Spec5, Class_Spec6, Class_Spec7, Class_Spec8, Class_Spec9 from Iscrizioni, Programma "
            ' Uses datameno2 and data2 as last set by leggi_aggiorna_programma, joining on Anno
            ' and Gara so only registrations for competitions in the window are read.
            programma = programma & " where (programma.Data_Inizio >=#" & prepara_data_now(datameno2) & "# and programma.Data_Inizio <= #" & prepara_data_now(data2) & "#)  and Iscrizioni.Anno = Programma.Anno and Iscrizioni.Gara = Programma.Gara"

            registroprogramma = New DataSet
            selezionati = New OleDbDataAdapter
            parametri = New OleDbCommand
            With parametri
                .Connection = connessione
                .CommandType = CommandType.Text
                .CommandText = programma
            End With
            selezionati.SelectCommand = parametri
            selezionati.Fill(registroprogramma, "programma")

            Dim indice As Integer
            If registroprogramma.Tables(0).Rows.Count > 0 Then
                connessioneMy.Open()
                ' Only the schema is wanted here: Fill still creates the columns when no row comes
                ' back, and their names are used for the insert and update lists.
                selezione = "Select * from iscrizioni limit 0,1"
                Dim selectimysql2 = New MySqlDataAdapter()
                selectimysql2.SelectCommand = New MySqlCommand(selezione, connessioneMy)
                Dim SelectDutable As New DataTable
                selectimysql2.Fill(SelectDutable)
                ' One command gathers the parameters of every row, so the whole batch goes to the
                ' server in a single ExecuteNonQuery.
                comando = New MySqlCommand

                For contaimp = 0 To registroprogramma.Tables(0).Rows.Count - 1
                    If connessioneMy.State = ConnectionState.Closed Then connessioneMy.Open()

                    elaborazione.Text = "Importazione " & contaimp.ToString & " di " & registroprogramma.Tables(0).Rows.Count.ToString
                    ValoriClassSpec = " VALUES ("
                    ' The header and column list are written only for the first row. Later rows
                    ' only append their VALUES tuple to the same string.
                    If contaimp = 0 Then InsertMySql = "insert into iscrizioni ("

                    ' Rebuilt for each row with identical content. The copy from the last row is
                    ' the one used.
                    DuplicateKeyu = " ON DUPLICATE KEY UPDATE "

                    ' Local columns 0 to 16 map by position onto the first 17 remote columns, so
                    ' the remote column order must match the select list above.
                    For indice = 0 To 16
                        ' The row number is part of the name because all rows share one command.
                        ' Row 2, column 7 becomes "@valore2_7".
                        Dim nomeParametro As String = "@valore" & contaimp.ToString & "_" & indice.ToString
                        If contaimp = 0 Then
                            InsertMySql = InsertMySql & SelectDutable.Columns.Item(indice).ColumnName
                        End If
                        DuplicateKeyu = DuplicateKeyu & " " & SelectDutable.Columns.Item(indice).ColumnName & "=values(" & SelectDutable.Columns.Item(indice).ColumnName & ") "
                        ' Net effect of the branches: column 7 is converted as a date. Columns 4,
                        ' 15 and 16 become "0" when blank, a DBNull included, since its ToString
                        ' is "". Every other column goes as its trimmed text.
                        If indice <> 7 Then
                            If indice <> 16 And indice <> 4 Then
                                If indice = 15 Then
                                    ValoriClassSpec = ValoriClassSpec + " " & nomeParametro & " "
                                    comando.Parameters.AddWithValue(nomeParametro, IIf(IsDBNull(registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim) Or registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim = "", "0", registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim))
                                Else
                                    ValoriClassSpec = ValoriClassSpec + " " & nomeParametro & " "
                                    comando.Parameters.AddWithValue(nomeParametro, registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim)
                                End If

                            Else
                                If indice = 15 Then
                                    ValoriClassSpec = ValoriClassSpec + " " & nomeParametro & " "
                                    comando.Parameters.AddWithValue(nomeParametro, IIf(IsDBNull(registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim) Or registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim = "", "0", registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim))

                                Else
                                    ValoriClassSpec = ValoriClassSpec + " " & nomeParametro & " "
                                    comando.Parameters.AddWithValue(nomeParametro, IIf(IsDBNull(registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim) Or registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim = "", "0", registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim))

                                End If
                            End If
                        Else
                            ValoriClassSpec = ValoriClassSpec + " " & nomeParametro & " "
                            ' An empty birth date is sent as 1900-01-01. Any other date is
                            ' reformatted by convertidatasbarra.
                            comando.Parameters.AddWithValue(nomeParametro, IIf(registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString = "", "1900-01-01", convertidatasbarra(registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString)))

                        End If


                        ' The separator is skipped only at the remote table's last column, so the
                        ' lists close without a trailing comma when column 16 is that last column.
                        If indice <> SelectDutable.Columns.Count - 1 Then
                            If contaimp = 0 Then
                                InsertMySql = InsertMySql + " , "
                            End If
                            ValoriClassSpec = ValoriClassSpec + " , "
                            DuplicateKeyu = DuplicateKeyu + " , "
                        End If


                    Next

                    If contaimp = 0 Then InsertMySql = InsertMySql + ")"
                    ValoriClassSpec = ValoriClassSpec + ")"

                    If contaimp = 0 Then
                        InsertMySql = InsertMySql + ValoriClassSpec

                    Else
                        ' Drops the first 8 characters, " VALUES ", keeping "( @valore1_0 , ...
                        ' )". The statement then grows as "insert into iscrizioni (...) VALUES
                        ' (row0) , (row1) ...".
                        ValoriClassSpec = Strings.Right(ValoriClassSpec, ValoriClassSpec.Length - 8)
                        InsertMySql = InsertMySql + ValoriClassSpec

                    End If

                    ' Tuples are joined by commas, and the last row gets none, so the statement
                    ' ends on a closing parenthesis.
                    If contaimp <> registroprogramma.Tables(0).Rows.Count - 1 Then
                        InsertMySql = InsertMySql + " , "
                    End If

                    ' Only non-blank class spec fields produce a row. A registration with
                    ' Class_Spec3 alone yields one tuple with NumeroClassSpec 3.
                    For indice = 17 To 25

                        If registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim <> "" Then
                            HasClassSpec = True

                            InsertIscrClassSpec = "Insert into iscrizioniclassspec (Anno, Gara, ProgressivoIscr, Reiscrizione, NumeroClassSpec, Valore) " _
                                          & " VALUES "

                            ' Anno, Gara, Progressivo and Reiscrizione are written as bare text
                            ' into the SQL. Only the class spec value is quoted.
                            InsertClassSpec = InsertClassSpec + " (" & registroprogramma.Tables(0).Rows(contaimp).Item(0).ToString.Trim & " , " & registroprogramma.Tables(0).Rows(contaimp).Item(1).ToString.Trim & " , "
                            InsertClassSpec = InsertClassSpec + " " & registroprogramma.Tables(0).Rows(contaimp).Item(2).ToString.Trim & " , " & registroprogramma.Tables(0).Rows(contaimp).Item(3).ToString.Trim & " , "
                            ' NumeroClassSpec is the class spec number: field 17 (Class_Spec1) is 1.
                            InsertClassSpec = InsertClassSpec + " " & (indice - 16).ToString & " , '" & registroprogramma.Tables(0).Rows(contaimp).Item(indice).ToString.Trim & "') , "

                            UpdateMySql = " ON DUPLICATE KEY UPDATE  Anno = values(anno), Gara = values(gara), progressivoiscr = values(ProgressivoIscr), 
                                              Reiscrizione = values(Reiscrizione), numeroclassspec = values(NumeroClassSpec), valore = values(Valore)"
                        End If

                    Next

                Next


                ' Each tuple ends in ") , ". Cutting 3 characters leaves its closing ")", as in
                ' "(2024 , 5 , 1 , 0 , 1 , 'A') , " becoming "(2024 , 5 , 1 , 0 , 1 , 'A')".
                If HasClassSpec Then InsertClassSpec = Strings.Left(InsertClassSpec, InsertClassSpec.Length - 3)

                With comando
                    ' All registrations are upserted by this one statement. If it throws, the
                    ' catch is reached and the class spec batch below is never sent.
                    .CommandText = InsertMySql + DuplicateKeyu
                    .Connection = connessioneMy
                    .ExecuteNonQuery()
                End With

                ' The class spec statement runs only if at least one class spec value was found,
                ' since all three strings start empty.
                If InsertIscrClassSpec.Trim <> "" And InsertClassSpec.Trim <> "" And UpdateMySql <> "" Then
                    comando = New MySqlCommand(InsertIscrClassSpec & InsertClassSpec & UpdateMySql, connessioneMy)
                    comando.ExecuteNonQuery()
                End If


            End If
            ' Reached only when no exception was thrown. On failure, only the MySQL connection is
            ' closed below.
            connessione.Close()
        Catch ex As Exception
            Dim linea As New ListViewItem
            linea.Text = "Iscrizioni"
            linea.SubItems.Add(Now.ToString)
            linea.SubItems.Add("Allineamento Tabella Iscrizioni")
            linea.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(linea)
            Call scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        If connessioneMy.State = ConnectionState.Open Then connessioneMy.Close()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Copies every row of Anagra from a fixed local file into the societa table of the
    ''' impostazioni database, one plain insert per row.
    ''' </summary>
    Private Sub importa_societa()
        Dim stringa_conn As String
        Dim programma As String
        Dim selezione As String
        Dim connessione As OleDbConnection
        Dim parametri As OleDbCommand
        Dim selezionati As OleDbDataAdapter
        Dim registroprogramma As DataSet
        Dim importati As Integer
        Dim comando As MySqlCommand
        Dim connessioneMy As MySqlConnection
        Dim stringaconnMy As String

        ' The path is fixed here rather than taken from xDataBase.
        stringa_conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\GestGare\fitav\societa.mdb"
        connessione = New OleDbConnection(stringa_conn)

        ' Targets the impostazioni database instead of the one named by codicelicenza.
        stringaconnMy = "server=db.example;database=impostazioni;user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        connessioneMy = New MySqlConnection(stringaconnMy)
        Try

            programma = "select * from Anagra"
            registroprogramma = New DataSet
            selezionati = New OleDbDataAdapter
            parametri = New OleDbCommand
            With parametri
                .Connection = connessione
                .CommandType = CommandType.Text
                .CommandText = programma
            End With
            selezionati.SelectCommand = parametri
            selezionati.Fill(registroprogramma, "programma")

            If registroprogramma.Tables(0).Rows.Count > 0 Then
                connessioneMy.Open()
                For importati = 0 To registroprogramma.Tables(0).Rows.Count - 1
                    ' This is a plain insert with no ON DUPLICATE KEY clause. A key already
                    ' present remotely makes ExecuteNonQuery throw, which ends the loop, and the
                    ' rows inserted before it stay.
                    selezione = "insert into societa ("
                    Dim valori As String = ""
                    comando = New MySqlCommand
                    For incolonna = 0 To registroprogramma.Tables(0).Columns.Count - 1
                        selezione = selezione & " " & registroprogramma.Tables(0).Columns(incolonna).ColumnName

                        Dim nomeParametro As String = "@valore" & incolonna.ToString
                        valori = valori & " " & nomeParametro & " "
                        ' Every value is sent as text through ToString, unlike
                        ' leggi_aggiorna_programma, which keeps the original types.
                        comando.Parameters.AddWithValue(nomeParametro, registroprogramma.Tables(0).Rows(importati).Item(incolonna).ToString)

                        If incolonna <> registroprogramma.Tables(0).Columns.Count - 1 Then
                            selezione = selezione & " , "

                            valori = valori & " , "

                        End If
                    Next

                    selezione = selezione & ") VALUES ("
                    selezione = selezione & valori & ")"

                    With comando
                        .CommandText = selezione
                        .Connection = connessioneMy
                    End With
                    comando.ExecuteNonQuery()

                Next

                ' Both connections are closed here only when rows were read. The check after the
                ' catch covers the other paths.
                connessioneMy.Close()
                connessione.Close()
            End If


        Catch ex As Exception
            ' Errors are shown in a message box instead of being added to elaborazioni and
            ' scrivilogerrori.
            MsgBox(ex.Message)
        End Try
        ' Closes the MySQL connection left open when an insert threw partway through the loop.
        If connessioneMy.State = ConnectionState.Open Then connessioneMy.Close()

    End Sub

End Class
