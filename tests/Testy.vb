''' <summary>
''' The jobs through the program's own code, on the database stand-in (its documents laid anew before each
''' test) and the printer stand-in's port file.
''' </summary>
Public Class Testy

    ''' <summary>
    ''' The printer stub appends every receipt line to this file, so the constructor deletes it to
    ''' start each test empty.
    ''' </summary>
    Private ReadOnly Port As String = Path.Combine(Path.GetTempPath(), "fiskal_test_port.txt")

    ''' <summary>
    ''' xUnit creates a new instance for each test. The registry entries, the shared module fields
    ''' and the database tables are therefore reset here before every test.
    ''' </summary>
    Public Sub New()
        Ustaw("Dodatkowy filtr SQL dokumentów", "")
        Ustaw("TrN_Rodzaj in <xxxxxx, yyyyyy, zzzzzz, ...>", "")
        Ustaw("Stawki VAT <stawka;symbol, ...>", "23;A, 8;B")
        File.Delete(Port)
        Port_COM_DF = Port
        Nazwy_DF = False
        Nazwy_DF_znakow = 40
        Stawki_VAT1.Clear()
        Filtr_Detal = ""
        _Licencja_WersjaNr = 0
        GenerujDokumenty_BLAD = False
        Assert.True(Ustaw_Polaczenie_SQL_NEW(0))
        ' PA/1 is not fiscalized yet. PA/2 is fiscal but flagged with an error and has a NIP. PA/3
        ' is fiscal without error. PD/4 exists only in the retail table. PA/1's items total 0.13 +
        ' 3.00 = 3.13.
        Tabela_WykonajPolecenie("truncate cdn.tranag, cdn.traelem, cdn.towary, cdn.detalstantranag;
            insert into cdn.towary values (1, 'Nazwa fiskalna');
            insert into cdn.tranag (trn_trnid, trn_numerpelny, trn_podnipe, trn_datadok, trn_magzrdid, trn_rodzaj, trn_fiskalna, trn_fiskalnaerr) values
              (1, 'PA/1', null, '2026-12-01', 1, 1, 0, null), (2, 'PA/2', '1234567890', '2026-12-02', 1, 2, 1, 1), (3, 'PA/3', '', '2026-12-03', 1, 1, 1, null);
            insert into cdn.detalstantranag (dstrn_trnid, dstrn_numerpelny, dstrn_datadok) values (4, 'PD/4', '2026-12-04');
            insert into cdn.traelem (tre_trnid, tre_twrid, tre_twrnazwa, tre_stawka, tre_cenat, tre_iloscjm, tre_jm) values
              (1, 1, E'Długa nazwa\r\ntowaru', 23, 0.125, 1, 'szt'), (1, 1, 'Towar B', 8, 2, 1.5, 'kg'), (2, 1, 'Towar C', 5, 10, 1, 'szt'),
              (3, 1, 'Towar D', 23, 1, 1, 'szt'), (4, 1, 'Towar E', 23, 3, 1, 'szt')", False, 0)
    End Sub

    Private Sub Ustaw(nazwa As String, wartosc As String)
        ' The value is written under the same HKCU key that Rejestr_Odczytaj reads.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(JK_Rejestry.Klucz).SetValue(nazwa, wartosc)
    End Sub

    Private Function Wydruk() As String
        Return If(File.Exists(Port), File.ReadAllText(Port), "")
    End Function

    Private Function Ufiskalizowane() As String
        ' The result is the ids fiscalized without error, in ascending order and joined by commas,
        ' for example "1,3".
        Dim tabela = Tabela_Select("trn_trnid", "cdn.tranag", "trn_fiskalna = 1 and trn_fiskalnaerr is null", "trn_trnid", False, 0)
        Return String.Join(",", tabela.Rows.Cast(Of DataRow).Select(Function(w) w(0)))
    End Function

    <Fact>
    Public Sub Start_wczytuje_ustawienia_i_liste_dokumentow()
        Dim okno = JK_Fiskalizator_Novitus.My.MyProject.Forms.Form_Fiskal
        okno.Show()
        Assert.Equal(3, okno.DGV_DOK_Paragon.Rows.Count)
        ' The rows are ordered by date, newest first (PA/3, PA/2, PA/1). Row 1 is therefore PA/2:
        ' fiscal with an error, with no status string.
        Assert.Equal("F #   ", okno.DGV_DOK_Paragon.Rows(1).Cells(1).Value)
        Assert.Equal({"23;A", "8;B"}, Stawki_VAT1.ToArray)
        Assert.Equal("Kojejne drukowanie za 60 sekund.", okno.Label_kolejne.Text)
    End Sub

    <Fact>
    Public Sub Cykl_drukuje_dokumenty_oczekujace()
        Generuj_Dokumenty("")
        Dim tekst = Wydruk()
        ' PA/2 is printed again because its error flag is set. PA/3 is fiscal without error, so it
        ' is skipped. Afterwards all three count as fiscalized.
        Assert.Contains("SUMA 3.13 PA/1", tekst)
        Assert.Contains("SUMA 10.00 PA/2", tekst)
        Assert.DoesNotContain("PA/3", tekst)
        Assert.Equal("1,2,3", Ufiskalizowane())
        Assert.False(GenerujDokumenty_BLAD)
    End Sub

    <Fact>
    Public Sub Filtry_z_rejestru_wybieraja_dokumenty()
        ' A kind filter of "1" selects PA/1 and PA/3 only, which leaves PA/2 with its error.
        Ustaw("TrN_Rodzaj in <xxxxxx, yyyyyy, zzzzzz, ...>", "1")
        Generuj_Dokumenty("")
        Assert.Equal("1,3", Ufiskalizowane())

        Ustaw("TrN_Rodzaj in <xxxxxx, yyyyyy, zzzzzz, ...>", "")
        ' The extra filter selects documents 2 and 3. Document 2 is now printed, while PA/3 stays
        ' unprinted because it is already fiscal.
        Ustaw("Dodatkowy filtr SQL dokumentów", "TrN_TrnID = 2 or TrN_TrnID = 3")
        Generuj_Dokumenty("")
        Assert.Equal("1,2,3", Ufiskalizowane())
        Assert.DoesNotContain("PA/3", Wydruk())

        ' The unknown column makes the query fail. This must set the error flag and write a
        ' "#CBłąd: " message to the status window.
        Ustaw("Dodatkowy filtr SQL dokumentów", "brak_kolumny = 1")
        Generuj_Dokumenty("")
        Assert.True(GenerujDokumenty_BLAD)
        Assert.Contains("#CBłąd: ", Form_Status_Formatka.Controls(0).Text)
    End Sub

    <Fact>
    Public Sub Pozycje_paragonu_stawki_zaokraglenia_nazwy_i_NIP()
        Stawki_VAT1.Add("8;B")
        Nazwy_DF_znakow = 15
        ' The blank NIP here produces no NIP line. The check below expects exactly one, from PA/2.
        PrintFiscal(1, "PA/1", " ")
        Nazwy_DF = True
        PrintFiscal(2, "PA/2", "1234567890")
        Dim tekst = Wydruk()
        ' The line break in the item name became a space, and the name was cut to 15 characters.
        ' The price 0.125 rounds to 0.13.
        Assert.Contains("Długa nazwa tow 1 szt x 0.1250 = 0.13 A", tekst)
        Assert.Contains("Towar B 1.5 kg x 2.0000 = 3.00 B", tekst)
        Assert.Contains("SUMA 3.13 PA/1", tekst)
        ' With Nazwy_DF on, the fiscal name from cdn.towary replaces the item's own name.
        Assert.Contains("Nazwa fiskalna 1 szt", tekst)
        Assert.Equal({"NIP 1234567890"}, tekst.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("NIP")))
        Assert.Equal("1,2,3", Ufiskalizowane())
    End Sub

    <Fact>
    Public Sub Port_ktory_sie_nie_otwiera_zostawia_dokument()
        ' The port path cannot be opened, so PA/1 stays unfiscalized and only document 3 is
        ' listed.
        Port_COM_DF = "/brak/portu"
        PrintFiscal(1, "PA/1", "")
        Assert.Contains("Błąd otwarcia portu DF!", Form_Status_Formatka.Controls(0).Text)
        Assert.Equal("3", Ufiskalizowane())

        ' A receipt that throws midway still releases the port for the next one.
        Port_COM_DF = Port
        ' With fiscal names now null and Nazwy_DF on, the first receipt fails after the port is
        ' open.
        Tabela_WykonajPolecenie("update cdn.towary set twr_nazwafiskalna = null", False, 0)
        Nazwy_DF = True
        PrintFiscal(1, "PA/1", "")
        Nazwy_DF = False
        PrintFiscal(1, "PA/1", "")
        Assert.Contains("SUMA 3.13 PA/1", Wydruk())
    End Sub

    <Fact>
    Public Sub Dokumenty_detaliczne_tylko_z_licencja()
        ' The filter "1=1" admits every retail document. With licence 0, however, PD/4 is still
        ' not printed.
        Filtr_Detal = "1=1"
        Generuj_Dokumenty("")
        Assert.DoesNotContain("PD/4", Wydruk())

        ' PA/1 is reset so the licensed cycle prints it together with PD/4.
        Tabela_WykonajPolecenie("update cdn.tranag set trn_fiskalna = 0 where trn_trnid = 1", False, 0)
        _Licencja_WersjaNr = 2
        Generuj_Dokumenty("")
        Assert.Contains("SUMA 3.00 PD/4", Wydruk())
        Assert.Contains("SUMA 3.13 PA/1", Wydruk())
        Assert.False(GenerujDokumenty_BLAD)
        ' The printed retail document gets its own fiscal flag in cdn.detalstantranag.
        Assert.Equal(1, Tabela_Select("*", "cdn.detalstantranag", "dstrn_fiskalna = 1", "", False, 0).Rows.Count)
    End Sub
End Class
