' The live server is reached with the account of setup.txt, over TLS.
Public Class ConnessioniTest
    <Fact>
    Public Sub I_lavori_usano_l_utente_di_setup_e_TLS()
        Svuota()
        Gara("2026", 1)
        ' Each job called below gets something to read: a specialty, a cartridge, a gun, a
        ' shooter, a squad, a result, and individual and team ranking rows.
        Jet("insert into tabspecialita values ('FO', 'Fossa Olimpica'); insert into tabcartucce values (1, 'Fiocchi'); insert into tabfucili values (7, 'Beretta')")
        Tiratore(1, 1, "ROSSI", 1, 11)
        Squadra(1, 1, 1, 1, "1", "09.00", {1}, 1, 1)
        Jet("insert into risultati (anno, gara, progressivo, reiscrizione, serie1_1, buoni1, zeri1) values ('2026', 1, 1, '0', '10', 1, 1)")
        Jet("insert into classifiche (anno, gara, cod_gruppo, posizione, progressivo, reiscrizione, descrizione, totale, serie1) values ('2026', 1, 0, 1, 1, '0', 'GENERALE', 1, 1), ('2026', 1, 300, 1, 1, '0', 'SQUADRE', 1, 1)")
        Dim forma = NuovaForma()
        forma.GloUser = "gglive"
        ' With general_log on and log_output 'TABLE', every connection is recorded in
        ' mysql.general_log. Truncating first keeps only the connections made in this run.
        Live("truncate mysql.general_log; set global log_output = 'TABLE'; set global general_log = 1")
        Try
            Chiama(forma, "Temporizzatore_Tick", Nothing, EventArgs.Empty)
            Chiama(forma, "Button6_Click", Nothing, EventArgs.Empty)
            Chiama(forma, "timerfast_Tick", Nothing, EventArgs.Empty)
            Chiama(forma, "scrivilogerrori", "Fucili", Now, "Lettura", "ERROR - prova")
        Finally
            ' In Finally, so the server stops logging even if one of the calls throws.
            Live("set global general_log = 0")
        End Try
        ' Every connection but the tests' own: the user of setup.txt, over TLS.
        Dim accessi = Testi("select argument from mysql.general_log where command_type = 'Connect' and user_host not like '[banco]%'")
        Assert.All(accessi, Sub(accesso) Assert.Matches("^gglive@localhost on \w+ using SSL/TLS$", accesso))
        ' The third word of a Connect argument is the database. Both the competition's database
        ' and impostazioni must be reached.
        Assert.Equal({Codice, "impostazioni"}, accessi.Select(Function(accesso) accesso.Split(" "c)(2)).Distinct().OrderBy(Function(db) db).ToArray())
        ' At least twelve connections are required, so the TLS check covers many of them, not one
        ' or two.
        Assert.True(accessi.Length >= 12)
        Assert.Empty(Banco.Lista(forma))
    End Sub
End Class
