Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_JK_Funkcje

Public Class Form1
    Inherits Form_Pusta

    ''' <summary>Registers the settings and lists the Optima companies named in the setting "Firmy Optimy".</summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Registration must come first: Rejestr_Odczytaj falls back to a default only for a
        ' setting that is registered.
        MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO()
        CB_Firmy.Items.Clear()
        ' For example, "Firma A; ;Firma B" gives two items; blank entries are skipped.
        For Each Firma In Rejestr_Odczytaj("Firmy Optimy (oddzielone ;)").ToString.Split(";"c)
            If Firma.Trim <> "" Then CB_Firmy.Items.Add(Firma.Trim)
        Next
        ' With no companies the selection stays empty, and a login attempt then reports that no
        ' company was chosen.
        If CB_Firmy.Items.Count > 0 Then CB_Firmy.SelectedIndex = 0
    End Sub

    Private Sub BT_Wczytaj_Click(sender As Object, e As EventArgs) Handles BT_Wczytaj.Click
        Try
            Importuj_Dane()
        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd wczytywania zamówień!", ex, _Tlo.Czerwone, _Ikona.Blad)
        End Try
    End Sub

    Private Sub BT_Generuj_Click(sender As Object, e As EventArgs) Handles BT_Generuj.Click
        Generuj_Dokumenty_RO(CB_Firmy, Me)
    End Sub

    Private Sub BT_Parametry_Click(sender As Object, e As EventArgs) Handles BT_Parametry.Click
        Dim Okno As New Form_Parametry
        Okno.ShowDialog(Me)
        ' Rerunning Load after the dialog re-registers the settings (AddNew replaces entries of
        ' the same name) and reloads the company list from the value just saved.
        Form1_Load(Me, EventArgs.Empty)
    End Sub

End Class
