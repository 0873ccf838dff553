Imports System.Text

Public Module Module_JK_Funkcje

    Public Enum _Tlo
        Brak
        Czerwone
    End Enum

    Public Enum _Ikona
        Brak
        Blad
    End Enum

    ''' <summary>An anchor for a debugger's breakpoint.</summary>
    Public Sub oo()
    End Sub

    ''' <summary>Breaks only under a debugger.</summary>
    Public Sub JK_Stop(Tekst As String)
        If Debugger.IsAttached Then
            Debug.WriteLine(Tekst)
            Debugger.Break()
        End If
    End Sub

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>UTF-8 text that was decoded with the system's ANSI code page comes back right.</summary>
    Public Function JK_Konwertuj_Tekst_UTF8_WIN(Tekst As String) As String
        If Encoding.Default.CodePage = Encoding.UTF8.CodePage Then Return Tekst
        Return Encoding.UTF8.GetString(Encoding.Default.GetBytes(Tekst))
    End Function

    ''' <summary>Logs the text and the exception's message in the status window.</summary>
    Public Sub _Bledy_Obsluga_Komunikatow_Catch(Tekst As String, ex As Exception, Optional Tlo As _Tlo = _Tlo.Brak, Optional Ikona As _Ikona = _Ikona.Brak)
        Form_Status_Dodaj_Opis(Tekst & " " & ex.Message, Tlo = _Tlo.Czerwone)
    End Sub

End Module

''' <summary>The licence: no key and no loader, so a run compares an empty NIP and goes to demo mode.</summary>
Public Module Module_JK_Licencja
    Public _Licencja_NIP As String = ""
    Public _Licencja_Text As String = ""
    Public _Czy_Wersja_Demo As Boolean = False
End Module
