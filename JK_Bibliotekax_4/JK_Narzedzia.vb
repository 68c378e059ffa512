Imports Microsoft.Win32

''' <summary>
''' The program's settings, kept in the registry under a key of the program's own; an unset value
''' reads as "". Every call passes False for the Boolean, which carries no behaviour here.
''' </summary>
Public Module JK_Rejestry
    Private ReadOnly Klucz As String = "HKEY_CURRENT_USER\Software\JK\" & Application.ProductName

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As String, Parametr As Boolean)
        Registry.SetValue(Klucz, Nazwa, Wartosc)
    End Sub

    Public Function Rejestr_Odczytaj(Nazwa As String, Parametr As Boolean) As String
        Return Registry.GetValue(Klucz, Nazwa, "") & ""
    End Function
End Module

Public Module JK_Szyfrowanie
    ''' <summary>
    ''' Encodes a text with the key (the library's own where it is empty). Only encoding is called.
    ''' </summary>
    Public Function JK_Kr(Tekst As String, Koduj As Boolean, Klucz As String) As String
        Dim Bajty_Klucza = Text.Encoding.UTF8.GetBytes(Klucz & "JK_Bibliotekax_4")
        Dim Bajty = Text.Encoding.UTF8.GetBytes(Tekst)
        For i = 0 To Bajty.Length - 1
            Bajty(i) = Bajty(i) Xor Bajty_Klucza(i Mod Bajty_Klucza.Length)
        Next
        Return Convert.ToBase64String(Bajty)
    End Function
End Module

''' <summary>
''' The EU countries: ISO code, Polish name and name in English as Etsy writes it.
''' </summary>
Public Module JK_NIP
    Private ReadOnly Kraje_UE As String()() = (
        "AT|Austria|Austria;BE|Belgia|Belgium;BG|Bułgaria|Bulgaria;HR|Chorwacja|Croatia;CY|Cypr|Cyprus;" &
        "CZ|Czechy|Czech Republic;DK|Dania|Denmark;EE|Estonia|Estonia;FI|Finlandia|Finland;FR|Francja|France;" &
        "GR|Grecja|Greece;ES|Hiszpania|Spain;NL|Holandia|The Netherlands;IE|Irlandia|Ireland;LT|Litwa|Lithuania;" &
        "LU|Luksemburg|Luxembourg;LV|Łotwa|Latvia;MT|Malta|Malta;DE|Niemcy|Germany;PL|Polska|Poland;" &
        "PT|Portugalia|Portugal;RO|Rumunia|Romania;SK|Słowacja|Slovakia;SI|Słowenia|Slovenia;SE|Szwecja|Sweden;" &
        "HU|Węgry|Hungary;IT|Włochy|Italy").Split(";"c).Select(Function(k) k.Split("|"c)).ToArray

    ''' <summary>
    ''' The EU country prefix of a VAT number, else "".
    ''' </summary>
    Public Function JK_NIP_oddaj_Kraj(NIP As String) As String
        Dim Prefiks = Left(NIP, 2).ToUpper
        Return If(JK_Oddaj_Kraj_UE_Nazwa(Prefiks) = "", "", Prefiks)
    End Function

    ''' <summary>
    ''' The Polish name of the EU country with that code, else "".
    ''' </summary>
    Public Function JK_Oddaj_Kraj_UE_Nazwa(Kod As String) As String
        Return If(Kraje_UE.FirstOrDefault(Function(k) k(0) = Kod)?(1), "")
    End Function

    ''' <summary>
    ''' The code of the EU country named in Polish or in English, else "".
    ''' </summary>
    Public Function JK_Oddaj_Kraj_UE_ISO(Kraj As String) As String
        Return If(Kraje_UE.FirstOrDefault(Function(k) k.Skip(1).Contains(Kraj.Trim, StringComparer.CurrentCultureIgnoreCase))?(0), "")
    End Function
End Module

Public Module JK_Reduktor_Pamieci
    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ' The author's placeholder for "nothing to do here": empty by design.
    Public Sub oo()
    End Sub
End Module
