''' <summary>Country names (Polish) and their two-letter codes.</summary>
Public Module JK_NIP

    Private Const Kraje_UE As String = "AT=Austria;BE=Belgia;BG=Bułgaria;HR=Chorwacja;CY=Cypr;CZ=Czechy;DK=Dania;EE=Estonia;" &
        "FI=Finlandia;FR=Francja;GR=Grecja;ES=Hiszpania;NL=Holandia;IE=Irlandia;LT=Litwa;LU=Luksemburg;LV=Łotwa;" &
        "MT=Malta;DE=Niemcy;PL=Polska;PT=Portugalia;RO=Rumunia;SK=Słowacja;SI=Słowenia;SE=Szwecja;HU=Węgry;IT=Włochy"
    Private Const Kraje_Poza_UE As String = "CH=Szwajcaria;GB=Wielka Brytania;NO=Norwegia;UA=Ukraina;US=Stany Zjednoczone"

    Private Function Slownik(Lista As String) As Dictionary(Of String, String)
        Return Lista.Split(";"c).ToDictionary(Function(k) k.Split("="c)(0), Function(k) k.Split("="c)(1))
    End Function

    Private Function Kod_Kraju(Tekst As String, Lista As String) As String
        Tekst = (Tekst & "").Trim.ToUpper
        If Tekst.Length = 2 Then Return Tekst
        Return Slownik(Lista).FirstOrDefault(Function(k) k.Value.ToUpper = Tekst).Key & ""
    End Function

    ''' <summary>A two-letter code as it is, or the code of an EU country's name ("" for another name).</summary>
    Public Function JK_Oddaj_Kraj_UE_ISO(Kraj As String) As String
        Return Kod_Kraju(Kraj, Kraje_UE)
    End Function

    ''' <summary>The name of an EU country's code, "" outside the EU.</summary>
    Public Function JK_Oddaj_Kraj_UE_Nazwa(Kod As String) As String
        Dim Nazwa As String = ""
        Slownik(Kraje_UE).TryGetValue((Kod & "").Trim.ToUpper, Nazwa)
        Return If(Nazwa, "")
    End Function

    ''' <summary>The code of any known country's name; a two-letter code as it is.</summary>
    Public Function JK_Oddaj_Kraj_ISO(Kraj As String) As String
        Return Kod_Kraju(Kraj, Kraje_UE & ";" & Kraje_Poza_UE)
    End Function

End Module
