''' <summary>
''' The status window: the log of every job. A leading #C (red), #P (orange), #S (grey) or
''' #N (blue) picks the line's colour and is not shown.
''' </summary>
Public Module Module_Form_Status

    Public Enum _TN_Status
        OK
        Ostrzeżenie
        Błąd
    End Enum

    Public Enum _TN_Poziom
        P1 = 1
        P2
        P3
        P4
    End Enum

    Public Enum _TN_Image
        SA_OK
        SA_Obj_Uwaga_16
    End Enum

    Public Form_Status_Okno As Form_Status

    ''' <summary>
    ''' A status window the user has closed is disposed, so the next log line creates and shows a
    ''' new, empty one instead of writing to the old window.
    ''' </summary>
    Private Function Okno() As Form_Status
        If Form_Status_Okno Is Nothing OrElse Form_Status_Okno.IsDisposed Then
            Form_Status_Okno = New Form_Status
            Form_Status_Okno.Show()
        End If
        Return Form_Status_Okno
    End Function

    Public Sub Form_Status_Dodaj_Opis(Tekst As String,
                                      Optional Pogrubienie As Boolean = False,
                                      Optional Kolor As String = "",
                                      Optional Bez_Nowej_Linii As Boolean = False,
                                      Optional Wyczysc As Boolean = False)
        Dim Kolor_Linii = Color.Black
        Dim Kolory As New Dictionary(Of String, Color) From {
            {"#C", Color.Red}, {"#P", Color.DarkOrange}, {"#S", Color.Gray}, {"#N", Color.Blue}}
        ' Only the first two characters are checked, and the check is case-sensitive. "#CBrak
        ' parametru: X" shows "Brak parametru: X" in red, while "#c..." stays black with the
        ' marker visible.
        If Tekst.Length >= 2 AndAlso Kolory.ContainsKey(Tekst.Substring(0, 2)) Then
            Kolor_Linii = Kolory(Tekst.Substring(0, 2))
            Tekst = Tekst.Substring(2)
        End If
        ' A colour name passed in Kolor overrides the colour chosen by the prefix.
        If Kolor <> "" Then Kolor_Linii = Color.FromName(Kolor)
        Dim Log = Okno().RTB_Opis
        If Wyczysc Then Log.Clear()
        ' Moving the selection to the end and setting its colour and font before AppendText
        ' applies them only to the new text; earlier lines keep their formatting.
        Log.SelectionStart = Log.TextLength
        Log.SelectionColor = Kolor_Linii
        Log.SelectionFont = New Font(Log.Font, If(Pogrubienie, FontStyle.Bold, FontStyle.Regular))
        Log.AppendText(Tekst & If(Bez_Nowej_Linii, "", vbLf))
        ' DoEvents repaints the log during long jobs. It also processes other pending input, so a
        ' button click can run in the middle of a job.
        Application.DoEvents()
    End Sub

    ''' <summary>Logs only while a debugger is attached.</summary>
    Public Sub Form_Status_Dodaj_Opis_Debug(Tekst As String)
        If Debugger.IsAttached Then Form_Status_Dodaj_Opis(Tekst)
    End Sub

    ''' <summary>
    ''' The node's colour comes only from Obraz: green for SA_OK, red for anything else. Status is
    ''' kept in the node's Tag.
    ''' </summary>
    Public Sub Form_StatusTree_Opis_AddNew(Status As _TN_Status, Tekst As String, Poziom As _TN_Poziom, Rodzic As Integer, Obraz As _TN_Image)
        Dim Wezel = Okno().TV_Status.Nodes.Add(Tekst)
        Wezel.Tag = Status
        Wezel.ForeColor = If(Obraz = _TN_Image.SA_OK, Color.Green, Color.Red)
    End Sub

    Public Sub TSL_Status_Ustaw_IkoneTekst(Forma As Form_Pusta, Obraz As Image, Tekst As String, Optional Odswiez As Boolean = False)
        ' Callers may pass no form, for example when attributes are added without a window, and
        ' then the status bar is left as it is.
        If Forma Is Nothing Then Return
        Forma.TSL_Status.Text = Tekst
        Forma.TSL_Status_Ustaw_Ikone(Obraz, True, Odswiez)
    End Sub

End Module

Public Class Form_Status
    Inherits Form

    Public ReadOnly RTB_Opis As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
    Public ReadOnly TV_Status As New TreeView With {.Dock = DockStyle.Bottom, .Height = 120}

    Public Sub New()
        Text = "Status"
        Size = New Size(800, 500)
        ' The fill control is added before the bottom-docked one. WinForms lays out docking from
        ' the last added control, so the tree takes its 120 pixels first and the log fills the
        ' rest.
        Controls.Add(RTB_Opis)
        Controls.Add(TV_Status)
    End Sub

End Class

''' <summary>The base of the program's windows: a status bar with an icon and a text.</summary>
Public Class Form_Pusta
    Inherits Form

    Public ReadOnly SS_Status As New StatusStrip
    Public TSL_Status As New ToolStripStatusLabel

    Public Sub New()
        SS_Status.Items.Add(TSL_Status)
        Controls.Add(SS_Status)
    End Sub

    Public Sub TSL_Status_Ustaw_Ikone(Obraz As Image, Czy_Pokazac As Boolean, Odswiez As Boolean)
        ' Czy_Pokazac False clears the icon. TSL_Status_Ustaw_IkoneTekst always passes True, so an
        ' Obraz of Nothing clears it too.
        TSL_Status.Image = If(Czy_Pokazac, Obraz, Nothing)
        If Odswiez Then Application.DoEvents()
    End Sub

End Class
