''' <summary>
''' Checks that the main window selects DEMO, registers the API key parameter and stores settings,
''' restoring the reservation days to 10 afterwards.
''' </summary>
Public Class Testy_Startu

    <Fact>
    Sub Okno_glowne_rejestruje_parametry_i_pokazuje_firmy()
        Dim Forma = Okno()
        Assert.Equal("DEMO", Forma.CB_Firmy.Text)
        Assert.Contains(MyApp_Par_Dodatkowe.Parametry, Function(p) p.Nazwa = "klucz API")
        Assert.Equal("10", Rejestr_Odczytaj("Na ile dni ustawić ważność rezerwacji zamówienia"))
        Rejestr_Zapisz("Na ile dni ustawić ważność rezerwacji zamówienia", "14")
        Assert.Equal("14", Rejestr_Odczytaj("Na ile dni ustawić ważność rezerwacji zamówienia"))
        Rejestr_Zapisz("Na ile dni ustawić ważność rezerwacji zamówienia", "10")
    End Sub

End Class
