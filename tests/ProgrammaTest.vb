''' <summary>
''' Checks that leggi_aggiorna_programma copies the cartridge and gun tables to the live server. It
''' also checks that a second call updates a changed description in place: two cartridges remain,
''' and the first carries the new text.
''' </summary>
Public Class ProgrammaTest
    <Fact>
    Public Sub Cartucce_e_fucili_arrivano_e_si_aggiornano()
        Svuota()
        Jet("insert into tabcartucce values (1, 'Fiocchi 24g'), (2, 'Baschieri 28g')")
        Jet("insert into tabfucili values (7, 'Beretta DT11')")
        Dim forma = NuovaForma()
        Chiama(forma, "leggi_aggiorna_programma")
        Jet("update tabcartucce set descrizione = 'RC 24g' where codice = 1")
        Chiama(forma, "leggi_aggiorna_programma")
        Dim cartucce = MyRighe("select Codice, Descrizione from cartucce order by Codice")
        Assert.Equal(2, cartucce.Rows.Count)
        Assert.Equal("RC 24g", cartucce.Rows(0)(1))
        Assert.Equal("Beretta DT11", MyRighe("select Descrizione from fucili where Codice = 7").Rows(0)(0))
        Assert.Empty(Lista(forma))
    End Sub
End Class
