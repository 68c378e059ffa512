' STAND-IN for the Optima ERP host's COM API (CDNBase, CDNHeal, CDNRVAT), which can't be had here.
' Its data lives in the folder that the environment variable OPTIMA_DANE names; each subfolder is a
' company. A session's Save appends what was added in it to the company's Kontrahenci.txt and
' RejestryVat.txt, a line a record of tab-separated name=value pairs. Only what the program calls.
Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace CDNBase
    ''' <summary>
    ''' Simulates the Optima objects the program uses. ApplicationClass lists the company folders
    ''' and logs into one, and the Login opens an AdoSession on that folder. Each CreateObject call
    ''' builds a new Kolekcja from the folder's file plus its fixed seed objects, so a collection
    ''' sees only what was stored before it was made. AddNew queues an object in the session's
    ''' Dodane until Save. Save writes nothing if any queued VAT record lacks DataWys, gives each
    ''' new contractor the stored line count plus 2 as its ID (the seed takes 1), and then empties
    ''' the queue.
    ''' </summary>
    Public Class ApplicationClass
        Private ReadOnly Katalog As String = Environment.GetEnvironmentVariable("OPTIMA_DANE")

        Public Sub New()
            If Katalog = "" OrElse Not Directory.Exists(Katalog) Then Throw New COMException("Optima nie jest zainstalowana: brak folderu danych (OPTIMA_DANE).")
        End Sub

        Public Function Firmy() As String()
            Return Directory.GetDirectories(Katalog).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray
        End Function

        Public Function Login(Firma As String) As Login
            If Not Firmy.Contains(Firma) Then Throw New COMException("nie ma firmy " & Firma & ".")
            Return New Login With {.Folder = Path.Combine(Katalog, Firma)}
        End Function
    End Class

    Public Class Login
        Friend Folder As String

        Public Function CreateSession() As AdoSession
            Return New AdoSession With {.Folder = Folder}
        End Function
    End Class

    Public Class AdoSession
        Friend Folder As String
        Friend ReadOnly Dodane As New List(Of Object)

        Public Function CreateObject(Nazwa As String, Optional Parametr As Object = Nothing) As Object
            Select Case Nazwa
                Case "CDN.Kontrahenci"
                    Return New Kolekcja(Me, "Kontrahenci", GetType(CDNHeal.KontrahentClass), New CDNHeal.KontrahentClass With {.ID = 1, .Akronim = "!NIEOKREŚLONY!", .Nazwa1 = "!NIEOKREŚLONY!"})
                Case "CDN.RejestryVat"
                    Return New Kolekcja(Me, "RejestryVat", GetType(CDNRVAT.VATClass))
                Case "CDN.Waluty"
                    Return New Kolekcja(Nothing, "", Nothing, New CDNHeal.Waluta With {.Symbol = "PLN"}, New CDNHeal.Waluta With {.Symbol = "EUR"})
                Case "CDN.FormyPlatnosci"
                    Return New Kolekcja(Nothing, "", Nothing, New CDNHeal.FormaPlatnosci With {.Nazwa = "przelew"})
            End Select
            Throw New COMException("Nieznany obiekt: " & Nazwa)
        End Function

        ''' <summary>
        ''' Stores what was added in this session; a VAT record with no issue date is refused.
        ''' </summary>
        Public Sub Save()
            If Dodane.OfType(Of CDNRVAT.VATClass).Any(Function(v) v.DataWys = Nothing) Then Throw New COMException("Zapis VAT nie ma daty wystawienia.")
            For Each Obiekt In Dodane
                Dim Plik = Path.Combine(Folder, If(TypeOf Obiekt Is CDNHeal.Kontrahent, "Kontrahenci", "RejestryVat") & ".txt")
                If TypeOf Obiekt Is CDNHeal.Kontrahent Then Obiekt.ID = If(File.Exists(Plik), File.ReadAllLines(Plik).Length, 0) + 2
                File.AppendAllText(Plik, String.Join(vbTab, Zapis(Obiekt, "")) & vbLf)
            Next
            Dodane.Clear()
        End Sub

        Private Shared Function Zapis(Obiekt As Object, Prefiks As String) As IEnumerable(Of String)
            Dim Pary As New List(Of String)
            For Each Wlasciwosc In Obiekt.GetType.GetProperties
                Dim Wartosc = Wlasciwosc.GetValue(Obiekt)
                If Wartosc Is Nothing Then Continue For
                If TypeOf Wartosc Is Kolekcja Then
                    Dim Elementy = CType(Wartosc, Kolekcja).Obiekty
                    For i = 0 To Elementy.Count - 1
                        Pary.AddRange(Zapis(Elementy(i), Prefiks & Wlasciwosc.Name & "[" & i + 1 & "]."))
                    Next
                ElseIf Type.GetTypeCode(Wartosc.GetType) <> TypeCode.Object Then
                    Pary.Add(Prefiks & Wlasciwosc.Name & "=" & Convert.ToString(If(TypeOf Wartosc Is Date, Format(Wartosc, "yyyy-MM-dd"), Wartosc), CultureInfo.InvariantCulture).Replace(vbTab, " ").Replace(vbLf, " ").Replace(vbCr, ""))
                Else
                    Pary.AddRange(Zapis(Wartosc, Prefiks & Wlasciwosc.Name & "."))
                End If
            Next
            Return Pary
        End Function

        ''' <summary>
        ''' A stored line back as an object: the values of its own and its nested objects' properties.
        ''' </summary>
        Friend Shared Function Odczyt(Typ As Type, Linia As String) As Object
            Dim Obiekt = Activator.CreateInstance(Typ)
            For Each Para In Linia.Split(CChar(vbTab))
                Dim Cel = Obiekt, Nazwy = Para.Split("="c)(0).Split("."c)
                For Each Nazwa In Nazwy.Take(Nazwy.Length - 1)
                    If Cel IsNot Nothing Then Cel = Cel.GetType.GetProperty(Nazwa)?.GetValue(Cel)
                Next
                Dim Wlasciwosc = Cel?.GetType.GetProperty(Nazwy.Last)
                If Wlasciwosc IsNot Nothing AndAlso Wlasciwosc.CanWrite Then Wlasciwosc.SetValue(Cel, Convert.ChangeType(Para.Substring(Para.IndexOf("="c) + 1), Wlasciwosc.PropertyType, CultureInfo.InvariantCulture))
            Next
            Return Obiekt
        End Function
    End Class

    ''' <summary>
    ''' A collection of the company's objects: what it holds from the start and what is stored.
    ''' </summary>
    Public Class Kolekcja
        Private Shared ReadOnly Kolumny As New Dictionary(Of String, String) From {{"Knt_KntID", "ID"}, {"Knt_Kod", "Akronim"}, {"WNa_Symbol", "Symbol"}, {"FPl_Nazwa", "Nazwa"}}
        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Typ As Type
        Friend ReadOnly Obiekty As New List(Of Object)

        Friend Sub New(Sesja As AdoSession, Nazwa As String, Typ As Type, ParamArray Poczatkowe As Object())
            Me.Sesja = Sesja
            Me.Typ = Typ
            Obiekty.AddRange(Poczatkowe)
            Dim Plik = If(Sesja Is Nothing, "", Path.Combine(Sesja.Folder, Nazwa & ".txt"))
            If File.Exists(Plik) Then Obiekty.AddRange(File.ReadAllLines(Plik).Select(Function(l) AdoSession.Odczyt(Typ, l)))
        End Sub

        Public Function AddNew() As Object
            Dim Obiekt = Activator.CreateInstance(Typ)
            If TypeOf Obiekt Is CDNRVAT.VATClass Then CType(Obiekt, CDNRVAT.VATClass).Sesja = Sesja
            Obiekty.Add(Obiekt)
            Sesja?.Dodane.Add(Obiekt)
            Return Obiekt
        End Function

        ''' <summary>
        ''' The object that matches a filter such as "Knt_Kod='X'"; where none does, it throws.
        ''' </summary>
        Public Function Item(Filtr As String) As Object
            Dim Czesci = Filtr.Split({"="c}, 2)
            Dim Wartosc = Czesci(1).Trim.Trim("'"c)
            For Each Obiekt In Obiekty
                If CStr(CallByName(Obiekt, Kolumny(Czesci(0).Trim), CallType.Get)) = Wartosc Then Return Obiekt
            Next
            Throw New COMException("Nie znaleziono: " & Filtr)
        End Function
    End Class
End Namespace

Namespace CDNHeal
    Public Class Adres
        Public Property Ulica As String
        Public Property NrDomu As String
        Public Property NrLokalu As String
        Public Property KodPocztowyZKreska As String
        Public Property Miasto As String
        Public Property Kraj As String
    End Class

    Public Class NumerNIP
        Public Property NIPKraj As String
        Public Property NipE As String

        ''' <summary>
        ''' 1 for a valid number, else 0: a Polish one (country PL or none) by its checksum, another
        ''' country's when it is letters and digits only.
        ''' </summary>
        Public Function SprawdzNIP(Kraj As String, Numer As String) As Integer
            If Kraj <> "" AndAlso Kraj <> "PL" Then Return If(Numer <> "" AndAlso Numer.All(AddressOf Char.IsLetterOrDigit), 1, 0)
            If Not Numer Like "##########" Then Return 0
            Dim Wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}, Suma = 0
            For i = 0 To 8
                Suma += Wagi(i) * Val(Numer(i))
            Next
            Return If(Suma Mod 11 = Val(Numer(9)), 1, 0)
        End Function
    End Class

    Public Class Kontrahent
        Public Property ID As Integer
        Public Property Akronim As String
        Public Property Nazwa1 As String
        Public Property Nazwa2 As String
        Public Property Nazwa3 As String
        Public Property NipE As String
        Public Property Export As Integer
        Public Property Finalny As Integer
        Public ReadOnly Property NumerNIP As New NumerNIP
        Public ReadOnly Property Adres As New Adres
    End Class

    Public Class KontrahentClass
        Inherits Kontrahent
    End Class

    Public Class Waluta
        Public Property Symbol As String
    End Class

    Public Class FormaPlatnosci
        Public Property Nazwa As String
    End Class
End Namespace

Namespace CDNRVAT
    Public Class VATClass
        Friend Sesja As CDNBase.AdoSession
        Public Property Rejestr As String
        Public Property Typ As Integer
        Public Property Dokument As String
        Public Property Korekta As Integer
        Public Property DataWys As Date
        Public Property DataZap As Date
        Public Property DataOpe As Date
        Public Property Podmiot As CDNHeal.Kontrahent
        Public Property Nazwa1 As String
        Public Property Nazwa2 As String
        Public Property Nazwa3 As String
        Public ReadOnly Property PodAdres As New CDNHeal.Adres
        Public ReadOnly Property KntNumerNIP As New CDNHeal.NumerNIP
        Public Property Export As Integer
        Public Property KodKrajuOSS As String
        Public Property Waluta As CDNHeal.Waluta
        Public Property WalutaDoVAT As CDNHeal.Waluta
        Public Property WalutaOSS As CDNHeal.Waluta
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public ReadOnly Property Elementy As New CDNBase.Kolekcja(Nothing, "", GetType(VATElement))

        ' The stand-in keeps no OSS aggregates: a record's amounts are its elements'.
        Public Sub PrzeliczAgregatyOSS()
        End Sub

        ''' <summary>
        ''' The document numbers of stored records of the same register with the same document
        ''' number, "" where there are none.
        ''' </summary>
        Public Function SprawdzDuplikatVATEx(Tryb As Integer) As String
            Dim Zapisane = CType(Sesja.CreateObject("CDN.RejestryVat"), CDNBase.Kolekcja).Obiekty.OfType(Of VATClass)
            Return String.Join(", ", Zapisane.Where(Function(v) v.Rejestr = Rejestr AndAlso v.Dokument = Dokument).Select(Function(v) v.Dokument))
        End Function
    End Class

    Public Class VATElement
        Public Property Flaga As Integer
        Public Property Stawka As Double
        Public Property Netto As Double
        Public Property VAT As Double
        Public Property Brutto As Double
    End Class
End Namespace
