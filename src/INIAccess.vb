Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Wraps the Win32 profile-string functions. The Unicode declarations pass strings without
''' conversion.
''' </summary>
Public Class INIAccess
    ' Der Zugriff auf private oder public Applikationsdaten erfolgt über Initialisierungsdateien (*.ini).
    ' Initialisierungsdateien bestehen aus einer Abfolge von Sektionen, die in eckige Klammern eingeschlossen sind.
    ' Die Namen in den eckigen Klammern identifizieren die Sektionen eindeutig. Einzelne Einträge können innerhalb
    ' der Sektion hinzugefügt, eingelesen, geändert oder gelöscht werden.

    ' Encoding und Decoding von Strings ist nicht notwendig wegen Unicode Applikation.

    ' Die Aufrufparameter von WritePrivateProfileString ermöglichen folgene Möglichkeiten:
    ' - eine Sektion löschen: Sektionsnamen in Klammern übergeben, lpKeyName und lpString = null
    ' - einen Schlüssel löschen: lpKeyname in Klammern übergeben, lpString = null
    ' - einen Schlüssel löschen UND einzelnen Wert den man benutzt ändert: lpKeyname und lpString in Klammern übergeben

    ' Die Aufrufparameter von GetPrivateProfileString ermöglichen auch Aufrufe ohne genaue Parametrierung
    ' - lpApplicationName = null liefert alle Sektionen in lpReturnString
    ' - lpKeyName = null liest alle Schlüsselnamen in einer spezifizierten Sektion und liefert alle namen in lpReturnString

    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" ( _
    ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" ( _
    ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer


    ' "INIRead" liest einen Eintrag aus einer Datei.
    ' INIPath ist der Name der Datei aus der gelesen werden soll
    ' SectionName ist der Name der Sektion enthalten in dieser der gesuchte Eintrag enthalten ist
    ' KeyName ist der Name des Eintrages für den man den Wert haben will
    ' DefaultValue ist der Wert der zurückgegeben wird, wenn kein KeyName zurückgegeben wird.
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        ' The buffer holds 1024 characters, so longer values come back truncated by the API.
        Dim sb As String = Space(1024)
        Dim length As Int32
        Try
            ' If the call throws, length stays 0 and the result is "", not DefaultValue.
            length = GetPrivateProfileString(SectionName, KeyName, DefaultValue, sb, sb.Length, INIPath)
        Catch e As SystemException
            Console.WriteLine(e.Message)
        End Try
        ' A missing key with an empty default also gives length 0. Missing and empty values cannot
        ' be told apart.
        If length > 0 Then
            INIRead = sb.Substring(0, length)
        Else
            INIRead = ""
        End If
    End Function

    ' Funktionsüberladung um Funktion mit nur wenigen Parametern aufrufen zu können
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String) As String
        INIRead = INIRead(INIPath, SectionName, KeyName, "")
    End Function

    ' Funktionsüberladung um Funktion mit nur wenigen Parametern aufrufen zu können
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String) As String
        ' With KeyName Nothing the API returns all key names of the section. The names are
        ' separated by null characters.
        INIRead = INIRead(INIPath, SectionName, Nothing, "")
    End Function

    ' Funktionsüberladung um Funktion mit nur wenigen Parametern aufrufen zu können
    Public Function INIRead(ByVal INIPath As String) As String
        ' With SectionName Nothing all section names are returned, separated by null characters.
        INIRead = INIRead(INIPath, Nothing, Nothing, "")
    End Function

    ' "INIWrite" schreibt einen Eintrag in eine INI Datei
    ' INIPath ist der Name der Datei in die geschrieben werden soll (mit ".ini" Endung)
    ' SectionName ist der Auschnitt dem der entsprechende Eintrag hinzugefügt oder entnommen wird
    ' KeyName TheValue sind das key value paar welches entweder hinzugefügt, verändert oder gelöscht wird
    Public Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal TheValue As String)
        ' The API result is not checked. A failed write, for example to a read-only file, raises
        ' nothing.
        WritePrivateProfileString(SectionName, KeyName, TheValue, INIPath)
    End Sub

    ' Löscht einen bestimmten Eintrag innerhalb einer Sektion
    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String)
        ' A null value deletes only this key.
        WritePrivateProfileString(SectionName, KeyName, Nothing, INIPath)
    End Sub

    ' Löscht eine Sektion in der *.ini Datei
    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String)
        ' A null key deletes the whole section with all its entries.
        WritePrivateProfileString(SectionName, Nothing, Nothing, INIPath)
    End Sub

    ''' <summary>
    ''' Returns False if the file is missing or its attributes cannot be changed. Otherwise it
    ''' returns True, also when no flag was set.
    ''' </summary>
    Public Function RemoveWriteProtection(ByVal sFile As String) As Boolean
        ' das programm sollte schreibschutz aktiv setzen
        ' ein zurücksetzen in die ausgangslage bringt nichts,
        ' da das programm nur zyklisch laufen soll und immer hältst.
        RemoveWriteProtection = True
        If File.Exists(sFile) Then
            With New FileInfo(sFile)
                Try
                    If CBool(.Attributes And FileAttributes.ReadOnly) Then
                        ' Xor clears the flag here only because it was just checked to be set.
                        .Attributes = .Attributes Xor FileAttributes.ReadOnly
                        Protokoll.WriteEntry("Schreibschutz wurde von der Datei: " & sFile & " entfernt.")
                    End If
                Catch
                    Protokoll.WriteEntry("Schreibschutz konnte von der Datei: " & sFile & " nicht entfernt werden.")
                    RemoveWriteProtection = False
                End Try
            End With
        Else
            RemoveWriteProtection = False
        End If
    End Function

End Class
