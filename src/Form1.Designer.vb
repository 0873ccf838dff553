<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LB_Od = New System.Windows.Forms.Label()
        Me.DTP_Od = New System.Windows.Forms.DateTimePicker()
        Me.LB_Do = New System.Windows.Forms.Label()
        Me.DTP_Do = New System.Windows.Forms.DateTimePicker()
        Me.LB_Firma = New System.Windows.Forms.Label()
        Me.CB_Firmy = New System.Windows.Forms.ComboBox()
        Me.BT_Wczytaj = New System.Windows.Forms.Button()
        Me.BT_Generuj = New System.Windows.Forms.Button()
        Me.BT_Parametry = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LB_Od
        '
        Me.LB_Od.Location = New System.Drawing.Point(12, 15)
        Me.LB_Od.Name = "LB_Od"
        Me.LB_Od.Size = New System.Drawing.Size(110, 20)
        Me.LB_Od.Text = "Zamówienia od:"
        '
        'DTP_Od
        '
        Me.DTP_Od.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.DTP_Od.Location = New System.Drawing.Point(128, 12)
        Me.DTP_Od.Name = "DTP_Od"
        Me.DTP_Od.Size = New System.Drawing.Size(120, 22)
        '
        'LB_Do
        '
        Me.LB_Do.Location = New System.Drawing.Point(262, 15)
        Me.LB_Do.Name = "LB_Do"
        Me.LB_Do.Size = New System.Drawing.Size(30, 20)
        Me.LB_Do.Text = "do:"
        '
        'DTP_Do
        '
        Me.DTP_Do.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.DTP_Do.Location = New System.Drawing.Point(298, 12)
        Me.DTP_Do.Name = "DTP_Do"
        Me.DTP_Do.Size = New System.Drawing.Size(120, 22)
        '
        'LB_Firma
        '
        Me.LB_Firma.Location = New System.Drawing.Point(12, 50)
        Me.LB_Firma.Name = "LB_Firma"
        Me.LB_Firma.Size = New System.Drawing.Size(110, 20)
        Me.LB_Firma.Text = "Firma Optimy:"
        '
        'CB_Firmy
        '
        Me.CB_Firmy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_Firmy.Location = New System.Drawing.Point(128, 47)
        Me.CB_Firmy.Name = "CB_Firmy"
        Me.CB_Firmy.Size = New System.Drawing.Size(290, 22)
        '
        'BT_Wczytaj
        '
        Me.BT_Wczytaj.Location = New System.Drawing.Point(12, 85)
        Me.BT_Wczytaj.Name = "BT_Wczytaj"
        Me.BT_Wczytaj.Size = New System.Drawing.Size(200, 30)
        Me.BT_Wczytaj.Text = "Wczytaj zamówienia"
        '
        'BT_Generuj
        '
        Me.BT_Generuj.Location = New System.Drawing.Point(218, 85)
        Me.BT_Generuj.Name = "BT_Generuj"
        Me.BT_Generuj.Size = New System.Drawing.Size(200, 30)
        Me.BT_Generuj.Text = "Generuj dokumenty RO"
        '
        'BT_Parametry
        '
        Me.BT_Parametry.Location = New System.Drawing.Point(12, 121)
        Me.BT_Parametry.Name = "BT_Parametry"
        Me.BT_Parametry.Size = New System.Drawing.Size(406, 30)
        Me.BT_Parametry.Text = "Parametry"
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(432, 190)
        Me.Controls.Add(Me.LB_Od)
        Me.Controls.Add(Me.DTP_Od)
        Me.Controls.Add(Me.LB_Do)
        Me.Controls.Add(Me.DTP_Do)
        Me.Controls.Add(Me.LB_Firma)
        Me.Controls.Add(Me.CB_Firmy)
        Me.Controls.Add(Me.BT_Wczytaj)
        Me.Controls.Add(Me.BT_Generuj)
        Me.Controls.Add(Me.BT_Parametry)
        Me.Name = "Form1"
        Me.Text = "Import RO z ERLI"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LB_Od As System.Windows.Forms.Label
    Friend WithEvents DTP_Od As System.Windows.Forms.DateTimePicker
    Friend WithEvents LB_Do As System.Windows.Forms.Label
    Friend WithEvents DTP_Do As System.Windows.Forms.DateTimePicker
    Friend WithEvents LB_Firma As System.Windows.Forms.Label
    Friend WithEvents CB_Firmy As System.Windows.Forms.ComboBox
    Friend WithEvents BT_Wczytaj As System.Windows.Forms.Button
    Friend WithEvents BT_Generuj As System.Windows.Forms.Button
    Friend WithEvents BT_Parametry As System.Windows.Forms.Button
End Class
