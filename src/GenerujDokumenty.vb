' Prints and fiscalises pending sales documents one by one. Generuj_Dokumenty wraps Ufiskalnij.
' Ufiskalnij builds SQL filters from registry settings, loads the matching headers from CDN.TraNag
' (and, under the licence check, from CDN.DetalStanTraNag), and hands each one to PrintFiscal
' while Form_Fiskal shows progress. Filtr_Detal is inserted verbatim between two "and" words, so
' it must hold a non-empty SQL condition before retail rows are queried.
Imports JK_Bibliotekax_4

Module GenerujDokumenty

    Public _Podmien_Operatora As Boolean
    Public Filtr_Detal As String = ""

    ''' <summary>
    ''' Set to True only when Ufiskalnij throws out of Generuj_Dokumenty; nothing in this module
    ''' resets it.
    ''' </summary>
    Public GenerujDokumenty_BLAD As Boolean = False

    Private Sub Ufiskalnij()

        ' Saved so the original status text can be put back once the loop ends.
        Dim _status = Form_Fiskal.TSL_Status.Text
        Form_Fiskal.Refresh()
        Form_Fiskal.TSP1.Visible = True
        Form_Fiskal.TSL_Status.Text = "Fiskalizacja paragonów..."

        Form_Fiskal.DGV_DOK_Paragon.Visible = False
        Form_Fiskal.Label_Paragon.Visible = True
        Form_Fiskal.Label_Paragon.Text = "pobieranie listy paragonów ..."
        Form_Fiskal.Label_ParOpis.Visible = True
        Form_Fiskal.Refresh()


        'Select
        Dim _filtr As String = ""
        ' Picks documents never fiscalised, plus those marked fiscalised that still carry an error
        ' value, so a failed print is retried on the next pass.
        _filtr = _filtr & " (TrN_Fiskalna=0 or ((NOT (CDN.TraNag.TrN_FiskalnaErr IS NULL)) and TrN_Fiskalna=1)) and "
        ' The optional registry filter is wrapped in parentheses and joined with "and"; an empty
        ' setting adds nothing.
        _filtr = _filtr & IIf(JK_Rejestry.Rejestr_Odczytaj("Dodatkowy filtr SQL dokumentów", False).ToString.Trim <> "", "(" & JK_Rejestry.Rejestr_Odczytaj("Dodatkowy filtr SQL dokumentów", False).ToString.Trim & ") and ", "")
        ' The start date is compared as a literal string, so the registry value must be in
        ' yyyy-mm-dd form.
        _filtr = _filtr & " TrN_Bufor=0 and TrN_DekId is NULL and TrN_DataDok>='" & JK_Rejestry.Rejestr_Odczytaj("Dokumenty od dnia (yyyy-mm-dd)", False).ToString.Trim & "' "
        ' An empty setting leaves document kinds unrestricted; otherwise its text becomes the IN
        ' list as written.
        _filtr = _filtr & IIf(JK_Rejestry.Rejestr_Odczytaj("TrN_Rodzaj in <xxxxxx, yyyyyy, zzzzzz, ...>", False).ToString.Trim <> "", " and TrN_Rodzaj in (" & JK_Rejestry.Rejestr_Odczytaj("TrN_Rodzaj in <xxxxxx, yyyyyy, zzzzzz, ...>", False).ToString.Trim & ")", "")

        Dim _filtrStanTran As String = ""
        _filtrStanTran = _filtrStanTran & " (DSTrN_Fiskalna=0 or ((NOT (DSTrN_FiskalnaErr IS NULL)) and DSTrN_Fiskalna=1)) and "
        _filtrStanTran = _filtrStanTran & Filtr_Detal & "  and DSTrN_DataDok>='" & JK_Rejestry.Rejestr_Odczytaj("Dokumenty od dnia (yyyy-mm-dd)", False).ToString.Trim & "' "

        ' TrN_StatusString is rebuilt as an 'F' flag, an '#' error flag, then the stored status;
        ' for example, a fiscalised document with an error reads "F #   " followed by its status.
        Dim tabelaTRN As DataTable = Tabela_Select("TrN_PodNipE, TrN_TrnID, TrN_NumerPelny, (case when TrN_Fiskalna=1 then 'F' else ' ' end + ' ' + case when (NOT (CDN.TraNag.TrN_FiskalnaErr IS NULL)) then '#' else ' ' end + '   ' + ISNULL(CDN.TraNag.TrN_StatusString, '')) as TrN_StatusString, TrN_DataDok, TrN_MagZrdId, TrN_RazemBrutto , CDN.Magazyny.Mag_Symbol ", "CDN.TraNag INNER JOIN CDN.Magazyny ON CDN.TraNag.TrN_MagZrdId = CDN.Magazyny.Mag_MagId", _filtr, "", False, 0)


        ' ImportRow matches columns by name, which is why the retail-state query aliases its
        ' columns to the TrN_ names.
        ' Retail-state documents are added only when the licence version is above 1.
        If _Licencja_WersjaNr > 1 Then
            ' Retail rows get warehouse id -1 and an empty NIP; the -1 later tells PrintFiscal to
            ' mark CDN.DetalStanTraNag instead of CDN.TraNag.
            Dim tabelaTRN_DS As DataTable = Tabela_Select("DSTrN_TrnID as TrN_TrnID,DSTrN_NumerPelny as TrN_NumerPelny, (case when DSTrN_Fiskalna=1 then 'F' else ' ' end + ' ' + case when (NOT (DSTrN_FiskalnaErr IS NULL) and DSTrN_FiskalnaErr <> 0) then '#' else ' ' end + '   ' ) as TrN_StatusString, DSTrN_DataDok as TrN_DataDok, -1 as TrN_MagZrdId, DSTrN_RazemBrutto as TrN_RazemBrutto , '' as Mag_Symbol, '' as TrN_PodNipE ", "CDN.DetalStanTraNag", _filtrStanTran, "", False, 0)
            For Each wiersz As DataRow In tabelaTRN_DS.Select
                tabelaTRN.ImportRow(wiersz)
            Next
        End If


        For Each wiersz As DataRow In tabelaTRN.Rows

            Form_Fiskal.TSL_Status.Text = "Fiskalizacja paragonu : " & wiersz("Trn_NumerPelny")

            Try
                Form_Fiskal.Label_Paragon.Text = wiersz("Trn_NumerPelny")
                Form_Fiskal.Label_Paragon.Refresh()

                ' The label text doubles as the receipt's system number. The last argument is True
                ' only for rows imported from the retail-state table.
                PrintFiscal(wiersz("TrN_TrnID"), Form_Fiskal.Label_Paragon.Text, wiersz("TrN_PodNipE").ToString, wiersz("TrN_MagZrdId") = -1)

            Catch ex As Exception

                ' The error is logged with its stack trace and the loop moves on to the next
                ' document.
                Form_Status_Dodaj_Opis("#CBłąd fiskalizacji dokumentu : " & wiersz("Trn_NumerPelny") & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace, False, "", False, False)
                Form_Status_Formatka.Select()
            End Try

        Next
        Form_Fiskal.Label_Paragon.Visible = False
        Form_Fiskal.Label_Paragon.Text = ""
        Form_Fiskal.Label_ParOpis.Visible = False
        Form_Fiskal.DGV_DOK_Paragon.Visible = True

        ' The countdown restarts from Timer1's interval in seconds; for example, 30000 ms gives
        ' 30.
        Form_Fiskal.__czas = CType(Form_Fiskal.Timer1.Interval / 1000, Long)
        Form_Fiskal.Label_kolejne.Text = "Kojejne drukowanie za " & Form_Fiskal.__czas & " sekund."
        Form_Fiskal.Refresh()
        ' Reloads the grid so documents just marked as fiscalised show their new state.
        Form_Fiskal.Wczytaj_Dane()
        Form_Fiskal.TSP1.Visible = False
        Form_Fiskal.TSL_Status.Text = _status
    End Sub


    Public Sub Generuj_Dokumenty(ByVal Dokument As String)

        Try
            Ufiskalnij()
        Catch ex As Exception
            GenerujDokumenty_BLAD = True
            ' The inner exception's message is preferred when one exists, since it usually holds
            ' the underlying cause.
            If IsNothing(ex.InnerException) = False Then
                Form_Status_Dodaj_Opis("#CBłąd: " & ex.InnerException.Message, False, "", False, False)
            Else
                Form_Status_Dodaj_Opis("#CBłąd: " & ex.Message, False, "", False, False)
            End If
        End Try

    End Sub


End Module
