' Polls the selected live data source on one timer and re-imports individual and team rankings on
' another. Each tick handler turns its own timer off before working and back on after, so a slow
' import cannot overlap the next tick.
Imports MySql.Data.MySqlClient
Partial Public Class principale
    Inherits System.Windows.Forms.Form

    Private Sub timerfast_Tick(sender As Object, e As EventArgs) Handles timerfast.Tick
        timerfast.Enabled = False
        ' GloEPMode 0 reads source "E" through the mdb reader; any other mode reads it through
        ' MySQL.
        If GloEPMode = 0 Then
            If GloSourceLive = "E" Then
                leggi_ep0001_mdb()
            End If
        Else
            If GloSourceLive = "E" Then
                leggi_ep0001_mysql()
            End If
        End If
        ' Sources "F" and "A" share one reader; any other source code reads nothing.
        If GloSourceLive = "F" Then
            leggi_elfipa()
        End If
        If GloSourceLive = "A" Then
            leggi_elfipa()
        End If
        timerfast.Enabled = True
    End Sub

    Private Sub timerclassifiche_Tick(sender As Object, e As EventArgs) Handles timerclassifiche.Tick
        timerclassifiche.Enabled = False
        importa_classifiche()
        importa_classifiche_squadra()
        timerclassifiche.Enabled = True
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ' Runs the same two imports on demand, without pausing timerclassifiche.
        importa_classifiche()
        importa_classifiche_squadra()
    End Sub
End Class
