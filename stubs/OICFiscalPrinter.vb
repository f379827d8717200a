' Stand-in for the fiscal printer's driver control (OICFiscalPrinterLib, AxOICFiscalPrinterLib): a device
' is not rebuilt. Its port is the file that PortName names; each receipt call writes its line there.
Imports OICFiscalPrinterLib

Namespace OICFiscalPrinterLib

    Public Enum OICFPBuyerTaxPayerIDType
        OICFPBuyerCorrectNIP = 1
    End Enum

    Public Class OICFPAmounts
        Public Suma As Decimal

        Public Sub Add(typ As Integer, symbol As String, kwota As Decimal, opis As String)
            ' Only kwota counts here: typ, symbol and opis are ignored.
            Suma += kwota
        End Sub
    End Class

    Public Class OICFPReceiptSummary
        Public ReadOnly Amounts As New OICFPAmounts
        Public SystemNumber As String = ""
        Public EndType As Integer
    End Class
End Namespace

Namespace AxOICFiscalPrinterLib

    Public Class AxOICFiscalPrinter
        Inherits Control

        Public PortName As String
        Public PortConfigString As String
        Public Active As Boolean
        Public LastCmdOK As Boolean
        Public LastErrorMessage As String = ""
        Public LastNativeErrorMessage As String = ""
        Private Port As StreamWriter
        Private Paragon As Boolean
        Private SumaPozycji As Decimal
        Private Podsumowanie As OICFPReceiptSummary

        Public Sub Open()
            Try
                Port = New StreamWriter(PortName, True) With {.AutoFlush = True}
                LastCmdOK = True
            Catch ex As Exception
                LastCmdOK = False
                LastErrorMessage = ex.Message
            End Try
        End Sub

        Public Sub OpenReceipt()
            Paragon = True
            SumaPozycji = 0
            Podsumowanie = New OICFPReceiptSummary
            Port.WriteLine("PARAGON")
        End Sub

        Public Sub ReceiptItem(nazwa As String, vat As String, cena As Decimal, ilosc As Double, jm As String, wartosc As Decimal)
            SumaPozycji += wartosc
            Port.WriteLine(nazwa & " " & ilosc & " " & jm & " x " & cena & " = " & wartosc & " " & vat)
        End Sub

        Public Sub PrintCustomerIdentifier(typ As OICFPBuyerTaxPayerIDType, nip As String)
            Port.WriteLine("NIP " & nip)
        End Sub

        Public Function CreateReceiptSummary() As OICFPReceiptSummary
            Return New OICFPReceiptSummary
        End Function

        Public Function CloseReceiptEx2(summary As OICFPReceiptSummary) As Boolean
            Podsumowanie = summary
            Port.WriteLine("SUMA " & summary.Amounts.Suma & " " & summary.SystemNumber)
            ' Always True here whatever the summary holds, unlike the real driver, whose return
            ' value reports whether the printer accepted the close; in this stub a total that
            ' differs from the items is only caught later, by FinalizeReceipt.
            Return True
        End Function

        ''' <summary>Ends the open receipt; False when none is open or its total differs from its items.</summary>
        Public Function FinalizeReceipt(typ As Integer) As Boolean
            If Not Paragon Then
                LastErrorMessage = "Brak otwartego paragonu"
            ElseIf Podsumowanie.Amounts.Suma <> SumaPozycji Then
                LastErrorMessage = "Suma paragonu " & Podsumowanie.Amounts.Suma & " różna od sumy pozycji " & SumaPozycji
            Else
                Paragon = False
                Port.WriteLine("KONIEC")
                Return True
            End If
            Return False
        End Function

        Public Sub Close()
            Port?.Close()
        End Sub
    End Class
End Namespace
