Imports JK_Bibliotekax_4

Public Class Form_Fiskal

    ''' <summary>
    ''' Seconds left until the next print cycle. Load sets it from Timer1's interval, and Timer2
    ''' counts it down once per tick.
    ''' </summary>
    Public __czas As Long

    ''' <summary>The value of a setting of the program's registry key, or the given one when it is empty.</summary>
    Private Function Ustawienie(nazwa As String, domyslna As Object) As Object
        ' The setting is read as a trimmed string, so an empty or missing entry (the stub returns
        ' "" for both) falls back to domyslna. A stored "20" comes back as the string "20", and
        ' the caller's assignment converts it to its own type.
        Dim wartosc As String = JK_Rejestry.Rejestr_Odczytaj(nazwa, False).ToString.Trim
        Return IIf(wartosc = "", domyslna, wartosc)
    End Function

    Private Sub Form_Fiskal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each module setting keeps its current value when its registry entry is empty, so the
        ' defaults already held in the module survive.
        Port_COM_DF = Ustawienie("Port COM drukarki fiskalnej", Port_COM_DF)
        Port_CFG_DF = Ustawienie("Konfiguracja portu drukarki fiskalnej", Port_CFG_DF)
        Nazwy_DF = Ustawienie("Nazwy fiskalne towarów (True/False)", Nazwy_DF)
        Nazwy_DF_znakow = Ustawienie("Ilość znaków nazwy towaru", Nazwy_DF_znakow)
        Ilosc_Miejsc_Po_Przecinku = Ustawienie("Ilość miejsc po przecinku", Ilosc_Miejsc_Po_Przecinku)
        Filtr_Detal = Ustawienie("Filtr SQL dokumentów detalicznych", Filtr_Detal)
        Stawki_VAT = Ustawienie("Stawki VAT <stawka;symbol, ...>", Stawki_VAT)
        ' "23;A, 8;B" becomes "23;A" and "8;B". Blank pieces, such as one after a trailing comma,
        ' are skipped. Entries are appended to whatever Stawki_VAT1 already holds, and the tests
        ' clear it first.
        For Each pozycja As String In Stawki_VAT.Split(","c)
            If pozycja.Trim <> "" Then Stawki_VAT1.Add(pozycja.Trim)
        Next

        ' Connection 0 must be registered before Wczytaj_Dane, because Tabela_Select looks it up
        ' by that number.
        Ustaw_Polaczenie_SQL_NEW(0)
        Wczytaj_Dane()
        ' The interval is in milliseconds. For example, 60000 gives 60 seconds, which is the text
        ' the tests expect.
        __czas = CType(Timer1.Interval / 1000, Long)
        Label_kolejne.Text = "Kojejne drukowanie za " & __czas & " sekund."
    End Sub

    ''' <summary>Lists the documents, newest first, with the status string of the printing cycle.</summary>
    Public Sub Wczytaj_Dane()
        ' Only unbuffered documents appear. The status cell is 'F' if fiscalized, then '#' if an
        ' error is recorded, then three spaces and the stored status. A fiscal document with an
        ' error and no status string shows "F #   ".
        DGV_DOK_Paragon.DataSource = Tabela_Select("TrN_NumerPelny, (case when TrN_Fiskalna=1 then 'F' else ' ' end + ' ' + case when (NOT (CDN.TraNag.TrN_FiskalnaErr IS NULL)) then '#' else ' ' end + '   ' + ISNULL(CDN.TraNag.TrN_StatusString, '')) as TrN_StatusString, TrN_DataDok, TrN_RazemBrutto, CDN.Magazyny.Mag_Symbol", "CDN.TraNag INNER JOIN CDN.Magazyny ON CDN.TraNag.TrN_MagZrdId = CDN.Magazyny.Mag_MagId", "TrN_Bufor=0", "TrN_DataDok desc, TrN_TrnID desc", False, 0)
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Generuj_Dokumenty("")
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        ' The count stops at zero instead of going negative.
        If __czas > 0 Then __czas -= 1
        Label_kolejne.Text = "Kojejne drukowanie za " & __czas & " sekund."
    End Sub
End Class
