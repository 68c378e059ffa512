''' <summary>
''' The base form of the maker's programs: status strips at the top and bottom, a status label in
''' the bottom one and the options control, all created before the derived form's designer runs.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top}
    Public SS_Dolny As New StatusStrip With {.Dock = DockStyle.Bottom}
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True}
    ' The derived form's designer places it; nothing shows it.
    Public _Form_Opcje As New Panel

    Public Sub New()
        SS_Dolny.Items.Add(TSL_Status)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub
End Class

''' <summary>
''' The small "please wait" window.
''' </summary>
Public Class JK_Progress
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedSingle
        ControlBox = False
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(220, 50)
        Controls.Add(New Label With {.Text = "Proszę czekać...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub
End Class

Public Module JK_Funkcje_Graficzne
    Public Enum _Tlo
        Blad
    End Enum

    Public Enum _Ikona
        Blad
    End Enum

    Public Enum _Button_Ikona
        Brak
        OK
    End Enum

    ''' <summary>
    ''' Shows a modal message window and returns the button's result: the first button gives OK,
    ''' the second Cancel, the third Ignore; a button whose icon is Brak is not shown. The enums hold
    ''' only Blad, so every window has the error look.
    ''' </summary>
    Public Function JK_Komunikat(Tlo As _Tlo, Ikona As _Ikona, Tytul As String, Tekst As String, Przycisk1_Tekst As String, Przycisk1 As _Button_Ikona, Przycisk2_Tekst As String, Przycisk2 As _Button_Ikona, Modalny As Boolean, Parametr1 As Integer, Wynik_Domyslny As DialogResult, Parametr2 As Integer, Przycisk3_Tekst As String, Przycisk3 As _Button_Ikona, Wlasciciel As Object) As DialogResult
        Using Okno As New Form With {.Text = Tytul, .BackColor = Color.MistyRose, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(400, 150)}
            Okno.Controls.Add(New PictureBox With {.Image = SystemIcons.Error.ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)})
            Okno.Controls.Add(New Label With {.Text = Tekst, .Location = New Point(56, 12), .Size = New Size(330, 90)})
            Dim x = 12
            For Each Przycisk In {Tuple.Create(Przycisk1_Tekst, Przycisk1, DialogResult.OK), Tuple.Create(Przycisk2_Tekst, Przycisk2, DialogResult.Cancel), Tuple.Create(Przycisk3_Tekst, Przycisk3, DialogResult.Ignore)}
                If Przycisk.Item2 <> _Button_Ikona.Brak Then
                    Okno.Controls.Add(New Button With {.Text = If(Przycisk.Item1 = "", Przycisk.Item2.ToString, Przycisk.Item1), .DialogResult = Przycisk.Item3, .Location = New Point(x, 112), .BackColor = SystemColors.Control})
                    x += 90
                End If
            Next
            Return Okno.ShowDialog()
        End Using
    End Function

    ''' <summary>
    ''' The button under the mouse shows its FlatAppearance.BorderColor.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(Okno As Control)
        For Each Kontrolka As Control In Okno.Controls
            If TypeOf Kontrolka Is Button Then
                AddHandler Kontrolka.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler Kontrolka.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(Kontrolka)
        Next
    End Sub

    Public Sub JK_Progres_Pokaz_Center_Form(Okno As Form, Progres As JK_Progress)
        Progres.Location = New Point(Okno.Left + (Okno.Width - Progres.Width) \ 2, Okno.Top + (Okno.Height - Progres.Height) \ 2)
        Progres.Show()
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(Progres As JK_Progress)
        Progres.Hide()
    End Sub
End Module

''' <summary>
''' The status log window. A leading tag #C (an error, shown in red), #P or #S marks a line and is
''' not shown.
''' </summary>
Public Module JK_Status
    Public Form_Status As Form
    Private Opis As RichTextBox

    Private Sub Utworz()
        If Form_Status IsNot Nothing AndAlso Not Form_Status.IsDisposed Then Return
        Form_Status = New Form With {.Text = "Status", .ClientSize = New Size(500, 350), .ShowInTaskbar = False}
        Opis = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
        Form_Status.Controls.Add(Opis)
    End Sub

    ''' <summary>
    ''' Adds a line to the log and shows it if hidden. Every call passes False, "", False, False for
    ''' the last four arguments, which carry no behaviour here.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(Tekst As String, Parametr1 As Boolean, Parametr2 As String, Parametr3 As Boolean, Parametr4 As Boolean)
        Utworz()
        Opis.SelectionStart = Opis.TextLength
        Opis.SelectionColor = If(Tekst.StartsWith("#C"), Color.Red, Color.Black)
        If Tekst Like "[#][CPS]*" Then Tekst = Tekst.Substring(2)
        Opis.AppendText(Tekst & vbCrLf)
        If Not Form_Status.Visible Then Form_Status.Show()
        Form_Status.Refresh()
    End Sub

    ''' <summary>
    ''' True clears the log and shows it at the start of a run; False brings it to the front at the
    ''' end.
    ''' </summary>
    Public Sub JK_Powiedz(Poczatek As Boolean)
        Utworz()
        If Poczatek Then Opis.Clear()
        Form_Status.Show()
        If Not Poczatek Then Form_Status.BringToFront() : Form_Status.Activate()
    End Sub
End Module
