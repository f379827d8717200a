' Stand-in for JK_Bibliotekax_4, the maker's own support library, which no registry serves: only the
' members that the program calls, working on the PostgreSQL stand-in of the ERP database (schema.sql).
Imports Microsoft.Win32
Imports Npgsql

Namespace JK_Bibliotekax_4

    Public Enum _Tlo
        CZERWONE
    End Enum

    Public Enum _Ikona
        BLAD
    End Enum

    Public Enum _Button_Ikona
        BRAK
        OK
    End Enum

    Public Class JK_Rejestry

        ''' <summary>The program's settings: HKEY_CURRENT_USER\Software\JK_Fiskalizator_Novitus.</summary>
        Public Const Klucz As String = "Software\JK_Fiskalizator_Novitus"

        ''' <summary>The value of the name under the program's key, "" when there is none.</summary>
        Public Shared Function Rejestr_Odczytaj(nazwa As String, komunikat As Boolean) As Object
            Using rejestr = Registry.CurrentUser.OpenSubKey(Klucz)
                If rejestr Is Nothing Then Return ""
                Return rejestr.GetValue(nazwa, "")
            End Using
        End Function
    End Class

    Public Module JK_Funkcje

        ''' <summary>The licence version: 0, unlicensed. Nothing here raises it.</summary>
        Public _Licencja_WersjaNr As Integer = 0

        Private ReadOnly Polaczenia As New Dictionary(Of Integer, String)
        Private _Form_Status As Form
        Private Opis As TextBox

        ''' <summary>Sets up connection n from the registry value "Połączenie SQL"; True when it opens.</summary>
        Public Function Ustaw_Polaczenie_SQL_NEW(numer As Integer) As Boolean
            Dim tekst As String = JK_Rejestry.Rejestr_Odczytaj("Połączenie SQL", False).ToString.Trim
            If tekst = "" Then tekst = "Host=localhost;Database=fiskal;Username=fiskal;Password=fiskal"
            Try
                Using polaczenie As New NpgsqlConnection(tekst)
                    polaczenie.Open()
                End Using
                Polaczenia(numer) = tekst
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function Tabela_Select(kolumny As String, zrodlo As String, warunek As String, kolejnosc As String, komunikat As Boolean, numer As Integer) As DataTable
            Dim sql As String = "SELECT " & kolumny & " FROM " & zrodlo
            If warunek.Trim <> "" Then sql &= " WHERE " & warunek
            If kolejnosc.Trim <> "" Then sql &= " ORDER BY " & kolejnosc
            Dim tabela As New DataTable
            Using adapter As New NpgsqlDataAdapter(sql, Polaczenia(numer))
                adapter.Fill(tabela)
            End Using
            Return tabela
        End Function

        Public Sub Tabela_WykonajPolecenie(sql As String, komunikat As Boolean, numer As Integer)
            Using polaczenie As New NpgsqlConnection(Polaczenia(numer)), polecenie As New NpgsqlCommand(sql, polaczenie)
                polaczenie.Open()
                polecenie.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Appends a dated line to LOG.txt in the folder that the registry value named klucz holds.</summary>
        Public Sub LOG_Zapisz_do_LOGu(tekst As String, plik As String, klucz As String)
            Dim folder As String = JK_Rejestry.Rejestr_Odczytaj(klucz, False).ToString.Trim
            If folder = "" Then folder = AppDomain.CurrentDomain.BaseDirectory
            File.AppendAllText(Path.Combine(folder, "LOG.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss ") & tekst & Environment.NewLine)
        End Sub

        ''' <summary>The status window: a read-only list of the messages.</summary>
        Public ReadOnly Property Form_Status_Formatka As Form
            Get
                If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then
                    Opis = New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
                    _Form_Status = New Form With {.Text = "Status", .Width = 600, .Height = 400}
                    _Form_Status.Controls.Add(Opis)
                End If
                Return _Form_Status
            End Get
        End Property

        Public Sub Form_Status_Dodaj_Opis(tekst As String, czysc As Boolean, plik As String, zapisz As Boolean, pokaz As Boolean)
            Form_Status_Formatka.Show()
            Opis.AppendText(tekst & Environment.NewLine)
        End Sub

        ''' <summary>Shows the message in the status window, so that an unattended cycle never waits, and
        ''' returns the result that the call passes.</summary>
        Public Function JK_Komunikat(tlo As _Tlo, ikona As _Ikona, tytul As String, tresc As String, przycisk1 As String, ikona1 As _Button_Ikona, przycisk2 As String, ikona2 As _Button_Ikona, modalny As Boolean, czas As Integer, wynik As DialogResult, szerokosc As Integer, przycisk3 As String, ikona3 As _Button_Ikona, rodzic As Object) As DialogResult
            Form_Status_Dodaj_Opis(tytul & " " & tresc.Replace("|", Environment.NewLine), False, "", False, False)
            Return wynik
        End Function
    End Module
End Namespace
