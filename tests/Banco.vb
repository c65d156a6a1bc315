Imports System.Reflection
Imports MySql.Data.MySqlClient
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared by the tests: the form as Main makes it, and rows put into and read from the stand-ins
''' (started by stubs/avvia.sh).
''' </summary>
Public Module Banco
    Public Const Codice As String = "GG00001"
    Private ultima As principale

    ' The form as Main makes it, with Load run on a setup.txt written here. Under dotnet test the
    ' program's folder (Application.StartupPath) is the test host's: its data files go there too.
    Public Function NuovaForma(Optional sorgente As String = "E", Optional epMode As String = "0", Optional ep001c As String = "0", Optional elfipa As String = "C:\Elfipa\Elfipa.mdb") As principale
        IO.File.WriteAllLines(IO.Path.Combine(Application.StartupPath, "setup.txt"),
            {"C:\GestGare\GestGare.mdb", "C:\EP0001\EP0001.mdb", "C:\EP0001\EP0001C.mdb", elfipa, Codice, sorgente, epMode, ep001c, "root", "<password>", "administrator", "FTP_PASSWORD"})
        For Each file In {"javatext.ttf", "DITTA-ESEMPIO.jpg"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), IO.Path.Combine(Application.StartupPath, file), True)
        Next
        IO.Directory.CreateDirectory(IO.Path.Combine(Application.StartupPath, "csv"))
        ' Application.DoEvents in the jobs would run the timers of this and earlier forms: the test
        ' calls the handlers itself.
        If ultima IsNot Nothing Then ultima.Dispose()
        Dim forma As New principale()
        For Each timer In {forma.temporizzatore, forma.timerfast, forma.timerprogrammaiscrizioni, forma.timerclassifiche, forma.wd}
            timer.Enabled = False
        Next
        Chiama(forma, "principale_Load", Nothing, EventArgs.Empty)
        ultima = forma
        Return forma
    End Function

    Public Function Chiama(forma As principale, metodo As String, ParamArray argomenti() As Object) As Object
        Return GetType(principale).GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(forma, argomenti)
    End Function

    ' A Jet file (PostgreSQL database named after it).
    Public Sub Jet(sql As String, Optional database As String = "gestgare")
        Using cn As New NpgsqlConnection("Host=localhost;Username=postgres;Pooling=false;Database=" & database)
            cn.Open()
            Call New NpgsqlCommand(sql, cn).ExecuteNonQuery()
        End Using
    End Sub

    Public Function JetRighe(sql As String) As DataTable
        Dim tabella As New DataTable
        Using adattatore As New NpgsqlDataAdapter(sql, "Host=localhost;Username=postgres;Pooling=false;Database=gestgare")
            adattatore.Fill(tabella)
        End Using
        Return tabella
    End Function

    ' A MySQL database of the live server (the licence code's, impostazioni, ep0001).
    Public Sub Live(sql As String, Optional database As String = Codice)
        Using cn As New MySqlConnection("server=localhost;user id=banco;SslMode=none;database=" & database)
            cn.Open()
            Call New MySqlCommand(sql, cn).ExecuteNonQuery()
        End Using
    End Sub

    Public Function MyRighe(sql As String, Optional database As String = Codice) As DataTable
        Dim tabella As New DataTable
        Using adattatore As New MySqlDataAdapter(sql, "server=localhost;user id=banco;SslMode=none;database=" & database)
            adattatore.Fill(tabella)
        End Using
        Return tabella
    End Function

    ' The rows of a live query, one text each (values apart by a blank, dates as yyyy-MM-dd).
    Public Function Testi(sql As String) As String()
        Return MyRighe(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), v.ToString)))).ToArray()
    End Function

    ' The connections the program (setup's user) has left open on the live server.
    Public Function ConnessioniAperte() As Long
        Threading.Thread.Sleep(300)
        Return MyRighe("select count(*) from information_schema.processlist where user = 'root'").Rows(0)(0)
    End Function

    ' Empties every table of the stand-ins.
    Public Sub Svuota()
        Jet("truncate programma, batterie, iscrizioni, risultati, classifiche, gruppiclassifiche, tabcartucce, tabfucili, tabspecialita")
        For Each db In {"ep0001", "ep0001c", "elfipa"}
            Jet("truncate nomi, risultati", db)
        Next
        For Each riga As DataRow In MyRighe("select table_schema, table_name from information_schema.tables where table_schema in ('" & Codice & "', 'impostazioni', 'ep0001')").Rows
            Live("truncate table " & riga(1).ToString, riga(0).ToString)
        Next
    End Sub

    ' A competition in the window of the running ones: starts today, lasts two days.
    Public Sub Gara(anno As String, gara As Integer, Optional specialita As String = "FO", Optional inizio As Integer = 0)
        Jet(String.Format("insert into programma values ('{0}', {1}, 'Gran Premio {1}', 'TAV Esempio', '{2}', current_date + {3}, current_date + {3} + 1, 25, 'N')", anno, gara, specialita, inizio))
    End Sub

    ' A registration of 2026 with its position and bib on day 1 (day 2: bib + 100).
    Public Sub Tiratore(gara As Integer, progressivo As Integer, nome As String, posizione As Integer, pettorale As Integer)
        Jet(String.Format("insert into iscrizioni (anno, gara, progressivo, reiscrizione, cognome_nome, categoria, qualifica, data_nascita, n_posizione1, n_posizione2, pettorale1, pettorale2) " &
            "values ('2026', {0}, {1}, '0', '{2}', 'E', 'SSS', '', {3}, {3}, {4}, {4} + 100)", gara, progressivo, nome, posizione, pettorale))
    End Sub

    ' A squad of competition 2026/gara: the registrations in its slots 1 to 6, in series serie.
    Public Sub Squadra(gara As Integer, giorno As Integer, campo As Integer, batteria As Integer, serie As String, orario As String, progressivi() As Integer,
                       Optional flagNomi As Integer = 1, Optional flagRisultati As Integer = 0, Optional flagStato As Integer = 1)
        Dim campi As String = "", valori As String = ""
        For posto = 1 To progressivi.Length
            campi &= String.Format(", progressivo{0}, reiscrizione{0}, serie{0}", posto)
            valori &= String.Format(", {0}, '0', '{1}'", progressivi(posto - 1), serie)
        Next
        Jet(String.Format("insert into batterie (anno, gara, giorno, campo, batteria, serie, squadra, orario, flag_nomi, flag_risultati, flag_stato{0}) values ('2026', {1}, {2}, {3}, {4}, '{5}', {4}, '{6}', {7}, {8}, {9}{10})",
            campi, gara, giorno, campo, batteria, serie, orario, flagNomi, flagRisultati, flagStato, valori))
    End Sub

    ' The list rows the form shows, one text each.
    Public Function Lista(forma As principale) As List(Of String)
        Return forma.elaborazioni.Items.Cast(Of ListViewItem).Select(Function(r) String.Join(" | ", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToList()
    End Function
End Module
