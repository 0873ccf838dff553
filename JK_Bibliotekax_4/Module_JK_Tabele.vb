Imports System.Data.Odbc

''' <summary>
''' Queries go straight to the company database over ODBC rather than through the Optima session
''' objects.
''' </summary>
Public Module Module_JK_Tabele

    ''' <summary>Runs the query on the logged-in company's database (the ODBC data source named as the company).</summary>
    Public Function Tabela_Select(Kolumny As String, Tabele As String, Warunek As String, Sortowanie As String,
                                  Optional Czy_Debug As Boolean = False, Optional Ile_Wierszy As Integer = 0) As DataTable
        ' Kolumny, Tabele, Warunek and Sortowanie are pasted into the text as given; only the row
        ' limit is sent as a parameter. For example, ("*", "cdn.Towary", "Twr_Kod = 'A'",
        ' "Twr_Kod", , 10) gives "SELECT * FROM cdn.Towary WHERE Twr_Kod = 'A' ORDER BY Twr_Kod
        ' LIMIT ?". Any quoting of values inside Warunek is up to the caller.
        Dim Sql = "SELECT " & Kolumny & " FROM " & Tabele &
                  If(Warunek.Trim <> "", " WHERE " & Warunek, "") &
                  If(Sortowanie.Trim <> "", " ORDER BY " & Sortowanie, "") &
                  If(Ile_Wierszy > 0, " LIMIT ?", "")
        If Czy_Debug Then Form_Status_Dodaj_Opis_Debug("#S" & Sql)
        Dim Wynik As New DataTable
        ' JK_OPT_Firma is set only by a successful JK_CDN_Logowanie_OPT, so this must run after
        ' login.
        Using Polaczenie As New OdbcConnection("DSN=" & JK_Module_Optima.JK_OPT_Firma)
            Dim Polecenie As New OdbcCommand(Sql, Polaczenie)
            If Ile_Wierszy > 0 Then Polecenie.Parameters.AddWithValue("Ile", Ile_Wierszy)
            Using Adapter As New OdbcDataAdapter(Polecenie)
                Adapter.Fill(Wynik)
            End Using
        End Using
        Return Wynik
    End Function

End Module
