''' <summary>
''' Builds the form through NuovaForma with setup values "F", "1" and "1", then checks that Load has
''' copied each setup line into its field: the four database paths, the licence code, the source,
''' the two modes and the user and password. It also checks that oktemporizzatore is set, that the
''' dates are two days either side of today and that Exit is the tray menu's first item.
''' </summary>
Public Class AvvioTest
    <Fact>
    Public Sub Load_legge_setup_dove_i_lavori_lo_leggono()
        Dim forma = NuovaForma("F", "1", "1")
        Assert.Equal("C:\GestGare\GestGare.mdb", forma.xDataBase)
        Assert.Equal("C:\EP0001\EP0001.mdb", forma.xDataBaseEp)
        Assert.Equal("C:\EP0001\EP0001C.mdb", forma.XDataBaseEpC)
        Assert.Equal("C:\Elfipa\Elfipa.mdb", forma.XPath)
        Assert.Equal(Codice, generale.codicelicenza)
        Assert.Equal("F", forma.GloSourceLive)
        Assert.Equal(1, forma.GloEPMode)
        Assert.Equal(1, forma.GloEP001C)
        Assert.Equal({"root", "<password>"}, {forma.GloUser, forma.GloPsw})
        Assert.True(forma.oktemporizzatore)
        Assert.Equal(Today.AddDays(-2), forma.datameno2)
        Assert.Equal(Today.AddDays(2), forma.data2)
        Assert.Equal("Exit", forma.NotifyIcon1.ContextMenu.MenuItems(0).Text)
    End Sub
End Class
