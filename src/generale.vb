''' <summary>
''' Values and conversions shared by the whole program.
''' </summary>
Module generale

    ' Licence code of the club, read from setup.txt: it is also the name of the live database.
    Public codicelicenza As String = ""

    ' Body of a Jet date literal (#MM/dd/yyyy#), whatever the machine's date format.
    Public Function prepara_data_now(data As DateTime) As String
        Return data.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' The text of a date, as DataG.ToString gives it, as yyyy-MM-dd for MySQL.
    Public Function convertidata(data As String) As String
        Return CDate(data).ToString("yyyy-MM-dd")
    End Function

    ' A dd/MM/yyyy text (Iscrizioni.Data_Nascita) as yyyy-MM-dd.
    Public Function convertidatasbarra(data As String) As String
        Return Mid(data, 7, 4) & "-" & Mid(data, 4, 2) & "-" & Left(data, 2)
    End Function

    ' n blanks, to pad the target strings.
    Public Function spazivuoti(quanti As Integer) As String
        Return Space(quanti)
    End Function

End Module
