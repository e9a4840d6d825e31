' The base form of the programs: a status strip at the top, with the entry to the options, and
' one at the bottom, both hidden until the program shows them, and the options panel.
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Baza As New ToolStripStatusLabel
    Public TSL_Status As New ToolStripStatusLabel
    Public WithEvents TSL_Opcje As New ToolStripStatusLabel("Opcje") With {.IsLink = True}
    Public _Form_Opcje As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .BorderStyle = BorderStyle.FixedSingle, .Visible = False}
    Private WithEvents Button_Opcje_Zapisz As New Button With {.Text = "Zapisz", .AutoSize = True}

    Public Sub New()
        SS_Gorny.Items.Add(TSL_Opcje)
        SS_Dolny.Items.AddRange({TSL_Baza, TSL_Status})
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub

    ' Each registered parameter with its value: a drop-down of its items, or a text box.
    Private Sub TSL_Opcje_Click(sender As Object, e As EventArgs) Handles TSL_Opcje.Click
        _Form_Opcje.Controls.Clear()
        For Each Parametr In MyApp_Par_Dodatkowe.Values
            _Form_Opcje.Controls.Add(New Label With {.Text = Parametr.Nazwa, .AutoSize = True})
            Dim Pole As Control = New TextBox
            If Parametr.Typ = MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo Then
                Pole = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                CType(Pole, ComboBox).Items.AddRange(Parametr.Elementy)
            End If
            Pole.Width = 240
            Pole.Tag = Parametr.Nazwa
            _Form_Opcje.Controls.Add(Pole)
            Pole.Text = Rejestr_Odczytaj(Parametr.Nazwa, False)
        Next
        _Form_Opcje.Controls.Add(Button_Opcje_Zapisz)
        _Form_Opcje.Visible = True
        _Form_Opcje.BringToFront()
    End Sub

    Private Sub Button_Opcje_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Opcje_Zapisz.Click
        For Each Pole In _Form_Opcje.Controls.OfType(Of Control).Where(Function(c) c.Tag IsNot Nothing)
            Rejestr_Zapisz(Pole.Tag, Pole.Text, False)
        Next
        _Form_Opcje.Visible = False
    End Sub
End Class
