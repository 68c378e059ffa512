''' <summary>
''' The connection to Optima: its flags, the login into a company and its session.
''' </summary>
Public Module JK_Module_Optima
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
    ' No member called verifies a licence, so the program runs as its demo version.
    Public _Czy_Wersja_Demo As Boolean = True
    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ''' <summary>
    ''' Sets the form's Tag to True where Optima can be reached, else says why and sets it to False.
    ''' </summary>
    Public Sub Ustal_Connection(Okno As Form, Parametr1 As Boolean, Moduly As String, Parametr2 As Boolean)
        Try
            Dim Aplikacja As New CDNBase.ApplicationClass
            Okno.Tag = True
        Catch ex As Exception
            JK_Komunikat(_Tlo.Blad, _Ikona.Blad, "Brak połączenia z Optimą", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            Okno.Tag = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form's ComboBox_Bazy_Wielofirmowosc with Optima's companies and selects the first.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(Okno As Form, Parametr As Boolean)
        Dim Combo = CType(Okno.Controls.Find("ComboBox_Bazy_Wielofirmowosc", True)(0), ComboBox)
        Combo.Items.Clear()
        Combo.Items.AddRange(New CDNBase.ApplicationClass().Firmy)
        If Combo.Items.Count > 0 Then Combo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Logs in to the company chosen in the combo and hands the login back through Login.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(Moduly As String, Combo As ComboBox, Aplikacja As CDNBase.ApplicationClass, ByRef Login As CDNBase.Login, Parametr1 As Boolean, Parametr2 As Object, Parametr3 As Boolean) As Boolean
        Dim Firma = Combo.Text
        Try
            If Firma = "" Then Throw New ArgumentException("nie wybrano firmy.")
            Login = Aplikacja.Login(Firma)
            Form_Status_Dodaj_Opis("#SZalogowano do firmy: " & Firma, False, "", False, False)
            Return True
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania do firmy " & Firma & ": " & ex.Message, False, "", False, False)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(Okno As Object, Parametr As Boolean)
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub
End Module
