''' <summary>The settings window: the registered settings by group, saved to the registry.</summary>
Public Class Form_Parametry
    Inherits Form

    ''' <summary>
    ''' The grid is filled from the registered settings in the constructor. A setting registered
    ''' after this window is built has no row and is not saved by Zapisz.
    ''' </summary>
    Public ReadOnly DGV_Parametry As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Public ReadOnly BT_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Parametry"
        Size = New Size(900, 500)
        DGV_Parametry.Columns.Add("Grupa", "Grupa")
        DGV_Parametry.Columns.Add("Nazwa", "Parametr")
        DGV_Parametry.Columns.Add("Wartosc", "Wartość")
        ' Only the value column can be edited. Zapisz uses column 1 as the registry value name, so
        ' an edited name would be stored under a different key.
        DGV_Parametry.Columns(0).ReadOnly = True
        DGV_Parametry.Columns(1).ReadOnly = True
        For Each Parametr In JK_Rejestry.MyApp_Par_Dodatkowe.Parametry.OrderBy(Function(p) p.Grupa)
            Dim Wiersz = DGV_Parametry.Rows(DGV_Parametry.Rows.Add(Parametr.Grupa, Parametr.Nazwa))
            Dim Wartosc = JK_Rejestry.Rejestr_Odczytaj(Parametr.Nazwa).ToString
            ' Typ 6 with a list turns the value cell into a drop-down. A stored value that is not
            ' in the list is added to the items, so the cell can still show it.
            If Parametr.Typ = 6 AndAlso Parametr.Lista IsNot Nothing Then
                Dim Lista As New DataGridViewComboBoxCell
                Lista.Items.AddRange(Parametr.Lista)
                If Not Parametr.Lista.Contains(Wartosc) Then Lista.Items.Add(Wartosc)
                Wiersz.Cells(2) = Lista
            End If
            Wiersz.Cells(2).Value = Wartosc
        Next
        Controls.Add(DGV_Parametry)
        Controls.Add(BT_Zapisz)
        AddHandler BT_Zapisz.Click, Sub() Zapisz()
    End Sub

    Public Sub Zapisz()
        ' EndEdit commits a cell that is still being typed in; without it, the last change would
        ' not be read below.
        DGV_Parametry.EndEdit()
        For Each Wiersz As DataGridViewRow In DGV_Parametry.Rows
            ' Every row is written, changed or not. A default that was only shown becomes a stored
            ' registry value, and an empty cell is stored as "".
            JK_Rejestry.Rejestr_Zapisz(Wiersz.Cells(1).Value, If(Wiersz.Cells(2).Value, "").ToString)
        Next
        Module_Form_Status.Form_Status_Dodaj_Opis("Zapisano parametry.")
        Close()
    End Sub

End Class
