' STAND-IN for the OLE DB text driver (Microsoft.ACE.OLEDB.12.0): Mono's System.Data.OleDb is not
' implemented and the ACE provider is a Windows DLL. Compiled into the program, these types take the
' place of System.Data's. They read a CSV file as the text driver does: SELECT [TOP n] * FROM [file]
' in the folder named by Data Source, column names from schema.ini (ColN=Name, N from 1, else FN),
' every value as text and an empty field as DBNull; HDR=No, so the first line is data.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Folder As String
        Friend ReadOnly Kodowanie As Text.Encoding = Text.Encoding.Default

        Public Sub New(ConnectionString As String)
            Dim Parametry As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Folder = Parametry("Data Source")
            Dim Strona = Regex.Match(Parametry("Extended Properties") & "", "CharacterSet=(\d+)", RegexOptions.IgnoreCase)
            If Strona.Success Then Kodowanie = Text.Encoding.GetEncoding(CInt(Strona.Groups(1).Value))
        End Sub

        Public Sub Open()
            If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException("Nie ma folderu: " & Folder)
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Friend ReadOnly Polecenie As String
        Friend ReadOnly Polaczenie As OleDbConnection

        Public Sub New(Polecenie As String, Polaczenie As OleDbConnection)
            Me.Polecenie = Polecenie
            Me.Polaczenie = Polaczenie
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly Komenda As OleDbCommand

        Public Sub New(Komenda As OleDbCommand)
            Me.Komenda = Komenda
        End Sub

        Public Function Fill(Tabela As DataTable) As Integer
            Dim Zapytanie = Regex.Match(Komenda.Polecenie, "^\s*SELECT\s+(?:TOP\s+(\d+)\s+)?\*\s+FROM\s+\[([^\]]+)\]\s*$", RegexOptions.IgnoreCase)
            If Not Zapytanie.Success Then Throw New InvalidOperationException("Nieobsługiwane zapytanie: " & Komenda.Polecenie)
            Dim Plik = Zapytanie.Groups(2).Value
            Dim Limit = If(Zapytanie.Groups(1).Success, CInt(Zapytanie.Groups(1).Value), Integer.MaxValue)
            Dim Folder = Komenda.Polaczenie.Folder
            ' The column names of the file's section of schema.ini.
            Dim Nazwy As New Dictionary(Of Integer, String)
            Dim Sekcja = "", Schemat = Path.Combine(Folder, "schema.ini")
            If File.Exists(Schemat) Then
                For Each Linia In File.ReadAllLines(Schemat)
                    If Linia.StartsWith("[") Then Sekcja = Linia.Trim("["c, "]"c, " "c)
                    Dim Kolumna = Regex.Match(Linia, "^Col(\d+)=(\S+)", RegexOptions.IgnoreCase)
                    If Kolumna.Success AndAlso String.Equals(Sekcja, Plik, StringComparison.OrdinalIgnoreCase) Then Nazwy(CInt(Kolumna.Groups(1).Value)) = Kolumna.Groups(2).Value
                Next
            End If
            Dim Wiersze = 0
            Using Parser As New TextFieldParser(Path.Combine(Folder, Plik), Komenda.Polaczenie.Kodowanie) With {.HasFieldsEnclosedInQuotes = True}
                Parser.SetDelimiters(",")
                While Wiersze < Limit AndAlso Not Parser.EndOfData
                    Dim Pola = Parser.ReadFields()
                    For i = Tabela.Columns.Count + 1 To Pola.Length
                        Tabela.Columns.Add(If(Nazwy.ContainsKey(i), Nazwy(i), "F" & i), GetType(String))
                    Next
                    Tabela.Rows.Add(Pola.Select(Function(Pole) If(Pole = "", DBNull.Value, CObj(Pole))).ToArray)
                    Wiersze += 1
                End While
            End Using
            Return Wiersze
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
