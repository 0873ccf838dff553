Imports Microsoft.Win32

''' <summary>
''' The program's settings: each is registered with a default and a group, and its value is kept
''' in the registry (HKCU\Software\program name).
''' </summary>
Public Module JK_Rejestry

    Public MyApp_Par_Dodatkowe As New Parametry_Class

    Public ReadOnly Property Klucz_Programu As String
        Get
            Return "Software\" & Application.ProductName
        End Get
    End Property

    ''' <summary>The value stored for the setting, or its registered default ("" for an unknown name).</summary>
    Public Function Rejestr_Odczytaj(Nazwa As String, Optional Czy_Zglaszac_Brak As Boolean = True) As Object
        Using Klucz = Registry.CurrentUser.OpenSubKey(Klucz_Programu)
            Dim Wartosc = If(Klucz Is Nothing, Nothing, Klucz.GetValue(Nazwa))
            If Wartosc IsNot Nothing Then Return Wartosc
        End Using
        Dim Parametr = MyApp_Par_Dodatkowe.Parametry.Find(Function(p) p.Nazwa = Nazwa)
        If Parametr IsNot Nothing Then Return Parametr.Domyslna
        If Czy_Zglaszac_Brak Then Module_Form_Status.Form_Status_Dodaj_Opis("#CBrak parametru: " & Nazwa)
        Return ""
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As String)
        Using Klucz = Registry.CurrentUser.CreateSubKey(Klucz_Programu)
            Klucz.SetValue(Nazwa, Wartosc)
        End Using
    End Sub

End Module

Public Class Parametry_Class

    Public Class Parametr
        Public Nazwa As String
        Public Domyslna As String
        Public Grupa As String
        Public Typ As Integer
        Public Lista As String()
    End Class

    Public Parametry As New List(Of Parametr)

    ''' <summary>Registers a setting; typ 6 with a list offers a choice of those values.</summary>
    Public Sub AddNew(Nazwa As String, Domyslna As String, Grupa As String, Optional Typ As Integer = 0, Optional Lista As String() = Nothing)
        Parametry.RemoveAll(Function(p) p.Nazwa = Nazwa)
        Parametry.Add(New Parametr With {.Nazwa = Nazwa, .Domyslna = Domyslna, .Grupa = Grupa, .Typ = Typ, .Lista = Lista})
    End Sub

End Class
