Imports JK_Bibliotekax_4

' The tests share the stand-in's folder setting, the status log and the registry: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 end to end as a user would. Each test gets a fresh temp folder holding the Etsy CSV
''' and one company, and points OPTIMA_DANE at it. It then opens the form, loads the file through
''' its open dialog and clicks its buttons, with Odpowiedz answering each modal window on a timer.
''' Bookings are checked in the lines Save wrote, read back through Zapisy, and messages in the
''' status log, read through Log.
''' </summary>
Public Class JobTests
    ' Etsy's sold-orders layout (up to column 26); the demo version reads the first ten lines.
    Private Const Etsy As String = "Sale Date,Order ID,Buyer User ID,Full Name,First Name,Last Name,Number of Items,Payment Method,Date Shipped,Street 1,Street 2,Ship City,Ship State,Ship Zipcode,Ship Country,Currency,Order Value,Coupon Code,Coupon Details,Discount Amount,Shipping Discount,Shipping,Sales Tax,Order Total,Status,Card Processing Fees,Order Net
03/14/24,1001,h1,Hans Müller,Hans,Müller,1,Other,,Hauptstr. 1,,Berlin,,10115,Germany,EUR,20.00,,,2.00,0.00,5.00,0.00,28.29,Completed,0.50,27.79
03/16/24,1002,j2,""Smith, John"",John,Smith,1,Other,,1 Main St,,Boston,MA,02110,United States,EUR,50.00,,,0.00,0.00,10.00,0.00,60.00,Completed,1.00,59.00
03/15/24,1003,j3,Jan Kowalski,Jan,Kowalski,1,Other,,Długa 5,,Gdańsk,,80-001,,EUR,95.00,,,5.00,0.00,10.00,0.00,123.00,Completed,1.00,122.00
03/14/24,1001,h1,Hans Müller,Hans,Müller,1,Other,,Hauptstr. 1,,Berlin,,10115,Germany,EUR,10.00,,,0.00,0.00,0.00,0.00,12.00,Completed,0.20,11.80
,1004
,2001
,2002
,2003
,2004
,2005"
    ''' <summary>
    ''' A new GUID-named folder per instance; xUnit builds one instance per test, so every test
    ''' starts with an empty company and an untouched CSV.
    ''' </summary>
    Private ReadOnly Dane As String = Path.Combine(Path.GetTempPath(), "jk_testy_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The parent of this folder is what OPTIMA_DANE names, so the company list holds exactly
    ''' "Firma".
    ''' </summary>
    Private ReadOnly Firma As String = Path.Combine(Dane, "Optima", "Firma")
    Private ReadOnly Csv As String = Path.Combine(Dane, "EtsySoldOrders2024-3.csv")

    Public Sub New()
        Directory.CreateDirectory(Firma)
        File.WriteAllText(Csv, Etsy)
        ' The variable is process-wide and ApplicationClass reads it when constructed, so every
        ' test resets it here; the first test points it elsewhere for its last part.
        Environment.SetEnvironmentVariable("OPTIMA_DANE", Path.GetDirectoryName(Firma))
    End Sub

    ''' <summary>
    ''' Answers the next window that shows a button with that text as a user does: types the file
    ''' name where one is asked for, then clicks. The timer stops once it has answered.
    ''' </summary>
    Private Shared Function Odpowiedz(Przycisk As String, Optional Plik As String = Nothing) As Timer
        ' Tick is raised through the UI message loop, which keeps running inside ShowDialog, so
        ' the timer can answer a modal window whose opening call has blocked the test.
        Dim Zegar As New Timer With {.Interval = 200}
        AddHandler Zegar.Tick,
            Sub()
                For Each Okno In Application.OpenForms.Cast(Of Form).ToList
                    ' Every open form is searched, the first with a visible button of that exact
                    ' text wins, so the text must belong only to the awaited window.
                    Dim Cel = Kontrolki(Okno).OfType(Of Button).FirstOrDefault(Function(k) k.Visible AndAlso k.Text = Przycisk)
                    If Cel Is Nothing Then Continue For
                    ' The file name box is taken to be the combo whose text starts with "*"; it is
                    ' filled before the click.
                    If Plik IsNot Nothing Then Kontrolki(Okno).OfType(Of ComboBox).First(Function(k) k.Text.StartsWith("*")).Text = Plik
                    ' Stopped before clicking, so it answers once; tests read Enabled = False as
                    ' proof that the awaited window appeared and was answered.
                    Zegar.Stop()
                    Cel.PerformClick()
                    Return
                Next
            End Sub
        Zegar.Start()
        Return Zegar
    End Function

    Private Shared Function Kontrolki(Rodzic As Control) As IEnumerable(Of Control)
        ' Pre-order walk: each child comes before its own descendants; the starting control itself
        ' is not included.
        Return Rodzic.Controls.Cast(Of Control).SelectMany(Function(k) Kontrolki(k).Prepend(k))
    End Function

    Private Shared Function Otworz() As Form1
        Dim Okno As New Form1
        Okno.Show()
        ' Lets the messages queued by Show run, so the form's start-up work, such as filling the
        ' company combo, is done before the test asserts.
        Application.DoEvents()
        Return Okno
    End Function

    Private Shared Sub Wczytaj(Okno As Form1, Plik As String)
        ' Armed before the click, since the open dialog the click shows blocks until something
        ' answers it.
        Odpowiedz("Open", Plik)
        Okno.Button_Wczytaj.PerformClick()
    End Sub

    Private Shared Function Log() As String
        ' Controls(0) is the RichTextBox, the only control Utworz adds; Form_Status is Nothing
        ' until the first status call.
        Return JK_Status.Form_Status.Controls(0).Text
    End Function

    ''' <summary>
    ''' The company's stored records, a name=value dictionary each.
    ''' </summary>
    Private Function Zapisy(Plik As String) As List(Of Dictionary(Of String, String))
        If Not File.Exists(Path.Combine(Firma, Plik)) Then Return New List(Of Dictionary(Of String, String))
        ' Split at the first "=" only, so a value that itself holds "=" survives; a repeated name
        ' on one line would make ToDictionary throw.
        Return File.ReadAllLines(Path.Combine(Firma, Plik)).Select(Function(l) l.Split(CChar(vbTab)).ToDictionary(Function(p) p.Split("="c)(0), Function(p) p.Substring(p.IndexOf("="c) + 1))).ToList
    End Function

    <Fact>
    Public Sub Start_ListsTheCompanies_WithoutOptimaSaysWhyAndTagIsFalse()
        Using Okno = Otworz()
            Assert.Equal({"Firma"}, Okno.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
            Assert.Equal("Firma", Okno.ComboBox_Bazy_Wielofirmowosc.Text)
        End Using
        ' A folder that does not exist makes the ApplicationClass constructor throw, so
        ' Ustal_Connection shows its error window and sets the Tag to False.
        Environment.SetEnvironmentVariable("OPTIMA_DANE", Path.Combine(Dane, "brak"))
        Dim Bez_Optimy As New Form With {.Tag = True}
        Dim Komunikat = Odpowiedz("OK")
        Ustal_Connection(Bez_Optimy, True, "KB;KP", True)
        Assert.False(Komunikat.Enabled)
        Assert.False(CBool(Bez_Optimy.Tag))
    End Sub

    <Fact>
    Public Sub OpenCsv_ReadsTenLinesSortedByOrder_AnEmptyFileLeavesImportDisabled()
        Using Okno = Otworz()
            Wczytaj(Okno, Csv)
            Dim Wiersze = Okno._DataTable.Rows.Cast(Of DataRow).ToList
            ' Ten lines are read: the header plus nine orders, so 2005 is left out. HDR=No makes
            ' the header a data row, and "Order ID" sorts after the digits.
            Assert.Equal({"1001", "1001", "1002", "1003", "1004", "2001", "2002", "2003", "2004", "Order ID"}, Wiersze.Select(Function(w) w("F2")))
            ' Row 2 is order 1002, whose quoted name keeps its comma in column F4.
            Assert.Equal("Smith, John", Wiersze(2)(3))
            ' Row 4 is order 1004, whose empty Sale Date comes back as DBNull.
            Assert.True(IsDBNull(Wiersze(4)(0)))
            Assert.True(Okno.Button_Zapisz.Enabled)
            Assert.False(File.Exists(Path.Combine(Dane, "schema.ini")))

            ' An empty file gives no rows; the test expects an error window answered by OK and the
            ' import button turned off.
            File.WriteAllText(Csv, "")
            Dim Blad = Odpowiedz("OK")
            Wczytaj(Okno, Csv)
            Assert.False(Blad.Enabled)
            Assert.False(Okno.Button_Zapisz.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub StartImport_BooksOssExportAndDomestic_ASecondImportOnlyReportsDuplicates()
        Using Okno = Otworz()
            Wczytaj(Okno, Csv)
            Okno.Button_Zapisz.PerformClick()
            Dim Vat = Zapisy("RejestryVat.txt")
            ' Three records result: the two 1001 lines become two elements of one record. The
            ' lines from 1004 on have no Sale Date, and Save refuses a VAT record without DataWys,
            ' hence the expected VAT error in the log.
            Assert.Equal({"1001", "1002", "1003"}, Vat.Select(Function(z) z("Dokument")))
            For Each Zapis In Vat
                Assert.Equal({"SPRZEDAŻ", "2", "1", "EUR", "przelew"}, {Zapis("Rejestr"), Zapis("Typ"), Zapis("Podmiot.ID"), Zapis("Waluta.Symbol"), Zapis("FormaPlatnosci.Nazwa")})
            Next
            Dim Oss = Vat(0), Eksport = Vat(1), Krajowy = Vat(2)
            ' Order 1001 goes to Germany: Export 10 with OSS country DE. Each element's gross is
            ' its line's Order Total, 28.29 and 12.
            Assert.Equal({"2024-03-14", "Hans Müller", "Berlin", "10", "DE", "28.29", "12"}, {Oss("DataWys"), Oss("Nazwa1"), Oss("PodAdres.Miasto"), Oss("Export"), Oss("KodKrajuOSS"), Oss("Elementy[1].Brutto"), Oss("Elementy[2].Brutto")})
            ' Order 1002 goes to the United States: Export 6, net 60 equal to its Order Total, no
            ' VAT at rate 0.
            Assert.Equal({"6", "60", "0", "0"}, {Eksport("Export"), Eksport("Elementy[1].Netto"), Eksport("Elementy[1].VAT"), Eksport("Elementy[1].Stawka")})
            ' Order 1003 has no country and is booked as domestic. Gross 123 at rate 23 splits as
            ' 123 / 1.23 = 100 net plus 23 VAT.
            Assert.Equal({"0", "100", "23", "23"}, {Krajowy("Export"), Krajowy("Elementy[1].Netto"), Krajowy("Elementy[1].VAT"), Krajowy("Elementy[1].Stawka")})
            Assert.Contains("Błąd generowania zapisu VAT!", Log())
            Assert.Null(JK_OPT_Login)
            Assert.False(Okno.Button_Zapisz.Enabled)

            Wczytaj(Okno, Csv)
            Okno.Button_Zapisz.PerformClick()
            ' The second run stores nothing new. SprawdzDuplikatVATEx finds the stored record with
            ' the same register and number and reports 1001.
            Assert.Equal(3, Zapisy("RejestryVat.txt").Count)
            Assert.Contains("duplikacja z dokumentem(ami): 1001", Log())
        End Using
    End Sub

    <Fact>
    Public Sub StartImport_WithNoCompany_ImportsNothingAndSaysWhy()
        ' With no company folder the combo stays empty, so the login throws "nie wybrano firmy."
        ' and the import stays enabled.
        Directory.Delete(Firma)
        Using Okno = Otworz()
            Wczytaj(Okno, Csv)
            Okno.Button_Zapisz.PerformClick()
            Assert.Contains("Błąd logowania do firmy", Log())
            Assert.True(Okno.Button_Zapisz.Enabled)
        End Using
    End Sub

    Private Shared Function Wiersz(Nazwa As String, NIP As String) As DataRow
        Dim Tabela As New DataTable
        ' Eleven unnamed columns filled by position: name at 3, street 4, house 5, flat 6,
        ' postcode 7, city 8, country 9, NIP 10.
        For i = 0 To 10
            Tabela.Columns.Add()
        Next
        Return Tabela.Rows.Add(Nothing, Nothing, Nothing, Nazwa, "Długa", "5", "", "00-001", "Warszawa", "Polska", NIP)
    End Function

    <Fact>
    Public Sub DodajKNT_AddsAContractorCodedByItsNip_ElseTheUndefinedOne()
        Const Ustawienie = "Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>"
        Using Okno = Otworz()
            ' Login goes ByRef straight into JK_OPT_Login, which Dodaj_KNT then uses.
            Assert.True(JK_CDN_Logowanie_OPT("KB;KP", Okno.ComboBox_Bazy_Wielofirmowosc, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False))
            ' Dashes must be removed before checking. For 1234563218, the weights give
            ' 6+10+21+8+15+24+15+12+7 = 118, and 118 mod 11 = 8 matches the last digit, so the
            ' number is valid.
            Dim Polski = Okno.Dodaj_KNT(Wiersz("Jan Nowak", "123-456-32-18"))
            Assert.Equal({"1234563218", "0", "0", "Jan Nowak", "Warszawa"}, {Polski.Akronim, Polski.Finalny & "", Polski.Export & "", Polski.Nazwa1, Polski.Adres.Miasto})
            Dim Niemiecki = Okno.Dodaj_KNT(Wiersz("Hans Müller", "DE123456789"))
            ' The DE prefix is kept in the code but dropped from NipE, and the contractor gets
            ' Export 3.
            Assert.Equal({"DE123456789", "123456789", "3"}, {Niemiecki.Akronim, Niemiecki.NipE, Niemiecki.Export & ""})
            ' Ending in 9 instead of 8, the checksum fails, so the contractor is still added,
            ' marked Finalny 1, and logged.
            Dim Zly_NIP = Okno.Dodaj_KNT(Wiersz("Anna Zła", "1234563219"))
            Assert.Equal(1, Zly_NIP.Finalny)
            Assert.Contains("Błędny NIP: 1234563219", Log())
            Assert.Equal(3, Zapisy("Kontrahenci.txt").Count)

            ' This setting makes every contractor the undefined one, so nothing new is stored. It
            ' lives in the per-user registry and is shared by runs, hence the reset in Finally.
            JK_Rejestry.Rejestr_Zapisz(Ustawienie, "Tak", False)
            Try
                Dim Nieokreslony = Okno.Dodaj_KNT(Wiersz("Ewa Nowa", "1234563218"))
                Assert.Equal({"!NIEOKREŚLONY!", "Ewa Nowa"}, {Nieokreslony.Akronim, Nieokreslony.Nazwa1})
                Assert.Equal(3, Zapisy("Kontrahenci.txt").Count)
            Finally
                JK_Rejestry.Rejestr_Zapisz(Ustawienie, "Nie", False)
            End Try

            ' With the folder gone, Save's append throws, and the test expects the undefined
            ' contractor plus an error line in the log.
            Directory.Delete(Firma, True)
            Assert.Equal("!NIEOKREŚLONY!", Okno.Dodaj_KNT(Wiersz("Piotr Nowy", "1234563218")).Akronim)
            Assert.Contains("Błąd dodawania kontrahenta: Piotr Nowy", Log())
        End Using
    End Sub
End Class
