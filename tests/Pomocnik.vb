Imports System.Data.Odbc

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Helpers of the tests: the main window as the program opens it, the settings that point at the stand-ins, the log.</summary>
Module Pomocnik

    Function Okno() As Form1
        Dim Forma = JK_Import_RO_ERLI.My.MyProject.Forms.Form1
        If Not Forma.Visible Then Forma.Show()
        Application.DoEvents()
        Return Forma
    End Function

    ''' <summary>The stand-ins' address and key, and the settings that tests change, back at their values.</summary>
    Sub Ustaw_Parametry(Optional Klucz As String = Nothing, Optional Tylko_Domyslna_Platnosc As String = "Tak", Optional Bufor As String = "Tak", Optional Zakladaj_Kontrahenta As String = "Nie")
        Okno()
        Rejestr_Zapisz("Adres API", Environment.GetEnvironmentVariable("ERLI_ADRES"))
        Rejestr_Zapisz("klucz API", If(Klucz, Environment.GetEnvironmentVariable("ERLI_KLUCZ")))
        Rejestr_Zapisz("Używaj tylko domyślnej formy płatności", Tylko_Domyslna_Platnosc)
        Rejestr_Zapisz("Czy zapisywać dokumenty do Bufora <Tak/Nie>", Bufor)
        Rejestr_Zapisz("Zawsze zakladaj brakującego Knotrahenta", Zakladaj_Kontrahenta)
        If Form_Status_Okno IsNot Nothing Then Form_Status_Okno.RTB_Opis.Clear()
    End Sub

    Function Log() As String
        Return Form_Status_Okno.RTB_Opis.Text
    End Function

    ''' <summary>Clicks "Wczytaj zamówienia" with a day of November 2026 picked (demo mode: the 1st to the 10th).</summary>
    Function Wczytaj() As Dictionary(Of String, Dokument_HA_Class)
        Dim Forma = Okno()
        Forma.DTP_Od.Value = #11/20/2026#
        Forma.DTP_Do.Value = #11/30/2026#
        Forma.BT_Wczytaj.PerformClick()
        Return _Dokumenty_HA.Dokumenty_HA.ToDictionary(Function(d) d.NumerObcyDokumentu)
    End Function

    Function Zapytanie(Sql As String) As DataTable
        Dim Wynik As New DataTable
        Using Adapter As New OdbcDataAdapter(Sql, "DSN=DEMO")
            Adapter.Fill(Wynik)
        End Using
        Return Wynik
    End Function

End Module
