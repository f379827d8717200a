' Sends a document's lines to a fiscal printer through the AxOICFiscalPrinter3 control on
' Form_Fiskal. The module fields supply the port settings, the source of item names, their length
' limit, the VAT-letter mapping and the rounding precision. PrintFiscal opens and activates the
' port, opens a receipt, and adds one item per CDN.TraElem row. It then prints the buyer's NIP if
' there is one, closes and finalises the receipt with a summary, and records the fiscal flag in
' the database. Stawki_VAT1 has to be filled before printing; otherwise every line gets letter A.
Imports OICFiscalPrinterLib
Imports JK_Bibliotekax_4


Module Module_Novitus_HD

    ''' <summary>
    ''' When True, item names come from Twr_NazwaFiskalna through a join with CDN.Towary; otherwise
    ''' the document line's own name is used.
    ''' </summary>
    Public Nazwy_DF As Boolean = False
    ''' <summary>
    ''' Item names are cut to this many characters.
    ''' </summary>
    Public Nazwy_DF_znakow As Integer = 40
    Public Port_COM_DF As String = "COM1"
    ''' <summary>
    ''' Passed unchanged to the control's PortConfigString.
    ''' </summary>
    Public Port_CFG_DF As String = "Speed=9600;DataBits=8;StopBits=1;Parity=N;FlowControl=X;Timeout=5000"

    Public Stawki_VAT As String = ""
    ''' <summary>
    ''' Holds "rate;letter" strings; for example, an entry "8;B" prints 8% lines under letter B.
    ''' </summary>
    Public Stawki_VAT1 As New ArrayList()
    ''' <summary>
    ''' Decimal places used to round every line value and, through them, the receipt total.
    ''' </summary>
    Public Ilosc_Miejsc_Po_Przecinku As Integer = 2

    ''' <summary>
    ''' Every exception here is logged and swallowed, so callers never see a failed print. The
    ''' document is marked as fiscalised only after FinalizeReceipt succeeds, in CDN.DetalStanTraNag
    ''' when _Detal is set. The port is closed however the receipt ends.
    ''' </summary>
    Public Sub PrintFiscal(ByRef dokumentID As Integer, _NumerPelny As String, _NumerNIP As String, Optional _Detal As Boolean = False)
        Try

            With Form_Fiskal.AxOICFiscalPrinter3
                .PortName = Port_COM_DF
                .PortConfigString = Port_CFG_DF

                .Open()
                .Refresh()
                ' LastCmdOK is checked after opening and again after activating. A failure shows a
                ' message and skips the receipt, but the port is still closed in Finally.
                If .LastCmdOK Then
                    .Active = True

                    If .LastCmdOK Then
                        .OpenReceipt()
                        ' Accumulates the same rounded values sent per line, so the summary total
                        ' matches the sum of the printed lines.
                        Dim wartoscParagonu As Decimal = 0
                        Dim tabelaTowary As DataTable
                        If Nazwy_DF = True Then
                            tabelaTowary = Tabela_Select("*", "CDN.Towary INNER JOIN CDN.TraElem ON CDN.Towary.Twr_TwrId = CDN.TraElem.TrE_TwrId", "tre_trnid = " & dokumentID, "", False, 0)
                        Else
                            tabelaTowary = Tabela_Select("*", "cdn.traelem", "tre_trnid = " & dokumentID, "", False, 0)
                        End If

                        For Each wiersz As DataRow In tabelaTowary.Rows

                            Dim nazwa As String = ""
                            If Nazwy_DF = True Then
                                nazwa = CType(wiersz("Twr_NazwaFiskalna"), String)
                            Else
                                nazwa = CType(wiersz("TrE_TwrNazwa"), String)
                            End If
                            ' Line breaks become spaces so the name prints on one line; shorter
                            ' names pass through Mid unchanged.
                            nazwa = nazwa.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim
                            nazwa = Mid(nazwa, 1, Nazwy_DF_znakow)
                            ' Converting the rate to Integer makes 23.00 compare as "23", the form
                            ' used for keys in Stawki_VAT1.
                            Dim vat As String = CType(wiersz("TrE_Stawka"), Integer).ToString  ' Ustawienie dla danej stawki vat
                            ' Used when no mapping entry matches the line's rate.
                            Dim vat_DF As String = "A"

                            For Each pozycje_vat As String In Stawki_VAT1
                                If vat = pozycje_vat.Split(";")(0) Then
                                    vat_DF = pozycje_vat.Split(";")(1)
                                    Exit For
                                End If
                            Next

                            ' The line value is price times quantity, rounded away from zero; for
                            ' example, price 1.5 and quantity 0.25 give 0.375, printed as 0.38
                            ' with two places.
                            .ReceiptItem(nazwa, _
                                            vat_DF, CType(wiersz("TrE_CenaT"), Decimal), _
                                           CType(wiersz("TrE_IloscJM"), Double), _
                                            CType(wiersz("TrE_Jm"), String), System.Math.Round(wiersz("TrE_CenaT") * wiersz("TrE_IloscJM"), Ilosc_Miejsc_Po_Przecinku, MidpointRounding.AwayFromZero) _
                                            )
                            wartoscParagonu = wartoscParagonu + System.Math.Round(wiersz("TrE_CenaT") * wiersz("TrE_IloscJM"), Ilosc_Miejsc_Po_Przecinku, MidpointRounding.AwayFromZero)
                        Next

                        ' The NIP is logged and printed only when it is non-blank; retail rows
                        ' always pass an empty one.
                        If Not _NumerNIP.Trim = "" Then
                            LOG_Zapisz_do_LOGu("Numer NIP: " & _NumerNIP, "", "Ścieżka do plików LOG")
                            .PrintCustomerIdentifier(OICFPBuyerTaxPayerIDType.OICFPBuyerCorrectNIP, _NumerNIP)
                        End If


                        Dim summary As OICFPReceiptSummary = .CreateReceiptSummary
                        With summary
                            ' To jest oficjalna suma paragonu. Na papierze drukowana.
                            .Amounts.Add(7, "", wartoscParagonu, "Wartość paragonu")
                            .SystemNumber = _NumerPelny

                            .EndType = 3
                        End With

                        Dim _wynik = .CloseReceiptEx2(summary)

                        ' Only FinalizeReceipt's result decides whether the document is marked. An
                        ' unmarked document keeps matching the selection filter and is picked up
                        ' again on the next pass.
                        _wynik = .FinalizeReceipt(0)
                        If _wynik = False Then
                            LOG_Zapisz_do_LOGu("Błąd fiskalizowania dokumentu: " & _NumerPelny & " błąd: " & .LastErrorMessage & " (" & .LastNativeErrorMessage & ")", "", "Ścieżka do plików LOG")
                        Else
                            ' The SQL connection is set up again before the update. If that fails,
                            ' a message is shown and the document stays unmarked.
                            If Ustaw_Polaczenie_SQL_NEW(0) = True Then
                                If _Detal Then
                                    ' Clearing the error value and setting the flag to 1 takes the
                                    ' row out of both retry conditions in the selection filter.
                                    Tabela_WykonajPolecenie("update CDN.DetalStanTraNag set DSTrN_Fiskalna = 1 , DSTrN_FiskalnaErr = null  where DSTrN_TrnID = " & dokumentID, False, 0)
                                Else
                                    Tabela_WykonajPolecenie("update cdn.tranag set TrN_Fiskalna = 1 , TrN_FiskalnaErr = null  where TrN_TrNID = " & dokumentID, False, 0)
                                End If
                            Else
                                JK_Komunikat(_Tlo.CZERWONE, _Ikona.BLAD, "", "|Błąd fiskalizowania dokumentu: " & _NumerPelny & "|| - błąd ustanowienia połączenia z SQL dla ustawienia Fiskalny = TAK", "", _Button_Ikona.OK, "", _Button_Ikona.BRAK, True, -1, DialogResult.OK, -1, "", _Button_Ikona.BRAK, Nothing)
                            End If
                        End If

                    Else

                        JK_Komunikat(_Tlo.CZERWONE, _Ikona.BLAD, "Błąd", "Błąd Aktywacji DF!", "", _Button_Ikona.OK, "", _Button_Ikona.BRAK, True, -1, DialogResult.OK, -1, "", _Button_Ikona.BRAK, Nothing)
                    End If

                Else

                    JK_Komunikat(_Tlo.CZERWONE, _Ikona.BLAD, "Błąd", "Błąd otwarcia portu DF! => " & .LastErrorMessage, "", _Button_Ikona.OK, "", _Button_Ikona.BRAK, True, -1, DialogResult.OK, -1, "", _Button_Ikona.BRAK, Nothing)
                End If
            End With
        Catch ex As Exception
            LOG_Zapisz_do_LOGu("Błąd fiskalizowania dokumentu: " & _NumerPelny & " ==> " & ex.Message, "", "Ścieżka do plików LOG")
        Finally
            ' Runs after success, after early failure and after exceptions, so each document
            ' starts with a freshly opened port.
            Form_Fiskal.AxOICFiscalPrinter3.Close()
            Form_Fiskal.AxOICFiscalPrinter3.Active = False
        End Try
    End Sub

End Module
