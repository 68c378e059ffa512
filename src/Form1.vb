' Imports sales rows from a CSV file and writes them into the VAT sales register of the accounting
' database through the CDN COM objects, one register entry per document number. Wczytaj_CSV reads
' the file into _DataTable. Zapisz_Do_Optimy logs into the database selected in the combo box and
' calls Dodaj_Vat. Dodaj_Vat walks the table, opens a new register entry each time the document
' number changes, and adds one VAT element per row. The save button is enabled only after a
' successful read and disabled after saving, so reading must come before writing. Dodaj_KNT and
' Uzyj_KNT_Nieokreslony build a contractor from a row, either by creating it or by reusing the
' !NIEOKREŚLONY! record.
Imports JK_Bibliotekax_4

Public Class Form1
    Public GenerujDokumenty_BLAD As Boolean = False
    ''' <summary>
    ''' Shown centred on the form while the CSV is read, and hidden again after the read and after
    ''' the save.
    ''' </summary>
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Holds the imported rows. Wczytaj_CSV replaces it on every read, and Dodaj_Vat consumes it.
    ''' </summary>
    Public _DataTable As New DataTable
    Dim Podmioty
    ''' <summary>
    ''' True until Form1_Load finishes; cleared at the end of loading.
    ''' </summary>
    Public _load As Boolean = True
    ''' <summary>
    ''' Session used by Dodaj_KNT and Uzyj_KNT_Nieokreslony. Each call opens a new one and
    ''' overwrites this field.
    ''' </summary>
    Dim sesja_KNT As CDNBase.AdoSession

    Public Sub New()
        InitializeComponent()
        JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)
        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False
        ' Sets up the connection for the "KB;KP" modules before the form is shown.
        Ustal_Connection(Me, True, "KB;KP", True)
        ' The form's Tag is read as a Boolean result here. False ends the whole application from
        ' inside the constructor.
        If MyBase.Tag = False Then End
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        TSL_Status.TextAlign = ContentAlignment.MiddleLeft

        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        '#####	Działania związane z licencją		####################
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", (JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, "")), False)
        '###########################################################################################
        JK_OPT_Wielofirmowosc(Me, False)
        ' Lets pending UI messages run before _load is cleared, so handlers that check _load
        ' during startup still see it as True.
        My.Application.DoEvents()
        _load = False

        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub
    ''' <summary>
    ''' Returns a contractor for a CSV row, using name (item 3), address (items 4–9) and NIP (item
    ''' 10). A registry switch set to "TAK" forces the !NIEOKREŚLONY! record. Otherwise a new
    ''' contractor is saved. Any exception during creation falls back to the !NIEOKREŚLONY! record.
    ''' </summary>
    Function Dodaj_KNT(ByVal pom_tab_TraNag_row As DataRow) As CDNHeal.Kontrahent
        Dim rKontrahent_KNT As CDNHeal.Kontrahent = Nothing
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK" Then
            '###############################################################
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            '###############################################################
            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
        Else
            ' Spaces and dashes are removed so the NIP can be validated and used as the acronym.
            ' The `& ""` turns a DBNull cell into an empty string.
            Dim JK_NIP_Knt = (pom_tab_TraNag_row.Item(10) & "").ToString.Replace(" ", "").Replace("-", "").Trim

            sesja_KNT = JK_OPT_Login.CreateSession
            Try
                sesja_KNT = JK_OPT_Login.CreateSession

                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci", Type.Missing)
                rKontrahent_KNT = Podmioty.addNew
                ' The country prefix split off the NIP. It is later removed from the number to get
                ' the bare NIP.
                Dim JK_NIP_Kraj = JK_Bibliotekax_4.JK_NIP.JK_NIP_oddaj_Kraj(JK_NIP_Knt)

                ' String.Replace throws on an empty search string, so an empty prefix becomes a
                ' single space. Spaces were already stripped from the NIP, so that Replace then
                ' changes nothing.
                If JK_NIP_Kraj = "" Then JK_NIP_Kraj = " "
                ' A result of 0 from SprawdzNIP is handled as an invalid NIP. The contractor is
                ' then created without a NIP and gets a tick-count acronym.
                If rKontrahent_KNT.NumerNIP.SprawdzNIP(JK_NIP_Kraj.Trim, JK_NIP_Knt.Replace(JK_NIP_Kraj, "")) = 0 Then
                    Form_Status_Dodaj_Opis("#PBłędny NIP: " & JK_NIP_Knt & " !|Akronimem kontrahenta będzie: " & Now.Ticks, False, "", False, False)
                    JK_NIP_Knt = ""
                End If
                If JK_NIP_Knt <> "" Then
                    ' With a valid NIP, the full NIP including its country prefix becomes the
                    ' acronym. That acronym is also the key used to reload the record after
                    ' saving.
                    rKontrahent_KNT.Akronim = JK_NIP_Knt
                    rKontrahent_KNT.NumerNIP.NIPKraj = JK_NIP_Kraj.Trim
                    rKontrahent_KNT.NumerNIP.NipE = JK_NIP_Knt.Replace(JK_NIP_Kraj, "")
                    rKontrahent_KNT.NipE = JK_NIP_Knt.Replace(JK_NIP_Kraj, "")
                    ' Export = 3 is set only for a prefix that JK_Oddaj_Kraj_UE_Nazwa recognises
                    ' and that is not PL.
                    If JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(JK_NIP_Kraj) <> "" And Not JK_NIP_Kraj = "PL" Then
                        rKontrahent_KNT.Export = 3
                    End If
                    rKontrahent_KNT.Finalny = 0
                Else
                    ' Now.Ticks gives a numeric acronym that changes on every call, so contractors
                    ' without a NIP do not share a code.
                    rKontrahent_KNT.Akronim = Now.Ticks.ToString
                    rKontrahent_KNT.Finalny = 1
                End If
                With rKontrahent_KNT
                    ' The name is cut into three 50-character parts, and text past 150 characters
                    ' is dropped. For example, a 120-character name gives parts of 50, 50 and 20
                    ' characters; a part whose start lies past the end comes out empty.
                    .Nazwa1 = Mid((pom_tab_TraNag_row.Item(3) & "").ToString, 1, 50)
                    .Nazwa2 = Mid((pom_tab_TraNag_row.Item(3) & "").ToString, 51, 50)
                    .Nazwa3 = Mid((pom_tab_TraNag_row.Item(3) & "").ToString, 101, 50)
                    .Adres.Ulica = (pom_tab_TraNag_row.Item(4) & "").ToString & ""
                    .Adres.NrDomu = (pom_tab_TraNag_row.Item(5) & "").ToString & ""
                    .Adres.NrLokalu = (pom_tab_TraNag_row.Item(6) & "").ToString & ""
                    .Adres.KodPocztowyZKreska = (pom_tab_TraNag_row.Item(7) & "").ToString
                    .Adres.Miasto = (pom_tab_TraNag_row.Item(8) & "").ToString
                    .Adres.Kraj = (pom_tab_TraNag_row.Item(9) & "").ToString
                End With
                sesja_KNT.Save()
                Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row.Item(3) & "").ToString, False, "", False, False)
                ' Reloads the saved contractor by acronym, so the caller gets the stored record
                ' rather than the object added to the collection.
                rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci", Type.Missing).Item("Knt_Kod='" & rKontrahent_KNT.Akronim & "'")
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row.Item(3) & "").ToString & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
            End Try
        End If
        Return rKontrahent_KNT
    End Function
    ''' <summary>
    ''' Loads the !NIEOKREŚLONY! contractor in a fresh session and overwrites its NIP, name and
    ''' address in memory with the row's values; nothing is saved here. The incoming rKontrahent_KNT
    ''' value is ignored and replaced.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(rKontrahent_KNT As CDNHeal.Kontrahent, pom_tab_TraNag_row As DataRow) As CDNHeal.Kontrahent
        sesja_KNT = JK_OPT_Login.CreateSession
        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci", Type.Missing).Item("Knt_Kod='!NIEOKREŚLONY!'")
        rKontrahent_KNT.NipE = pom_tab_TraNag_row.Item(10).ToString.Replace(" ", "").Replace("-", "").Trim
        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row.Item(3) & "").ToString, 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row.Item(3) & "").ToString, 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row.Item(3) & "").ToString, 101, 50)
        rKontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row.Item(4) & "").ToString & ""
        rKontrahent_KNT.Adres.NrDomu = (pom_tab_TraNag_row.Item(5) & "").ToString & ""
        rKontrahent_KNT.Adres.NrLokalu = (pom_tab_TraNag_row.Item(6) & "").ToString & ""
        rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row.Item(7) & "").ToString
        rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row.Item(8) & "").ToString
        rKontrahent_KNT.Adres.Kraj = (pom_tab_TraNag_row.Item(9) & "").ToString
        Return rKontrahent_KNT
    End Function
    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_CSV()
    End Sub
    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        ' Brackets the save with JK_Powiedz(True) and JK_Powiedz(False).
        JK_Powiedz(True)
        Zapisz_Do_Optimy()
        JK_Powiedz(False)
    End Sub
    '#############################################################################################
    Private Sub Zapisz_Do_Optimy()
        ' Logs in with the "KB;KP" modules to the database chosen in ComboBox_Bazy_Wielofirmowosc.
        ' After a successful import the save button is disabled, so the same table cannot be sent
        ' twice without reading the file again.
        If JK_CDN_Logowanie_OPT("KB;KP", ComboBox_Bazy_Wielofirmowosc, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False) = True Then
            Dodaj_Vat()
            Button_Zapisz.Enabled = False
        End If
        ' Runs whether or not the login succeeded.
        JK_Progres_Ukryj(JK_Progres)
    End Sub

    Private Sub Wczytaj_CSV()
        '##########################################
        _DataTable = New DataTable
        ' Saving stays disabled until a file has been read without error.
        Button_Zapisz.Enabled = False
        OpenFileDialog1.Filter = "Plik CSV|*.csv"
        ' The name is reset to a known pattern. If it is still "*.csv" after the dialog closes, no
        ' file was chosen and the method exits.
        OpenFileDialog1.FileName = "*.csv"
        OpenFileDialog1.ShowDialog()
        Me.Refresh()
        If OpenFileDialog1.FileName = "*.csv" Then Exit Sub

        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
        Try
            Dim connectionString As String
            ' The text driver takes its column layout from a schema.ini next to the CSV file.
            ' Writing it forces every column to Text of width 100, so no value is retyped or cut
            ' by type guessing.
            Using F As New IO.FileStream(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "schema.ini", IO.FileMode.Create, IO.FileAccess.Write)
                Using SW As IO.StreamWriter = New IO.StreamWriter(F)
                    SW.WriteLine("[" & OpenFileDialog1.SafeFileName & "]")
                    SW.WriteLine("Format=CSVDelimited")
                    SW.WriteLine("DecimalSymbol=.")
                    SW.WriteLine("DateTimeFormat=yyyy-MMM-dd")
                    For i As Integer = 0 To 50
                        SW.WriteLine("Col" & i & "=F" & i & " Text Width 100")
                    Next
                    SW.Close()
                    SW.Dispose()
                End Using
                F.Close()
                F.Dispose()
            End Using

            ' Data Source is the folder, not the file. HDR=No treats the first line as data,
            ' IMEX=1 selects import mode, and CharacterSet=65001 reads the file as UTF-8.
            connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & ";Extended Properties=" + Chr(34) + "Text;HDR=No;IMEX=1;CharacterSet=65001" + Chr(34)
            Dim pom_select_pe As String
            ' In demo mode, TOP 10 limits the read to ten rows, matching the limit in Dodaj_Vat.
            pom_select_pe = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & OpenFileDialog1.SafeFileName & "]   "
            Dim myConnection As New System.Data.OleDb.OleDbConnection(connectionString)
            Try
                myConnection.Open()
                Dim myCommand As New System.Data.OleDb.OleDbCommand(pom_select_pe, myConnection)
                Dim myDataAdapter As New System.Data.OleDb.OleDbDataAdapter(myCommand)
                myDataAdapter.Fill(_DataTable)
                myDataAdapter.Dispose()
                myCommand.Dispose()
            Finally
                myConnection.Close()
                myConnection.Dispose()
                Try
                    ' schema.ini is removed even if the read failed. A failed delete is swallowed
                    ' so it cannot hide the result of the read.
                    System.IO.File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "schema.ini")
                Catch ex As Exception
                    oo()
                End Try
            End Try
            ' Rows are reordered by column F2 as text. Dodaj_Vat groups only adjacent rows that
            ' share item 1, so this order decides how rows are split into documents.
            ' CopyToDataTable throws on an empty result, which lands in the catch below.
            _DataTable = _DataTable.Select("1=1", "F2 ASC").CopyToDataTable
            Button_Zapisz.Enabled = True
        Catch ex As Exception
            JK_Progres_Ukryj(JK_Progres)
            ' Shows the exception text in an error dialog. The save button stays disabled.
            JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo.Blad, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona.Blad, "Błąd", ex.Message, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.OK, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
        End Try
        JK_Progres_Ukryj(JK_Progres)
    End Sub
    '##################################################################################
    Sub Dodaj_Vat()
        Dim jK_Rejestry_Sprzedazy As CDNRVAT.VATClass

        If _DataTable.Rows.Count > 0 Then
            dodajopis("Liczba dokumentów do przeniesienia: " & _DataTable.Rows.Count & IIf(_Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""))
            Dim pom_nr_wiersza As Integer = 0
            Dim pom_Dokument_nr As String = ""
            For Each podRow As System.Data.DataRow In _DataTable.Rows
                pom_nr_wiersza += 1
                ' In demo mode at most ten rows are processed, whatever the table holds.
                If _Czy_Wersja_Demo And pom_nr_wiersza > 10 Then Exit For
                If IsDBNull(podRow.Item(0)) Then
                Else
                    dodajopis("(" & pom_nr_wiersza & " z " & _DataTable.Rows.Count & ") Generuję zapisy vat dla kontrahenta: " & podRow.Item(3))
                    TSL_Status.Text = "(" & pom_nr_wiersza & " z " & _DataTable.Rows.Count & ") Generuję zapisy vat dla kontrahenta: " & vbCrLf & podRow.Item(3)
                    My.Application.DoEvents()
                    Try
                        ' A change of document number closes the previous entry and starts a new
                        ' one. The first row always starts one, because pom_Dokument_nr begins
                        ' empty.
                        If pom_Dokument_nr.Trim <> (podRow.Item(1) & "").trim Then 'nowy dokument
                            If pom_Dokument_nr.Trim <> "" Then 'zapisz VAT
                                Try
                                    ' An empty result from SprawdzDuplikatVATEx means no duplicate
                                    ' was found. Only then is the session saved; otherwise the
                                    ' entry is dropped and the clashing documents are logged.
                                    Dim pom_duplikat_VAT_Algorytm_Wyniki = jK_Rejestry_Sprzedazy.SprawdzDuplikatVATEx(0)
                                    If pom_duplikat_VAT_Algorytm_Wyniki = "" Then
                                        JK_OPT_Sesja.Save() 'zapisz VAT
                                        JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()
                                        oo()
                                    Else
                                        dodajopis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & pom_duplikat_VAT_Algorytm_Wyniki)
                                    End If
                                Catch ex As Exception
                                    oo()
                                    dodajopis("#CBłąd generowania zapisu VAT! - błąd kontroli duplikacji")
                                End Try
                            End If
                            ' Each document gets its own session, so saving one entry does not
                            ' carry unsaved objects from another.
                            JK_OPT_Sesja = JK_OPT_Login.CreateSession
                            jK_Rejestry_Sprzedazy = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                            jK_Rejestry_Sprzedazy.Dokument = (podRow.Item(1) & "").Trim
                            pom_Dokument_nr = jK_Rejestry_Sprzedazy.Dokument.Trim
                            jK_Rejestry_Sprzedazy.Typ = 2
                            jK_Rejestry_Sprzedazy.Rejestr = "SPRZEDAŻ"
                            Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & jK_Rejestry_Sprzedazy.Rejestr, False, "", False, False)
                            Dim pom_date As String = podRow.Item(0) & ""
                            ' Reorders a date such as "03/15/24" (month, day, two-digit year) into
                            ' "2024-03-15". The year is always put in the 2000s.
                            pom_date = "20" & Mid(pom_date, 7, 2) & "-" & Mid(pom_date, 1, 2) & "-" & Mid(pom_date, 4, 2)
                            jK_Rejestry_Sprzedazy.DataWys = pom_date
                            jK_Rejestry_Sprzedazy.DataZap = pom_date
                            jK_Rejestry_Sprzedazy.DataOpe = pom_date

                            ' Every entry is linked to the contractor with ID 1. The buyer's own
                            ' name and address are then written onto the entry itself.
                            Dim pom_kontrahent As CDNHeal.Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_KntID = 1 ")
                            jK_Rejestry_Sprzedazy.Podmiot = pom_kontrahent
                            jK_Rejestry_Sprzedazy.Nazwa1 = Mid((podRow.Item(3) & "").ToString, 1, 50)
                            jK_Rejestry_Sprzedazy.Nazwa2 = Mid((podRow.Item(3) & "").ToString, 51, 50)
                            jK_Rejestry_Sprzedazy.Nazwa3 = Mid((podRow.Item(3) & "").ToString, 101, 50)
                            jK_Rejestry_Sprzedazy.PodAdres.Ulica = (podRow.Item(9) & "").ToString & " " & (podRow.Item(10) & "").ToString & ""
                            jK_Rejestry_Sprzedazy.PodAdres.KodPocztowyZKreska = (podRow.Item(13) & "").ToString
                            jK_Rejestry_Sprzedazy.PodAdres.Miasto = (podRow.Item(11) & "").ToString
                            jK_Rejestry_Sprzedazy.PodAdres.Kraj = (podRow.Item(14) & "").ToString
                            jK_Rejestry_Sprzedazy.KntNumerNIP.NIPKraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(jK_Rejestry_Sprzedazy.PodAdres.Kraj)
                            ' Currency is fixed to EUR for the document, for VAT and, under OSS,
                            ' for the OSS amounts.
                            Dim pom_waluta As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='EUR'")
                            jK_Rejestry_Sprzedazy.Waluta = pom_waluta
                            jK_Rejestry_Sprzedazy.WalutaDoVAT = pom_waluta
                            Dim rCDN_ISO_Kraj = ""
                            ' An empty country or "POLSKA" leaves the entry as domestic.
                            If jK_Rejestry_Sprzedazy.PodAdres.Kraj = "" Then
                                oo()
                            ElseIf jK_Rejestry_Sprzedazy.PodAdres.Kraj.ToUpper = "POLSKA" Then
                                oo()
                            Else
                                'ustawiam OSS
                                jK_Rejestry_Sprzedazy.WalutaOSS = pom_waluta
                                ' Foreign countries are marked Export = 6 at first. If the country
                                ' name maps to an ISO code, this is raised to 10 with the OSS
                                ' country code set and OSS totals recalculated. An unmapped
                                ' country stays at 6.
                                jK_Rejestry_Sprzedazy.Export = 6
                                rCDN_ISO_Kraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(jK_Rejestry_Sprzedazy.PodAdres.Kraj)  'kraj bez NIP
                                If rCDN_ISO_Kraj.Trim <> "" Then
                                    jK_Rejestry_Sprzedazy.KntNumerNIP.NIPKraj = rCDN_ISO_Kraj
                                    jK_Rejestry_Sprzedazy.KodKrajuOSS = rCDN_ISO_Kraj
                                    jK_Rejestry_Sprzedazy.Export = 10
                                    jK_Rejestry_Sprzedazy.PrzeliczAgregatyOSS()
                                End If
                            End If
                            oo()
                            jK_Rejestry_Sprzedazy.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                            '############# NAGLOWEK DOKUMENTU ###############################################################
                            jK_Rejestry_Sprzedazy.Korekta = IIf(podRow.Item(26).ToString.Replace(".", ",") < 0, 1, 0)
                            If jK_Rejestry_Sprzedazy.Korekta = 1 Then

                            End If
                        End If
                        Dim VATElement_M As CDNRVAT.VATElement
                        '###################################################################################################################################
                        VATElement_M = jK_Rejestry_Sprzedazy.Elementy.AddNew
                        Dim pom_Netto As Double, pom_Vat_Proc As Double
                        ' Net is built as item 21 + item 16 − item 19, and gross is item 23. Dots
                        ' become commas so the conversion accepts them as decimals.
                        pom_Netto = CDbl(podRow.Item(21).ToString.Replace(".", ",")) + CDbl(podRow.Item(16).ToString.Replace(".", ",")) - CDbl(podRow.Item(19).ToString.Replace(".", ","))
                        Dim pom_Brutto As Double = podRow.Item(23).ToString.Replace(".", ",")
                        Dim pom_kwota_vat As Double = Math.Round(pom_Brutto - pom_Netto, 2, MidpointRounding.AwayFromZero)
                        ' The rate is derived from the amounts. For example, net 100 and gross 123
                        ' give VAT 23.00 and a rate of 23.00.
                        pom_Vat_Proc = Math.Round((pom_Brutto - pom_Netto) * 100 / pom_Netto, 2, MidpointRounding.AwayFromZero)
                        ' For an unmapped foreign country (Export = 6), the whole gross amount is
                        ' booked as net with no VAT.
                        If jK_Rejestry_Sprzedazy.Export = 6 Then
                            pom_Vat_Proc = 0
                            pom_Netto = pom_Brutto
                            pom_kwota_vat = 0
                        Else
                            oo()
                        End If
                        ' Item 12 gives the rate type with "%" removed. ZW maps to Flaga 1 and NP
                        ' to Flaga 4, both at rate 0. Any other value sets Flaga 2 with the
                        ' computed rate, except under OSS (Export = 10), where flag and rate are
                        ' left as they are.
                        Select Case podRow.Item(12).ToString.ToUpper.Replace("%", "")
                            Case "ZW.", "ZW" '0%
                                VATElement_M.Flaga = 1
                                VATElement_M.Stawka = 0
                            Case "NP.", "NP"
                                VATElement_M.Flaga = 4
                                VATElement_M.Stawka = 0
                            Case Else
                                If jK_Rejestry_Sprzedazy.Export = 10 Then
                                Else
                                    VATElement_M.Flaga = 2
                                    VATElement_M.Stawka = pom_Vat_Proc
                                End If
                        End Select
                        ' OSS elements get only the gross amount. Other elements get net and VAT
                        ' explicitly.
                        If jK_Rejestry_Sprzedazy.Export = 10 Then
                            VATElement_M.Brutto = pom_Brutto
                        Else
                            VATElement_M.Netto = pom_Netto
                            VATElement_M.VAT = pom_kwota_vat
                        End If

                        oo()
                    Catch ex As Exception
                        ' Includes the inner exception message when there is one, since COM errors
                        ' often carry the useful detail there.
                        If IsNothing(ex.InnerException) = False Then
                            dodajopis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)
                        Else
                            dodajopis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)
                        End If
                    End Try
                End If
            Next

            ' The loop saves only when a new document starts, so the last open entry is checked
            ' and saved here.
            If pom_Dokument_nr.Trim <> "" Then 'zapisz VAT
                Try
                    Dim pom_duplikat_VAT_Algorytm_Wyniki = jK_Rejestry_Sprzedazy.SprawdzDuplikatVATEx(0)
                    If pom_duplikat_VAT_Algorytm_Wyniki = "" Then
                        JK_OPT_Sesja.Save() 'zapisz VAT
                        JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()
                    Else
                        dodajopis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & pom_duplikat_VAT_Algorytm_Wyniki)
                    End If
                Catch ex As Exception
                    dodajopis("#CBłąd generowania zapisu VAT! - błąd kontroli duplikacji")
                End Try
            End If
            ' Logs out once every row has been processed.
            JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()
            TSL_Status.Text = "Koniec importu."

        End If
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub


    ''' <summary>
    ''' Sends a message to the status log in full, and shows it on the status label with any leading
    ''' "#C" or "#P" marker removed.
    ''' </summary>
    Sub dodajopis(ByVal opis As String)
        Form_Status_Dodaj_Opis(opis, False, "", False, False)
        If Mid(opis, 1, 2) = "#C" Or Mid(opis, 1, 2) = "#P" Then opis = Mid(opis, 3)
        TSL_Status.Text = opis
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Disables saving, so the table has to be read again before the next save.
        Button_Zapisz.Enabled = False
    End Sub
End Class
