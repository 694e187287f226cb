' Shared helper routines for a Windows Forms program: text, number and time conversion, file,
' drive and process handling, network time and SMTP mail, tree view and DataGridView helpers, CSV
' export, image resizing, and a date-picker column for grids. Public module fields carry state
' across calls. Protokoll is the log sink that many routines write to, and Meldung holds the last
' message text. The decimal separator pair must be filled by Dezimaltrennerzeichen_Pruefen before
' the Dezimaltrennerzeichen_setzen functions run. FindNode reports through Knotengefunden and
' AktuellerTreeNode, while Treeview_AddNode, Treeview_GetNode and Treeview_RemoveNode share
' TreeView_keys. CalendarColumn, CalendarCell and CalendarEditingControl form a chain: the
' column's template cell hands editing to the picker, which reports changes back to the grid.
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.IO.Directory
Imports System.Globalization
Imports System.Text
Imports System.Text.Encoding
Imports System.Math
Imports System.Security.Cryptography

Module mdlAllgemein

    Public Protokollfunktion As Boolean = False
    Public Protokoll_Protokollierstufe As Integer = 0
    Public Protokoll_LetzterEintrag As String = ""
    ''' <summary>
    ''' Besides being a public field, ctl is also the loop variable of MyBackGroundColors.doSet,
    ''' which declares no local of that name. Every doSet pass, including the nested recursive ones,
    ''' writes to this shared field.
    ''' </summary>
    Public ctl As Control
    Public mnuitm As ToolStripMenuItem
    ''' <summary>
    ''' Log sink that many routines here call without a Nothing check, such as GetNetRemoteTOD,
    ''' String2Font, ExportDataSet2CSV and ResizePicture, so it must be assigned before any of them
    ''' runs.
    ''' </summary>
    Public Protokoll As Protokolldatei
    ''' <summary>
    ''' Scratch text for the latest message. Several routines overwrite it before logging or showing
    ''' it, so its value after a call belongs to whichever routine ran last.
    ''' </summary>
    Public Meldung As String
    ''' <summary>
    ''' Filled by Dezimaltrennerzeichen_Pruefen and read by both Dezimaltrennerzeichen_setzen
    ''' functions; until that check has run, both fields stay Nothing.
    ''' </summary>
    Public DezimaltrennerZeichenGueltig As String
    Public DezimaltrennerzeichenUngueltig As String
    Public ProtokollParameter As ProtParameter
    ''' <summary>
    ''' Knotengefunden and AktuellerTreeNode are FindNode's result channel. The caller resets the
    ''' flag to False before each new search and reads the found node from AktuellerTreeNode
    ''' afterwards.
    ''' </summary>
    Public Knotengefunden As Boolean
    Public AktuellerTreeNode As TreeNode
    ''' <summary>
    ''' Base folder for Tempordner_Leeren and Protokollordneröffnen, which append a backslash and a
    ''' subfolder name to it.
    ''' </summary>
    Public CommonAppDataFolder As String
    ''' <summary>
    ''' Maps a node key to the first TreeNode that Treeview_AddNode registered under it. The
    ''' CurrentCulture comparer makes lookups culture-aware and case-sensitive, so "A" and "a" are
    ''' different keys.
    ''' </summary>
    Public TreeView_keys As New Hashtable(StringComparer.CurrentCulture)

    'Enumerationen
    Public Enum BGW_Status
        AUS
        LAEUFT
        ABBRUCH
        FERTIG
    End Enum

    Public Enum BGWProgressArt
        MELDUNG 'wenn nur eine Meldung ausgegeben werden soll
        FEHLER 'Wenn ein Fehler entstanden ist
        FORTSCHRITTSANZEIGE 'Eine Statusleiste mit Laufanzeige und Prozentzahl
        MESSAGEBOX 'Für das Anzeigen einer Messagebox im Hauptthread
        HINWEISFORMULAR
        DGVSTATUSMELDUNG 'Default schwarz
        DGVSTATUSWARNMELDUNG
        BERECHNUNG
    End Enum

    ''' <summary>
    ''' Progress payload that carries one BGWProgressArt together with the counts and texts the
    ''' receiver needs. Rekordanzahl and Counter are Long, so record counts beyond the Integer range
    ''' fit.
    ''' </summary>
    Public Structure BGWProgress
        Public Art As BGWProgressArt
        Public Rekordanzahl As Long
        Public Counter As Long
        Public Meldung As String
        Public Labeltext As String
        Public DGVStatusmeldung As String
    End Structure

    Public Enum Ampel
        gruen
        gelb
        rot
    End Enum

    Private Structure POINTAPI
        Dim X As Integer
        Dim Y As Integer
    End Structure

    ''' <summary>
    ''' Mail settings for log notifications. ExportDataSet2CSV sets EmailNotice_Hard_Error to False
    ''' on the shared ProtokollParameter and leaves it that way.
    ''' </summary>
    Public Structure ProtParameter
        Public EmailNotice_Hard_Error As Boolean
        Public Mailfrom As String
        Public Mailto As String
        Public Subject As String
        Public Mailtext As String
        Public Prio As Integer
        Public AuthUser As String
        Public AuthPassword As String
        Public SMTPPort As Integer
        Public SMTPServer As String
    End Structure

    ' UNICODE Versionen verwenden!
    Private Declare Auto Function GetShortPathName Lib "kernel32" (ByVal lpszLongPath As String, ByVal lpszShortPath As System.Text.StringBuilder, ByVal cchBuffer As Integer) As Integer
    ' Wandelt ANSI von der Zeichensatzumstellung (DOS) nach Windows-Norm
    Private Declare Function OemToChar Lib "user32" Alias "OemToCharA" (ByVal lpszSrc As String, ByVal lpszDst As String) As Long
    ' Wandelt ANSI von der Zeichensatz nach Windows-DOS (umgekehrt)
    Private Declare Function CharToOem Lib "user32" Alias "CharToOemA" (ByVal lpszSrc As String, ByVal lpszDst As String) As Long

    'SHEBANG - wird zur Positionsbestimmung des Cursor in einer Control verwendet
    Private Const EM_CHARFROMPOS As Integer = &HD7
    ''' <summary>
    ''' lParam is declared as a plain Integer, so callers pack two 16-bit values into it themselves,
    ''' as TextBoxCursorPos does for EM_CHARFROMPOS.
    ''' </summary>
    Private Declare Function SendMessageLong Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr,
                                                                                ByVal wMsg As Integer,
                                                                                ByVal wParam As Integer,
                                                                                ByVal lParam As Integer) As Int64

    ''' <summary>
    ''' The API places its result in a buffer it allocates itself and returns that buffer through
    ''' BufferPtr. The data must be copied out before NetApiBufferFree releases the buffer, and
    ''' GetNetRemoteTOD keeps that order.
    ''' </summary>
    Private Declare Unicode Function NetRemoteTOD Lib "netapi32" (<MarshalAs(UnmanagedType.LPWStr)> ByVal ServerName As String, ByRef BufferPtr As IntPtr) As Integer
    Private Declare Function NetApiBufferFree Lib "netapi32" (ByVal Buffer As IntPtr) As Integer

    ''' <summary>
    ''' Sequential layout lets Marshal.PtrToStructure copy the native buffer field by field in
    ''' declaration order, so the order and Integer size of the fields below must match the native
    ''' structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure TIME_OF_DAY_INFO
        Public tod_elapsedt As Integer
        Public tod_msecs As Integer
        Public tod_hours As Integer
        Public tod_mins As Integer
        Public tod_secs As Integer
        Public tod_hunds As Integer
        Public tod_timezone As Integer
        Public tod_tinterval As Integer
        Public tod_day As Integer
        Public tod_month As Integer
        Public tod_year As Integer
        Public tod_weekday As Integer
    End Structure

    ''' <summary>
    ''' Asks the Windows API for the 8.3 short form of an existing path, written into a
    ''' 260-character buffer. When the path does not exist, or its short form needs more room, the
    ''' buffer stays unfilled and an empty string comes back.
    ''' </summary>
    Public Function getshortname(ByVal slongfilename As String) As String
        Dim sShortPathName As New System.Text.StringBuilder(260)
        GetShortPathName(slongfilename, sShortPathName, sShortPathName.Capacity)
        Return sShortPathName.ToString
    End Function

    ''' <summary>
    ''' Returns True when the file is missing, is not read-only, or had the flag cleared. It returns
    ''' False only when reading or writing the attributes throws. An invalid path makes the FileInfo
    ''' constructor throw to the caller, because it sits outside the Try.
    ''' </summary>
    Public Function RemoveWriteProtection(ByVal sFile As String) As Boolean
        Dim Datei As New FileInfo(sFile)
        RemoveWriteProtection = True
        If Datei.Exists Then
            Try
                If (Datei.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    ' Xor toggles the flag. It clears it here only because the If above has
                    ' confirmed the flag is set, and all other attribute bits are kept.
                    Datei.Attributes = Datei.Attributes Xor FileAttributes.ReadOnly
                    Return True
                End If
            Catch
                Return False
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Tests bit Bitnummer, counted from 0 for the lowest bit, by masking with 2 to that power. The
    ''' value 10 (binary 1010) with bit 3 is masked with 8 and gives True; with bit 2 it is masked
    ''' with 4 and gives False.
    ''' </summary>
    Public Function IsBitSet(ByVal _Byte As Long, ByVal Bitnummer As Integer) As Boolean
        Dim i As Long

        ' 2 ^ Bitnummer is computed as a Double. From bit 63 upward it exceeds the Long range and
        ' CLng raises an OverflowException.
        i = CLng(2 ^ Bitnummer)
        If (_Byte And i) >= 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Makes sure CommonAppDataFolder\Ordnername exists and holds no files. A missing folder is
    ''' created; an existing one loses every file at its top level, while its subfolders and their
    ''' contents stay.
    ''' </summary>
    Public Sub Tempordner_Leeren(ByVal Ordnername As String)
        Dim Datei As String
        Dim Pfad As String = mdlAllgemein.CommonAppDataFolder & "\" & Ordnername
        If Not System.IO.Directory.Exists(Pfad) Then
            System.IO.Directory.CreateDirectory(Pfad)
        Else
            ' GetFiles without a pattern lists every file of this folder level only.
            For Each Datei In System.IO.Directory.GetFiles(Pfad)
                Try
                    ' Files that cannot be deleted, such as ones still open elsewhere, are skipped
                    ' silently, so the folder may not be empty afterwards.
                    File.Delete(Datei)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    'Gibt die Ziffern der Zeichenkette als Zahl zurück
    'sonst: 0
    Public Function StripAlpha(ByVal inputString As String) As Integer
        ' Removes every non-digit and converts the rest, so "A1b23" gives 123 and "-5" gives 5
        ' because the minus sign is removed too. No digits leave an empty string and more than ten
        ' digits overflow CInt; both cases end in the catch and return 0.
        Dim Ergebnis As Integer
        Try
            Ergebnis = CInt(Regex.Replace(inputString, "[^\d]", String.Empty))
        Catch ex As Exception
            Ergebnis = 0
        End Try
        Return Ergebnis
    End Function

    ''' <summary>
    ''' Reads a server's clock through NetRemoteTOD, first with the name as given and then with a
    ''' leading "\\". The first successful call returns local time built from the UTC fields, and
    ''' failures are logged through Protokoll.
    ''' </summary>
    Public Function GetNetRemoteTOD(ByVal strServerName As String) As Date
        Dim intStatus As Integer
        Dim lpTods As IntPtr
        Dim tipTOD As TIME_OF_DAY_INFO
        ' Starts with the 1900 value but is returned only after a successful call. When neither
        ' call succeeds, or an exception is caught, the function ends without a Return and the
        ' caller receives Date's default value.
        Dim Ergebnis As Date = CDate("01.01.1900")

        ' DLL liefert Rückgabewert von 0 (Erfolg)
        strServerName = strServerName & vbNullChar
        ' Both attempts use the text with the appended null character; the second attempt only
        ' puts "\\" in front of it.
        Dim Servername As String = strServerName
        Try
            intStatus = NetRemoteTOD(Servername, lpTods)
            If intStatus = 0 Then
                ' PtrToStructure copies the native buffer into tipTOD, so the buffer can be freed
                ' right after. Freeing it first would make the copy read released memory.
                tipTOD = CType(Marshal.PtrToStructure(lpTods, GetType(TIME_OF_DAY_INFO)), TIME_OF_DAY_INFO)
                NetApiBufferFree(lpTods)
                ' The time fields of TIME_OF_DAY_INFO are UTC and tod_timezone is minutes west of
                ' UTC, so subtracting it gives local time. The TimeSpan carries minute overflow into
                ' hours and days: 23:30 UTC with tod_timezone -60 gives 00:30 on the next day.
                Ergebnis = DateSerial(tipTOD.tod_year, tipTOD.tod_month, tipTOD.tod_day).Add(
                    New TimeSpan(tipTOD.tod_hours, tipTOD.tod_mins - tipTOD.tod_timezone, tipTOD.tod_secs))
                Return Ergebnis
            End If

            ' Second attempt with the "\\name" form, reached only when the plain name returned a
            ' non-zero status without throwing.
            Servername = "\\" & strServerName
            intStatus = NetRemoteTOD(Servername, lpTods)
            If intStatus = 0 Then
                tipTOD = CType(Marshal.PtrToStructure(lpTods, GetType(TIME_OF_DAY_INFO)), TIME_OF_DAY_INFO)
                NetApiBufferFree(lpTods)
                Ergebnis = DateSerial(tipTOD.tod_year, tipTOD.tod_month, tipTOD.tod_day).Add(
                    New TimeSpan(tipTOD.tod_hours, tipTOD.tod_mins - tipTOD.tod_timezone, tipTOD.tod_secs))
                Return Ergebnis
            Else
                Protokoll.WriteEntry("GetNetRemoteTOD: Kann Uhrzeit nicht lesen von: " & strServerName, 999)
            End If
        Catch ex As Exception
            Protokoll.WriteEntry("GetNetRemoteTOD: Ein Fehler ist aufgetreten: " & strServerName & " " & ex.Message, 999)
        End Try
    End Function


    ''' <summary>
    ''' Detects the current culture's decimal separator. VB converts the string operand to Double
    ''' with the current culture before comparing. Under a culture that uses ".", "1.55" parses to
    ''' 1.55 and the first test matches. Under one that uses ",", the "." counts as a group
    ''' separator, "1.55" parses to 155, and the second test with "1,55" matches instead. If neither
    ''' matches, both fields keep their previous values.
    ''' </summary>
    Public Sub Dezimaltrennerzeichen_Pruefen()
        'Dezimaltrennerzeichen prüfen. Manche Apps verwenden ",", andere ".". In der DB wird "." benötigt.
        If 1.55 = "1.55" Then
            DezimaltrennerZeichenGueltig = "."
            DezimaltrennerzeichenUngueltig = ","
        ElseIf 1.55 = "1,55" Then
            DezimaltrennerZeichenGueltig = ","
            DezimaltrennerzeichenUngueltig = "."
        End If
    End Sub

    ''' <summary>
    ''' Parses a number typed with either separator. The invalid separator becomes the valid one,
    ''' then every separator except the last is removed, so the last one acts as the decimal point.
    ''' With "," valid, "1.234.567,89" becomes "1,234,567,89" with four commas; the loop removes the
    ''' first three and CDbl reads "1234567,89" as 1234567.89. Dezimaltrennerzeichen_Pruefen must
    ''' run first. Text that is still not a number makes CDbl throw to the caller.
    ''' </summary>
    Public Function Dezimaltrennerzeichen_setzen(ByVal str As String) As Double
        Dim AnzahlZeichen As Integer
        Dim i As Integer = 0
        Dim TempDouble As Double
        Dim TempStr As String = ""

        TempStr = Replacestr(str, DezimaltrennerzeichenUngueltig, DezimaltrennerZeichenGueltig)
        AnzahlZeichen = CountChars(TempStr, DezimaltrennerZeichenGueltig)
        If AnzahlZeichen > 1 Then
            ' Each pass removes the first remaining separator, so AnzahlZeichen - 1 passes leave
            ' only the last one.
            For i = 2 To AnzahlZeichen
                TempStr = Left(TempStr, InStr(TempStr, DezimaltrennerZeichenGueltig) - 1) & Mid(TempStr, InStr(TempStr, DezimaltrennerZeichenGueltig) + 1)
            Next
        End If
        'Führerde 0 anfügen
        If Left(TempStr, 1) = DezimaltrennerZeichenGueltig Then
            ' A leading separator gets a 0 in front, so ",5" becomes "0,5".
            TempStr = "0" & TempStr
        End If

        ' Empty or Nothing input, which Replacestr returns as "", is read as 0.
        If TempStr = "" Then TempStr = "0"

        TempDouble = CDbl(TempStr)
        Return TempDouble
    End Function
    ''' <summary>
    ''' Performs the same normalisation as Dezimaltrennerzeichen_setzen but returns the text instead
    ''' of parsing it. Non-numeric input such as "abc" therefore comes back unchanged instead of
    ''' throwing, and empty input returns "0".
    ''' </summary>
    Public Function Dezimaltrennerzeichen_setzen_String(ByVal str As String) As String
        Dim AnzahlZeichen As Integer
        Dim i As Integer = 0
        Dim Ergebnis As String
        Dim TempStr As String = ""

        TempStr = Replacestr(str, DezimaltrennerzeichenUngueltig, DezimaltrennerZeichenGueltig)
        AnzahlZeichen = CountChars(TempStr, DezimaltrennerZeichenGueltig)
        If AnzahlZeichen > 1 Then
            For i = 2 To AnzahlZeichen
                TempStr = Left(TempStr, InStr(TempStr, DezimaltrennerZeichenGueltig) - 1) & Mid(TempStr, InStr(TempStr, DezimaltrennerZeichenGueltig) + 1)
            Next
        End If
        'Führerde 0 anfügen
        If Left(TempStr, 1) = DezimaltrennerZeichenGueltig Then
            TempStr = "0" & TempStr
        End If

        If TempStr = "" Then TempStr = "0"

        Ergebnis = TempStr
        Return Ergebnis
    End Function

    ''' <summary>
    ''' Cuts or pads Istr to exactly Laenge characters. "H" in any letter case pads on the right;
    ''' every other value pads on the left, so "Hello", 10, "V" gives five fillers followed by
    ''' Hello. Laenge 0 yields an empty string, and a negative Laenge makes Left throw.
    ''' </summary>
    Public Function FixStringLength(ByVal Istr As String, ByVal Laenge As Integer, ByVal V_oder_H As String, Optional ByVal Filler As Char = " "c) As String
        Dim i As Integer = 0
        'Line to call
        'FixStringLength("Hello", 10, "V")
        'Expected Result:     Hello

        If Istr.Length > Laenge Then
            Istr = Left(Istr, Laenge)
        End If

        If Laenge > 0 Then
            If Istr.Length < Laenge Then
                ' The For bounds are evaluated once, so although Istr grows inside the loop, the
                ' loop runs (Laenge minus the starting length) times. For "Hello" and 10 it counts
                ' from 9 down to 5, which is five passes.
                For i = (Laenge - 1) To Istr.Length Step -1
                    If V_oder_H.ToUpper = "H" Then
                        Istr = Istr & Filler
                    Else
                        Istr = Filler & Istr
                    End If
                Next
            End If
        End If
        Return Istr
    End Function

    ''' <summary>
    ''' Converts text from the OEM (DOS) code page to the ANSI code page. VB passes a ByVal String
    ''' to a Declare function as a writable buffer and copies the result back, which is why sBuf is
    ''' pre-filled with as many spaces as the input has characters.
    ''' </summary>
    Public Function DOS_To_ANSI(ByVal sText As String) As String
        Dim sBuf As String

        ' Space(Len(sText)) yields an empty buffer for empty or Nothing input, so the result is
        ' then empty too.
        sBuf = Space(Len(sText))
        OemToChar(sText, sBuf)
        Return sBuf
    End Function

    ''' <summary>
    ''' Reverse of DOS_To_ANSI, using the same pre-sized buffer technique.
    ''' </summary>
    Public Function ANSI_To_DOS(ByVal sText As String) As String
        Dim sBuf As String

        sBuf = Space(Len(sText))
        CharToOem(sText, sBuf)
        Return sBuf
    End Function

    ' Add this code in a module or class module
    Public Function SplitList(Of T)(list As List(Of T), count As Integer) As List(Of T)()
        ' Cuts the list into consecutive chunks and returns them as an array of lists, each a
        ' shallow copy made by GetRange.
        Dim result As New List(Of List(Of T))()
        Dim Listcount As Integer = list.Count
        Dim perGroup As Integer = CInt(Math.Ceiling(CDbl(Listcount) / CDbl(count)))
        ' The ceiling value is replaced here, so count acts as the size of each chunk rather than
        ' the number of chunks: 10 items with count 3 give four chunks of 3, 3, 3 and 1. A count
        ' of 0 already makes CInt of the quotient above throw.
        perGroup = count

        Dim groupIndex As Integer = 0
        ' Caps the loop at nine million chunks. An empty list stops on the first pass because
        ' getCount is 0, and the result is an empty array.
        Dim maxcount As Integer = 9000000
        Do
            ' Min keeps the last chunk from running past the end: with 1 item left and a chunk
            ' size of 3, GetRange takes 1.
            Dim getCount = Math.Min(perGroup, Listcount)
            If getCount = 0 Then Exit Do
            result.Add(list.GetRange(groupIndex, getCount))

            Listcount -= getCount
            groupIndex += getCount
            maxcount -= 1
            If maxcount < 1 Then Exit Do
        Loop

        Return result.ToArray
    End Function


    ''' <summary>
    ''' Fetches the current time from a network time service and converts it to local time using the
    ''' whole-hour UTC offset. It first pings the given server and reads a text line over port 13
    ''' (Daytime). If that yields no usable time, it pings a fixed second server and reads four raw
    ''' bytes over port 37 (Time). Failures return Date's default value, which callers need to test
    ''' for.
    ''' </summary>
    Public Function Atomzeit(Optional sTimeServer As String = "europe.pool.ntb.org") As Date

        Dim oServer As TcpClient = Nothing
        Dim oNet As NetworkStream
        Dim ping As New System.Net.NetworkInformation.Ping
        Dim ServerAntwortet As Boolean = False
        Dim KeineVerbindung As Boolean = False
        Atomzeit = Nothing

        ' Server antwortet auf Ping
        Try
            ' A ping slower than 100 ms, or any ping error, counts as no answer, and the first
            ' server is then skipped entirely.
            ServerAntwortet = My.Computer.Network.Ping(sTimeServer, 100)
        Catch ex As Exception
            ServerAntwortet = False
        End Try

        If ServerAntwortet Then
            Try
                ' TCPClient aufbauen
                oServer = New TcpClient
                oServer.Connect(sTimeServer, 13)
                If oServer.Connected Then
                    ' Streams zum Server aufbauen
                    oNet = oServer.GetStream()
                    ' ReadTimeout is in milliseconds. A read that waits longer than 15 ms raises
                    ' an IOException, which the catch below turns into a failed first attempt.
                    oNet.ReadTimeout = 15
                    'Die Uhrzeit kann im Date-String sein, muss aber nicht
                    Dim currentChar As Char
                    Dim nextByte As Integer
                    Dim TimeString As New StringBuilder()
                    Do
                        ' Reads byte by byte until a carriage return (13) arrives or the stream
                        ' ends. The collected text includes that final CR.
                        nextByte = oNet.ReadByte()
                        If nextByte = -1 Then
                            Exit Do
                        End If
                        currentChar = System.Convert.ToChar(nextByte)
                        ' Each byte becomes one Char with the same code, so the answer is read as
                        ' single-byte text.
                        TimeString.Append(currentChar.ToString())
                    Loop While (nextByte <> 13)

                    ' Verbindung trennen
                    oServer.Close()
                    If TimeString.Length > 0 Then
                        Dim STIME As String = TimeString.ToString()

                        If STIME.Contains(" ") Then
                            ' Fields are split on single spaces. With the sample layout in the
                            ' comment below, field 1 is the date YY-MM-DD and field 2 the time
                            ' HH:MM:SS, each exactly eight characters long. Any other layout skips
                            ' parsing and leaves Atomzeit at its default.
                            Dim result() As String = STIME.Split(" "c)
                            If result(1).Length = 8 AndAlso result(2).Length = 8 Then
                                'TimeString = 58950 14-11-07 16:25:21 00 0 0 608,5 UTC(NIST) *
                                'Datumsteile = 14-11-07
                                'Zeitteile = 16:25:21
                                Dim Datumsteile = Split(result(1), "-")
                                Dim Zeitteile = Split(result(2), ":")
                                ' The two-digit year becomes 2000 plus the field value. The date
                                ' fields are read as year, month and day, in that order.
                                Atomzeit = New Date(2000 + CInt(Datumsteile(0)), CInt(Datumsteile(1)), CInt(Datumsteile(2)),
                                                        CInt(Zeitteile(0)), CInt(Zeitteile(1)), CInt(Zeitteile(2)))
                                'Sommerzeit einbauen
                                Dim dtutc1 As Integer
                                ' The format "zzzz" yields the local UTC offset, such as "+02:00".
                                ' Its first three characters, "+02", give 2 through Val, which is
                                ' added as hours, so 16:25:21 UTC becomes 18:25:21. Minutes of
                                ' half-hour offsets are dropped.
                                dtutc1 = Val(Now.ToString("zzzz").Substring(0, 3))
                                If dtutc1 <> 0 Then Atomzeit = Atomzeit.AddHours(dtutc1)
                            End If
                        End If

                    End If
                Else
                    ' Marks that no TCP connection was made, which skips the acceptance test below
                    ' and moves on to the second server.
                    KeineVerbindung = True
                End If
            Catch ex As Exception
                Atomzeit = Nothing
                If oServer IsNot Nothing Then oServer.Close()
            End Try

            ' The first result is kept only when a connection was made and the time is not exactly
            ' 00:00:00. A failed parse leaves the default Date, whose time is midnight, so it
            ' falls through to the second server. A genuine result at exactly midnight does the
            ' same.
            If Not KeineVerbindung Then
                If Atomzeit.ToString("HH:mm:ss") = "00:00:00" Then
                Else
                    If Not IsNothing(Atomzeit) Then
                        Exit Function
                    End If
                End If
            End If

        End If 'Ende Server anpingen

        'Wenn der erste Server nicht geklappt hat, dann versuchen wir den 2. Server
        sTimeServer = "178.21.23.127"

        ' Second attempt, against a fixed server address. A ping exception is swallowed and the
        ' connection is tried anyway.
        Try
            ' Server antwortet auf Ping
            Dim reply = ping.Send(sTimeServer, 100)
            ' This reads as (Status = Success) = False, so any status other than Success returns
            ' the default Date.
            If reply.Status = Net.NetworkInformation.IPStatus.Success = False Then Return Nothing
        Catch ex As Exception
        End Try

        Try
            ' TCPClient aufbauen
            oServer = New TcpClient
            ' Port 37 serves the Time protocol, which answers with binary seconds instead of text.
            oServer.Connect(sTimeServer, 37)
            If oServer.Connected Then
                ' Streams zum Server aufbauen
                oNet = oServer.GetStream()
                oNet.ReadTimeout = 15
                ' Daten vom Server abholen
                Dim s As Long
                ' The answer is four bytes holding a big-endian count of seconds since the epoch
                ' used below. A short read leaves the missing bytes at 0.
                Dim lDatenRAW() As Byte = New Byte(3) {}
                ' Der TimeServer liefert die Daten als 4Byte - Roh - Daten
                oNet.Read(lDatenRAW, 0, 4)

                ' Verbindung trennen
                oNet.Close()
                oServer.Close()

                ' Die Umrechnung der Rohdaten in Uhrzeit - Format wird in Sekunden vorgenommen
                ' Rohdaten beinhalten die vergangenen Jahre
                s = CLng(lDatenRAW(0) * 256 ^ 3 + lDatenRAW(1) * 256 ^ 2 + lDatenRAW(2) * 256 ^ 1 + lDatenRAW(3) * 256 ^ 0)

                ' Big-endian assembly above: the bytes 0, 0, 1, 0 give 1 * 256 = 256 seconds,
                ' which is 00:04:16 on the epoch day.
                Dim spanTime As TimeSpan = TimeSpan.FromSeconds(s)

                'DIES IST DIE AKTUELLE UHRZEIT
                Atomzeit = New DateTime(1900, 1, 1).Add(spanTime)

                ' A result equal to the epoch means no seconds arrived, as with four zero bytes,
                ' and is reported as a failure with the default Date.
                If Atomzeit = New DateTime(1900, 1, 1) Then
                    Return Nothing
                End If

                'Zuerst Sommerzeit oder Winterzeit rechnen
                Dim dtutc As Integer
                ' Same whole-hour offset correction as for the first server; an offset of 0 leaves
                ' the UTC value unchanged.
                dtutc = Val(Now.ToString("zzzz").Substring(0, 3))
                If dtutc = 0 Then
                    'Winterzeit
                Else
                    'Sommerzeit
                    Atomzeit = Atomzeit.AddHours(dtutc)
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Connection and read errors end here, and the default Date is returned.
            Atomzeit = Nothing
            If oServer IsNot Nothing Then oServer.Close()
        End Try

        Return Atomzeit

    End Function

    'Gibt die Differenz zwischen zwei Uhrzeiten in Sekunden aus - immer positiver Wert
    Public Function ZeitdifferenzZweiUhrzeiten(ByVal Uhrzeit1 As Date, ByVal Uhrzeit2 As Date) As Long

        ' DateDiff in seconds gives Uhrzeit2 minus Uhrzeit1, which is then made positive, so
        ' 10:00:30 against 10:00:00 yields 30 in either order.
        Dim Ergebnis As Long
        Ergebnis = DateDiff(DateInterval.Second, Uhrzeit1, Uhrzeit2)
        If Ergebnis < 0 Then
            Ergebnis = Ergebnis * -1 'Immer einen positiven Wert zurückgeben
        End If
        Return Ergebnis

    End Function

    ''' <summary>
    ''' Each element is assigned to a String variable, so non-string elements go through VB's
    ''' late-bound conversion and an element that cannot be converted throws. Nothing elements are
    ''' added as Nothing.
    ''' </summary>
    Public Function ConvertStringArray2ListOfString(ByVal StringArray As Array) As List(Of String)

        Dim ListOfString As New List(Of String)
        ListOfString.Clear()

        Dim s As String
        For Each s In StringArray
            ListOfString.Add(s)
        Next

        Return ListOfString

    End Function

    ''' <summary>
    ''' Keeps only the characters 0 to 9 and returns them as text, so leading zeros survive: "A01-2"
    ''' gives "012".
    ''' </summary>
    Public Function StringNurNummernZurückgeben(ByVal Eingabe As String) As String

        Dim i As Integer = 0
        Dim Zeichen As String

        Eingabe = UCase(Eingabe)

        Dim Alphabet = "01234567890"

        For i = 1 To Len(Eingabe)
            Zeichen = Mid(Eingabe, i, 1)
            ' Each non-digit is replaced everywhere by a space, which keeps the string's length,
            ' so positions read by Mid in later passes stay valid. The spaces are removed at the
            ' end.
            If InStr(Alphabet, Zeichen) = 0 Then
                Eingabe = Eingabe.Replace(Zeichen, " ")
            End If
        Next

        Eingabe = Replacestr(Eingabe, " ", "")

        Return Eingabe
    End Function



    ''' <summary>
    ''' Deletes the files directly in strFilePath, not in its subfolders, whose last write lies more
    ''' than lngFileAge days back as measured by DateDiff in days. It returns how many files were
    ''' deleted. strFileType limits deletion to one extension, compared case-insensitively and given
    ''' with or without the dot; an empty value means every file. A file that cannot be deleted
    ''' throws to the caller and ends the run.
    ''' </summary>
    Public Function DeleteFilesAfterXDays(ByVal strFilePath As String, Optional ByVal lngFileAge As Long = 10, Optional ByVal strFileType As String = "") As Long
        '   PURPOSE: Delete Files in a Folder After a Certain Time
        '       EXAMPLE: DeleteFilesAfterXDays "C:\temp\",120 will delete files
        '       in C:\temp that are more than 120 days old

        If strFileType <> "" Then If Not strFileType.StartsWith(".") Then strFileType = "." & strFileType

        Dim objFSO As New IO.DirectoryInfo(strFilePath)

        For Each objfile As IO.FileInfo In objFSO.GetFiles
            If objfile.Extension.ToLower = strFileType.ToLower Or strFileType = "" Then
                If DateDiff(DateInterval.Day, objfile.LastWriteTime, Now) > lngFileAge Then
                    objfile.Delete()
                    DeleteFilesAfterXDays = DeleteFilesAfterXDays + 1
                End If
            End If
        Next objfile
    End Function


    ''' <summary>
    ''' Returns "Type:Method" of the caller's caller. Frame 0 is this method, frame 1 the method
    ''' that called it, and frame 2 the one above that, so when A calls B and B calls this, the
    ''' result names A. A stack that is too shallow ends in the catch with an empty result.
    ''' </summary>
    Public Function GetCallingProcedure() As String
        Dim st As New StackTrace
        Try
            GetCallingProcedure = st.GetFrame(2).GetMethod.DeclaringType.Name & ":" & st.GetFrame(2).GetMethod.Name
        Catch ex As Exception
            GetCallingProcedure = ""
        End Try
    End Function

    ''' <summary>
    ''' Maps Sharename to drive Buchstabe through "net use", adding the quoted password and /user
    ''' only when a user name is given, then waits for the drive to appear. Shell waits up to 3
    ''' seconds for the command. The polling below stops 3 seconds after t, so it only uses whatever
    ''' time Shell left. The result is whether the drive path exists at the end.
    ''' </summary>
    Public Function LWVerbinden(ByVal Buchstabe As String, ByVal Sharename As String, ByVal Benutzername As String, ByVal Kennwort As String) As Boolean

        Dim NetCmd As String
        Dim t As Double


        t = Microsoft.VisualBasic.DateAndTime.Timer
        NetCmd = "net use " & Buchstabe & "  " & Sharename
        If Len(Benutzername.Trim) > 0 Then NetCmd &= " """ & Kennwort & """ /user:" & Benutzername

        Shell(NetCmd, AppWinStyle.MinimizedNoFocus, True, 3000)

Laufwerk_pruefen:
        If t + 3 > Microsoft.VisualBasic.DateAndTime.Timer Then
            If System.IO.Directory.Exists(Buchstabe) = True Then
            Else
                ' DoEvents keeps the UI responsive while the drive is polled every 100 ms.
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
                GoTo Laufwerk_pruefen
            End If
        End If

        If Not System.IO.Directory.Exists(Buchstabe) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Removes the drive mapping without asking for confirmation. Shell with Wait returns 0 when
    ''' the command finished within the 1000 ms timeout and the process ID otherwise, so 0 means the
    ''' command completed, not that the disconnect succeeded.
    ''' </summary>
    Public Function LWTrennen(ByVal Buchstabe As String) As Integer
        Dim NetCmd As String
        Dim iSuccess As Integer
        NetCmd = "net use " & Buchstabe & " /DEL /YES"

        iSuccess = Shell(NetCmd, AppWinStyle.MinimizedNoFocus, True, 1000)
        Return iSuccess

    End Function

    ''' <summary>
    ''' Starts ProcessPath with the given arguments and returns as soon as the process has started.
    ''' A start failure of the SystemException kind is only written to the console.
    ''' </summary>
    Public Sub ShellandWait(ByVal ProcessPath As String, ByVal Arguments As String)
        Try
            Dim myProcess As New Process()
            myProcess.StartInfo.Arguments = Arguments
            myProcess.StartInfo.FileName = ProcessPath
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            myProcess.Start()
        Catch e As SystemException
            Console.WriteLine("Could not start process " + ProcessPath & "  " & e.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the seconds with integer division: 3725 gives 1 hour with 125 seconds left, then 2
    ''' minutes and 5 seconds, so "01:02:05". Hours are not capped, so 90000 gives "25:00:00".
    ''' </summary>
    Public Function SekundenInZeit(ByVal nSeks As Long) As String
        'Rechnet x Sekunden in H:mm:ss um

        Dim nHrs As Long
        Dim nMins As Long

        nHrs = nSeks \ 3600 : nSeks = nSeks Mod 3600
        nMins = nSeks \ 60 : nSeks = nSeks Mod 60

        SekundenInZeit = Format(nHrs, "00") & ":" & Format(nMins, "00") & ":" & Format(nSeks, "00")

    End Function

    ''' <summary>
    ''' Formats by adding the seconds to midnight of DateTime's first day, so, unlike
    ''' SekundenInZeit, it wraps at 24 hours: 90000 with "HH:mm:ss" shows "01:00:00". Negative input
    ''' shows midnight.
    ''' </summary>
    Public Function SekundenInZeit2(ByVal nseconds As Long, Optional ByVal sFormat As String = "HH:mm:ss") As String
        'Gibt die Sekunden als Uhrzeit zurück - sFormat ist das Format der Uhrzeit
        If nseconds < 0 Then
            Return CDate("00:00:00").ToString(sFormat)
        End If
        Return CDate("00:00:00").AddSeconds(nseconds).ToString(sFormat)
    End Function

    ''' <summary>
    ''' TimeSpan.Parse accepts [d.]hh:mm[:ss], so "01:02:05" gives 3725, but a lone "5" is read as
    ''' five days and gives 432000. Invalid text throws, and CInt rounds fractional seconds.
    ''' </summary>
    Public Function ZeitInSekunden(ByVal Uhrzeit As String) As Integer
        Return CInt(TimeSpan.Parse(Uhrzeit).TotalSeconds)
    End Function

    ''' <summary>
    ''' Estimates the remaining time from the average time per item so far. A start 100 seconds ago
    ''' with 250 of 1000 done gives 0.4 s each; 750 are left, so 300 s, shown as "00:05:00". The
    ''' result goes through SekundenInZeit2, so more than 24 hours wraps around.
    ''' </summary>
    Public Function Restzeitberechnung(ByVal Startzeit_Aktueller_Vorgang As DateTime, ByVal Gesamtanzahl As Long, ByVal Anzahl_bereits_abgearbeitet As Long) As String
        'Die Startzeit von vor X Sekunden
        '0-basierender Vorgang - also 0 =erster bis count-1=letzter
        'Die Gesamtanzahl der zu bearbeitenden Datensätze
        'Die Anzahl der bereits abgearbeiteten Datensätze
        Dim Laufzeit_in_Sekunden_Aktueller_Vorgang As Long
        Dim Anzahl_durchschnittliche_Sekunden_pro_Vorgang As Double
        Dim Restanzahl_Vorgänge As Long
        Dim Ergebnis As String = "00:00:00"
        Dim Restzeit_in_Sekunden As Integer
        ' Guards the division below against zero completed items.
        If Anzahl_bereits_abgearbeitet = 0 Then Return SekundenInZeit2(0)

        'Wenn ich 500 Vorgänge insgesamt abzuarbeiten habe, dann sind noch 500 übrig wenn ich mit dem ersten anfange.
        Laufzeit_in_Sekunden_Aktueller_Vorgang = 0
        Laufzeit_in_Sekunden_Aktueller_Vorgang = DateDiff(DateInterval.Second, Startzeit_Aktueller_Vorgang, Microsoft.VisualBasic.DateAndTime.Now)
        Anzahl_durchschnittliche_Sekunden_pro_Vorgang = Laufzeit_in_Sekunden_Aktueller_Vorgang / Anzahl_bereits_abgearbeitet

        Restanzahl_Vorgänge = Gesamtanzahl - Anzahl_bereits_abgearbeitet

        Restzeit_in_Sekunden = CInt(Restanzahl_Vorgänge * Anzahl_durchschnittliche_Sekunden_pro_Vorgang)

        Ergebnis = SekundenInZeit2(Restzeit_in_Sekunden)
        Return Ergebnis
    End Function

    ''' <summary>
    ''' Returns every control on the form at any depth, each listed before its children; the form
    ''' itself is not included.
    ''' </summary>
    Public Function AllControls(ByVal frm As Form) As ArrayList

        Dim i As ArrayList = New ArrayList
        AddContainerControls(frm, i)
        Return i

    End Function

    Public Sub AddContainerControls(ByVal ctlContainer As Control, ByVal colControls As ArrayList)

        'Sammeln aller Controls auf dem Form
        Dim ctl As Control
        For Each ctl In ctlContainer.Controls
            colControls.Add(ctl)
            ' Recursing into every control, not only containers, still ends on its own because a
            ' leaf's Controls collection is empty.
            AddContainerControls(ctl, colControls)
        Next ctl

    End Sub

    ''' <summary>
    ''' Returns the top-level items of the form's main menu strip, or Nothing when the form has
    ''' none. Submenu items are not included, and a top-level item that is not a ToolStripMenuItem
    ''' makes the loop throw an InvalidCastException.
    ''' </summary>
    Public Function AllMenu(ByVal frm As Form) As ArrayList
        Dim mnucol As ArrayList = Nothing
        If frm.MainMenuStrip IsNot Nothing Then
            mnucol = New ArrayList
            Dim mnuitm As ToolStripMenuItem
            For Each mnuitm In frm.MainMenuStrip.Items
                mnucol.Add(mnuitm)
            Next
            Return mnucol
        Else
            Return mnucol
        End If
    End Function

    ''' <summary>
    ''' Divides by 1024 twice and formats the result to two decimals with group separators. The
    ''' Double return type then parses that text back with the current culture, so the result is
    ''' rounded to two places: 1572864 bytes give 1.5.
    ''' </summary>
    Public Function BytesToMegabytes(ByVal Bytes As Double) As Double
        Dim TEMP As Double
        TEMP = Bytes / 1024 / 1024
        BytesToMegabytes = Format(TEMP, "###,###,##0.00")
    End Function

    ''' <summary>
    ''' Same pattern with a single division by 1024, so 1536 bytes give 1.5.
    ''' </summary>
    Public Function BytesToKilobytes(ByVal Bytes As Double) As Double
        Dim TEMP As Double
        TEMP = Bytes / 1024
        BytesToKilobytes = Format(TEMP, "###,###,##0.00")
    End Function

    ''' <summary>
    ''' Counts non-overlapping occurrences of Search from the length lost when all of them are
    ''' removed. "a,b,,c" with "," loses 3 characters, giving 3; "abab" with "ab" loses 4, divided
    ''' by 2 gives 2. An empty Source returns 0, and an empty or Nothing Search makes Replace throw,
    ''' which the catch turns into 0.
    ''' </summary>
    Public Function CountChars(ByVal Source As String, ByVal Search As String) As Integer
        'SEARCH INSIDE A STRING AND COUNTS HOW MANY TIMES SEARCH IS IN SOURCE
        CountChars = 0
        If Source.Length = 0 Then
            Exit Function
        End If
        Try
            CountChars = (Source.Length -
                          Source.Replace(Search, String.Empty).Length) / Search.Length
        Catch ex As Exception
            ' - May produce division by zero.
        End Try
    End Function

    ''' <summary>
    ''' True for any culture whose language is German, whatever the region, judged by the current
    ''' culture of the running thread.
    ''' </summary>
    Public Function DeutschesWindows() As Boolean

        If Not System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToString.ToLower = "de" Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' True when the startup path contains the text "\bin\Debug".
    ''' </summary>
    Public Function iside() As Boolean
        'Überprüffunktion, ob sich das Programm im DEBUG Pfad befindet.
        Dim pfad As String = ""
        Dim rueckgabe As Boolean
        pfad = Application.StartupPath
        If InStr(pfad, "\bin\Debug") > 0 Then
            rueckgabe = True
        Else
            rueckgabe = False
        End If
        Return rueckgabe
    End Function

    ''' <summary>
    ''' Turns a font into FontConverter's text form, which String2Font parses back. The conversion
    ''' uses the current culture, so text saved under one culture may not parse under another.
    ''' </summary>
    Public Function Font2String(ByVal fnt As Font) As String
        Dim f As FontConverter = New FontConverter
        Dim mystring As String = f.ConvertToString(fnt)
        Return mystring
    End Function

    ''' <summary>
    ''' Returns Nothing, after a log entry, when the text cannot be parsed as a font.
    ''' </summary>
    Public Function String2Font(ByVal Fontstring As String) As Font
        Dim f As FontConverter = New FontConverter
        Dim mFont As Font = Nothing
        Try
            mFont = CType(f.ConvertFromString(Fontstring), Font)
        Catch ex As Exception
            Protokoll.WriteErrorEntry("String2Font Convert: " & ex.Message)
        End Try
        Return mFont
    End Function


    ''' <summary>
    ''' Checks for a process whose name equals Programmname exactly, letter case included and
    ''' without ".exe". If Searchstring1 is given, the main window title must contain it, and
    ''' Searchstring2 is then required as well. Searchstring2 on its own is ignored. The first match
    ''' returns True; otherwise the result is False.
    ''' </summary>
    Public Function IsProgramRunning(ByVal Programmname As String, Optional ByVal Searchstring1 As String = "", Optional ByVal Searchstring2 As String = "") As Boolean
        Dim processes() As Process = System.Diagnostics.Process.GetProcesses()
        Dim p As Process
        IsProgramRunning = False
        For Each p In processes
            If p.ProcessName = Programmname Then
                If Searchstring1 <> "" Then
                    If InStr(p.MainWindowTitle, Searchstring1) > 0 Then
                        If Searchstring2 <> "" Then
                            If InStr(p.MainWindowTitle, Searchstring2) > 0 Then
                                Return True
                            End If
                        Else
                            Return True
                        End If
                    End If
                Else
                    Return True
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Looks up the executable path through a WMI query on Win32_Process for this process ID. A
    ''' process whose path cannot be read returns an empty string.
    ''' </summary>
    Private Function GetProcessPath(ByVal p As Process) As String
        GetProcessPath = ""
        Dim processID = p.Id
        Dim searcher As New Management.ManagementObjectSearcher(
  "SELECT ExecutablePath, ProcessID FROM Win32_Process where ProcessID = " & processID.ToString)
        For Each item As Management.ManagementObject In searcher.Get()
            If Not item("ExecutablePath") Is Nothing Then
                If item("ProcessID").ToString = p.Id.ToString Then
                    GetProcessPath = item("ExecutablePath").ToString
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Kills every running process that matches, not only the first. With Fullpath, the name is
    ''' compared case-insensitively and the WMI executable path must equal Fullpath, ignoring case.
    ''' Without it, the same name and window-title rules as in IsProgramRunning apply. A Kill that
    ''' throws a SystemException, such as access denied, ends the whole loop, and later matches keep
    ''' running.
    ''' </summary>
    Public Sub killprocess(ByVal Programmname As String,
                           Optional ByVal Searchstring1 As String = "",
                           Optional ByVal Searchstring2 As String = "",
                           Optional ByVal Fullpath As String = "")


        Dim processes() As Process = System.Diagnostics.Process.GetProcesses()
        Dim p As Process

        For Each p In processes

            'Wenn der Fullpath angegeben ist, dann nach dem gehen
            If Fullpath <> "" Then
                If p.ProcessName.ToUpper.ToLower = Programmname.ToLower Then
                    Try
                        ' Errors from the WMI lookup are swallowed, and that process is skipped.
                        If GetProcessPath(p).ToLower = Fullpath.ToLower Then
                            Try
                                p.Kill()
                            Catch ex As SystemException
                                Exit For
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                End If


            Else


                If p.ProcessName = Programmname Then
                    If Searchstring1 <> "" Then
                        If InStr(p.MainWindowTitle, Searchstring1) > 0 Then
                            If Searchstring2 <> "" Then
                                If InStr(p.MainWindowTitle, Searchstring2) > 0 Then
                                    Try
                                        p.Kill()
                                    Catch ex As SystemException
                                        Exit For
                                    End Try
                                End If
                            Else
                                Try
                                    p.Kill()
                                Catch ex As SystemException
                                    Exit For
                                End Try
                            End If
                        End If
                    Else
                        Try
                            p.Kill()
                        Catch ex As SystemException
                            Exit For
                        End Try
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first installed encoder whose MIME type matches exactly, or Nothing;
    ''' ResizePicture uses it for "image/jpeg".
    ''' </summary>
    Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim j As Integer
        Dim encoders As ImageCodecInfo()
        encoders = ImageCodecInfo.GetImageEncoders()
        j = 0
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next j
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search by FullPath that reports its result through Knotengefunden and
    ''' AktuellerTreeNode; the return value is True in every case. The caller must set
    ''' Knotengefunden to False first, because once it is True no further subtrees are searched.
    ''' </summary>
    Public Function FindNode(ByVal xNode As TreeNodeCollection, ByVal Pfad As String) As Boolean
        For Each n As TreeNode In xNode
            If n.FullPath = Pfad Then
                Knotengefunden = True
                AktuellerTreeNode = n
                Return True
            Else
                If Knotengefunden = False Then
                    ' The recursive result is ignored. A match further down shows up only through
                    ' Knotengefunden, which then stops the descent into the remaining siblings.
                    FindNode(n.Nodes, Pfad)
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Expands only the nodes of this collection; their children keep their own expanded state.
    ''' </summary>
    Public Sub RootExpand(ByVal xNode As TreeNodeCollection)
        For Each n As TreeNode In xNode
            n.Expand()
        Next
    End Sub


    ''' <summary>
    ''' Adds a node with Name set to key and Text set to title, and registers it in TreeView_keys. A
    ''' duplicate key still adds the node to the tree, but the table keeps pointing to the first
    ''' node added with that key.
    ''' </summary>
    Public Function Treeview_AddNode(ByVal title As String, ByVal key As String, ByVal nodes As TreeNodeCollection) As TreeNode
        Dim tn = nodes.Add(key, title)
        If Not mdlAllgemein.TreeView_keys.Contains(key) Then
            mdlAllgemein.TreeView_keys.Add(key, tn)
        End If
        Return tn
    End Function

    ''' <summary>
    ''' An unknown key returns Nothing.
    ''' </summary>
    Public Function Treeview_GetNode(ByVal key As String) As TreeNode
        Return CType(mdlAllgemein.TreeView_keys.Item(key), TreeNode)
    End Function

    ''' <summary>
    ''' Detaches the node registered under key and drops the key. An unknown key gives Nothing here
    ''' and then a NullReferenceException. Keys registered for the node's descendants stay in the
    ''' table and still point at the detached nodes.
    ''' </summary>
    Public Sub Treeview_RemoveNode(ByVal key As String)
        Dim tn As TreeNode = mdlAllgemein.TreeView_keys(key)
        tn.TreeView.Nodes.Remove(tn)
        mdlAllgemein.TreeView_keys.Remove(key)
    End Sub


    'Alle Unterknoten eines Treenodes auswählen/abwählen
    Public Function Treeview_CheckAllChildnodes(ByVal node As TreeNode, ByVal checkedstatus As Boolean) As Boolean
        ' Sets Checked on every descendant but not on node itself; each assignment raises the
        ' tree's check events. Leaves return False and no level turns a False into True, so
        ' callers get False in every case.
        If node.Nodes.Count = 0 Then Return False
        Dim n As TreeNode
        For Each n In node.Nodes
            n.Checked = checkedstatus
            If Treeview_CheckAllChildnodes(n, checkedstatus) = True Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Populate a TreeView Control.
    ''' </summary>
    ''' <param name="treeView">The TreeView control to populate.</param>
    ''' <param name="paths">The set of absolute paths to populate with.</param>
    ''' <param name="pathSeparator">The path separator.</param>
    ''' Beispiel um zu starten:
    ''' PopulateTreeViewWithPath(TreeView1, splitPaths(), "\"c)
    Public Sub PopulateTreeViewWithPath(treeView As TreeView, paths As List(Of String), pathSeparator As Char)
        ' lastNode is the parent for the next path segment; Nothing means the segment goes to the
        ' root.
        Dim lastNode As TreeNode = Nothing
        Dim subPathAgg As String

        ' Iterate through all paths in ListOfString
        For Each path As String In paths
            ' Keys are the cumulative path with a trailing separator: "C:\Temp\a.txt" with "\"
            ' gives the keys "C:\", "C:\Temp\" and "C:\Temp\a.txt\". Equal names in different
            ' folders therefore stay distinct. Find then searches the whole tree once for each
            ' segment.
            subPathAgg = String.Empty
            ' Break up the path to iterate through each node seperated by pathSparator.
            For Each subPath As String In path.Split(pathSeparator)
                ' Append the seperator and currently aggregated node.
                subPathAgg += subPath + pathSeparator

                ' Get a an array of TreeNode objects that match the key string.
                Dim nodes() As TreeNode = treeView.Nodes.Find(subPathAgg, True)

                ' If it does not already exist, add it to the TreeView, and make it the lastNode.
                If nodes.Length = 0 Then
                    If lastNode Is Nothing Then
                        lastNode = treeView.Nodes.Add(subPathAgg, subPath)
                    Else
                        lastNode = lastNode.Nodes.Add(subPathAgg, subPath)
                    End If
                Else
                    ' The node we are looking for exists so just make it the lastNode...
                    lastNode = nodes(0)
                End If
            Next
            ' Set each path's aggregated node to nothing, because we are done with each path.
            lastNode = Nothing
        Next
    End Sub


    'Gibt aller wählten Einträge als Liste zurück
    Public Function GetCheckedAllTreenodes(ByVal treeview As System.Windows.Forms.TreeView) As List(Of String)

        ' Returns the Name, that is the key, of every checked node at any depth, parents before
        ' their children.
        Dim Ergebnisliste As New List(Of String)

        Ergebnisliste.Clear()

        Dim TVnode As System.Windows.Forms.TreeNode
        For Each TVnode In GetAllTreeviewCheck(treeview.Nodes)
            Ergebnisliste.Add(TVnode.Name)
        Next
        Return Ergebnisliste

    End Function

    'Gibt alle gewählten Treenodes von einer Treeview aus
    Private Function GetAllTreeviewCheck(ByVal node As TreeNodeCollection) As System.Collections.Generic.List(Of TreeNode)

        Dim nodestoreturn As New List(Of System.Windows.Forms.TreeNode)

        For Each TVNode As TreeNode In node

            If TVNode.Checked = True Then
                nodestoreturn.Add(TVNode)
            End If

            ' Children are searched whether or not their parent is checked.
            nodestoreturn.AddRange(GetAllTreeviewCheck(TVNode.Nodes))

        Next
        Return nodestoreturn

    End Function

    'Wählt alle Einträge als Liste aus.
    Public Function SetCheckedAllTreenodes(ByVal treeview As System.Windows.Forms.TreeView, ByVal CheckedString As String) As Boolean

        'Holt alle Einträge der Übergabeliste aus dem String
        CheckedString = CheckedString.Replace(vbCr, "")
        ' Lines may end in CRLF or LF, since CRs are removed before splitting on LF. This reads
        ' back a list like the one GetCheckedAllTreenodes returns once it is joined with vbLf.
        ' Nodes that are not listed keep their current state.
        Dim SplitStr As String() = CheckedString.Split(CChar(vbLf))
        Dim Einstellungsliste As New List(Of String)

        Einstellungsliste.Clear()

        For Each splitstr2 As String In SplitStr
            Einstellungsliste.Add(splitstr2)
        Next

        Dim TVnode As System.Windows.Forms.TreeNode
        ' SetAllTreeviewCheck sets the checks itself while walking the tree, and the list it
        ' returns is always empty, so this loop has nothing to visit.
        For Each TVnode In SetAllTreeviewCheck(treeview.Nodes, Einstellungsliste)

            If Einstellungsliste.Contains(TVnode.Name) Then
                TVnode.Checked = True
            End If

        Next
        Return True

    End Function


    'Setzt alle gewählten Treenodes von einer Treeview anhand einer Liste
    Private Function SetAllTreeviewCheck(ByVal node As TreeNodeCollection, ByVal CheckedListe As System.Collections.Generic.List(Of String)) As System.Collections.Generic.List(Of TreeNode)

        Dim nodestoreturn As New List(Of System.Windows.Forms.TreeNode)

        For Each TVNode As TreeNode In node

            ' Matches on Name, the key, at every depth, and only ever sets Checked to True.
            If CheckedListe.Contains(TVNode.Name) Then
                TVNode.Checked = True
            End If
            nodestoreturn.AddRange(SetAllTreeviewCheck(TVNode.Nodes, CheckedListe))

        Next
        Return nodestoreturn

    End Function

    ''' <summary>
    ''' Validates a 13-digit EAN. The first 12 digits are weighted 1, 3, 1, 3 and so on from the
    ''' left, and the check digit is 10 minus the sum modulo 10, where 10 becomes 0. For
    ''' "123456789012" the weighted sum is 92, so the check digit is 8 and "1234567890128" is
    ''' returned. A wrong length, a non-digit or a wrong check digit returns "".
    ''' </summary>
    Public Function EANPruefzifferPruefen(ByVal EANCODE As String) As String
        'Gibt den 13-stelligen EAN-Code zurück, wenn die Prüfziffer stimmt, sonst "".

        Dim iPruefziffer As Integer
        Dim sOhnePZE As String
        Dim i As Integer
        Dim iMult As Integer = 0
        Dim Ergebnis As String

        If Len(EANCODE.ToString) <> 13 Then
            Ergebnis = ""
            Return Ergebnis
        End If

        'Prüfziffer ermitteln
        iPruefziffer = 0
        sOhnePZE = Left(EANCODE, 12)

        For i = 1 To 12
            If IsNumeric(Mid(sOhnePZE, i, 1)) = False Then
                Return ""
            End If
            ' (i - 1) Mod 2 is 0 at odd positions and 1 at even ones, so the factor is 1 or 3.
            iMult = iMult + CInt(Mid(sOhnePZE, i, 1)) * (1 + ((i - 1) Mod 2) * 2)
        Next

        ' Mod binds tighter than minus, so this computes 10 - (iMult Mod 10).
        iPruefziffer = 10 - iMult Mod 10
        If iPruefziffer = 10 Then iPruefziffer = 0

        Ergebnis = sOhnePZE & iPruefziffer

        If Ergebnis = EANCODE Then
            Return EANCODE
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Tries to open the file with an exclusive read/write lock, and any failure counts as in use.
    ''' Binary mode creates a missing file, so a path that does not exist returns False and leaves
    ''' an empty file behind; CheckFileinUse tests for existence first.
    ''' </summary>
    Public Function FileinUse(ByVal sFile As String) As Boolean

        Dim hFile As Integer
        FileinUse = False
        hFile = FreeFile()

        Try
            Microsoft.VisualBasic.FileOpen(hFile, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
        Catch ex As SystemException
            FileinUse = True
        End Try
        ' FileClose without arguments closes every file opened through FileOpen in the program,
        ' not only hFile.
        FileClose()

    End Function

    ''' <summary>
    ''' Sends one plain-text mail and returns a status text instead of throwing. Success returns
    ''' "Mail wurde verschickt.", and anything else returns a German message that includes the error
    ''' text.
    ''' </summary>
    Public Function SendSMTPeMail(ByVal Mailto As String, ByVal mailfrom As String, ByVal subject As String, ByVal mailText As String, ByVal smtpserver As String, Optional ByVal prio As Integer = 1, Optional ByVal bcc As Mail.MailAddressCollection = Nothing, Optional ByVal authuser As String = "", Optional ByVal authpassword As String = "", Optional ByVal SMTPPort As Integer = 25, Optional ByVal Attach As String = "") As String

        Dim Anhangnummer As Integer = 0
        Dim arr() As String
        Dim Absender As MailAddress = Nothing
        Dim Empfaenger As MailAddress = Nothing
        Dim Fehler As String = ""
        Dim EmailWurdeVerschickt As String
        Absender = Nothing
        Try
            ' An invalid sender or recipient address returns at once, before any mail object is
            ' created.
            Absender = New MailAddress(mailfrom)
        Catch ex As Exception
            Return "Absenderadresse: " & vbNewLine & ex.Message
        End Try
        Try
            Empfaenger = New MailAddress(Mailto)
        Catch ex As Exception
            Return "Empfängeradresse: " & vbNewLine & ex.Message
        End Try

        'Email-Kopf
        Dim MailNachricht As MailMessage = New MailMessage(Absender, Empfaenger)
        Dim SMTPClient As SmtpClient = New SmtpClient
        SMTPClient.Host = smtpserver
        Try
            ' The Port setter rejects values of 0 or less, and those fall back to 25.
            SMTPClient.Port = SMTPPort
        Catch ex As Exception
            SMTPClient.Port = 25
        End Try
        ' Credentials are set only when a user name is given; otherwise the client keeps its
        ' default credentials.
        If authuser <> "" Then
            SMTPClient.UseDefaultCredentials = False
            SMTPClient.DeliveryMethod = SmtpDeliveryMethod.Network
            SMTPClient.Credentials = New NetworkCredential(authuser, authpassword)
        End If

        With MailNachricht
            .IsBodyHtml = False
            .Subject = subject
            .Body = mailText

            If IsNothing(bcc) = False Then
                ' BCC addresses are copied into the message one by one.
                For Each BCCemail As Mail.MailAddress In bcc
                    .Bcc.Add(BCCemail)
                Next
            End If


            ' 0, 1 and 2 map to low, normal and high priority; any other value keeps the message's
            ' default, which is normal.
            If prio = 0 Then
                .Priority = MailPriority.Low
            ElseIf prio = 1 Then
                .Priority = MailPriority.Normal
            ElseIf prio = 2 Then
                .Priority = MailPriority.High
            End If

            If Attach <> "" Then
                ' Several attachment paths are separated by "|", and a path that cannot be
                ' attached is skipped without notice.
                arr = Split(Attach, "|")
                For Anhangnummer = 0 To arr.Length - 1
                    Try
                        .Attachments.Add(New Attachment(arr(Anhangnummer)))
                    Catch ex As Exception
                    End Try
                Next Anhangnummer
            End If
        End With
        Try
            ' Send failures, including refused authentication, are caught and turned into the
            ' returned text, with the inner exception's message appended when there is one.
            SMTPClient.Send(MailNachricht)
            EmailWurdeVerschickt = "Mail wurde verschickt."
        Catch ex As Exception
            Fehler = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Fehler &= vbNewLine & ex.InnerException.Message.ToString
            End If
            ' The "auth" test is case-sensitive on the raw message, while the other test works on
            ' its uppercase form. Either one adds a hint to check the credentials.
            If InStr(Fehler, "auth") > 0 Or InStr(Fehler.ToUpper, "OBJEKTINSTANZ") > 0 Then
                EmailWurdeVerschickt = "Fehler beim Email Versand: Bitte prüfen Sie den Auth Benutzername und das Auth Passwort." & vbNewLine & Fehler
            Else
                EmailWurdeVerschickt = "Fehler beim Email Versand: " & vbNewLine & Fehler
            End If
        End Try
        ' Disposing the message also releases the file streams of its attachments.
        MailNachricht.Dispose()
        SMTPClient = Nothing
        Return EmailWurdeVerschickt
    End Function

    ''' <summary>
    ''' Checks a registry value given by its full key name, including the hive, such as a path
    ''' starting with HKEY_CURRENT_USER. A missing key or value gives False. A message box showing
    ''' "ja" or "nein" appears on every call.
    ''' </summary>
    Public Function Registry_IstEintragVorhanden(ByVal Schluessel As String, ByVal EintragName As String) As Boolean

        If Registry.GetValue(Schluessel, EintragName, Nothing) Is Nothing Then
            MsgBox("nein")
            Return False
        Else
            MsgBox("ja")
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sorts a node collection by Text using String.CompareTo, which compares by culture. With
    ''' SortChildNodes, each child level is sorted before its parent level.
    ''' </summary>
    Public Sub SortNodes(ByVal NodesCollection As System.Windows.Forms.TreeNodeCollection, Optional ByVal Ascending As Boolean = True, Optional ByVal SortChildNodes As Boolean = False)
        'Damit wird die Routine aufgerufen: 
        'SortNodes(TreeView3.Nodes,True,True)

        'NodesCollection As TreeNodeCollection - Here drop the collection of the nodes that you wish to sort.
        'Ascending As Boolean - For ascending alphabetical i.e. A-Z set as "True" (if the parameter is left blank this will default to ascending)
        'SortChildNodes As Boolean - define whether you want the child nodes also sorted before their parents relocate (if the parameter is left blank then this will default to false)

        Dim i As Integer
        If SortChildNodes Then
            For i = 0 To NodesCollection.Count - 1
                SortNodes(NodesCollection.Item(i).Nodes, Ascending, SortChildNodes)
            Next i
        End If
        Dim CurrentNode As System.Windows.Forms.TreeNode
        Dim PreviousNode As System.Windows.Forms.TreeNode
        Dim ChangeDepth As Integer
        ' For each position i, the later nodes are compared from the end back towards i, and every
        ' out-of-order pair is swapped, leaving the smallest (or largest) remaining text at i.
        ' Ascending b, c, a: at i = 0, b and a swap, giving a, c, b; at i = 1, c and b swap,
        ' giving a, b, c.
        For i = 0 To NodesCollection.Count - 1
            ChangeDepth = NodesCollection.Count
            ' ChangeDepth counts down from Count - 1 to i. The last pass compares the node with
            ' itself and never swaps.
            While ChangeDepth > i
                ChangeDepth -= 1
                CurrentNode = NodesCollection.Item(i)
                PreviousNode = NodesCollection.Item(ChangeDepth)
                Dim CompareFirst As Integer = CurrentNode.Text.CompareTo(PreviousNode.Text)
                If (Ascending And CompareFirst > 0) _
                    OrElse (Not Ascending And CompareFirst < 0) Then
                    With NodesCollection
                        ' Both nodes are removed, then reinserted lower index first. Inserting at
                        ' i before inserting at ChangeDepth restores the nodes in between to their
                        ' old positions, so ChangeDepth again points at the right slot.
                        .Remove(CurrentNode)
                        .Remove(PreviousNode)
                        .Insert(i, PreviousNode)
                        .Insert(ChangeDepth, CurrentNode)
                    End With
                End If
            End While
        Next
    End Sub

    ''' <summary>
    ''' Streams the response from Quelle into ziel in 1 KB chunks, creating or overwriting the file.
    ''' Any request, network or file error propagates, so the function either returns True or
    ''' throws.
    ''' </summary>
    Public Function DownloadPicture(ByVal Quelle As String, ByVal ziel As String) As Boolean

        Const ChunkSize As Integer = 1024
        Dim IsDownloadOK As Boolean = False

        Dim Req As System.Net.WebRequest
        Dim Res As System.Net.WebResponse

        Req = Net.WebRequest.Create(Quelle)
        Res = Req.GetResponse
        Dim s As Stream = Res.GetResponseStream

        Dim buffer(ChunkSize - 1) As Byte
        Dim Fs As New FileStream(ziel,
                        FileMode.Create, FileAccess.Write)
        Dim BytesRead As Integer

        Do
            BytesRead = s.Read(buffer, 0, buffer.Length)
            If BytesRead > 0 Then
                Fs.Write(buffer, 0, BytesRead)
            End If
        Loop While BytesRead > 0
        s.Close()
        Res.Close()
        Fs.Close()
        IsDownloadOK = True

        Return IsDownloadOK
    End Function

    ''' <summary>
    ''' Compares two bitmaps first by size and then by the SHA-256 digests of their serialised
    ''' bytes. Each bitmap is copied into a new Bitmap, and that copy is what gets serialised. Any
    ''' exception yields False.
    ''' </summary>
    Public Function BitmapsEqual(ByVal Bitmap1 As Bitmap, ByVal Bitmap2 As Bitmap) As Boolean
        Dim Ergebnis As Boolean = False

        Try

            If Bitmap1.Size = Bitmap2.Size Then 'Die Größe der Bitmaps ist auf jeden Fall zuerst zu testen          

                'Die Bitmaps verwandeln
                Dim mConverter As New ImageConverter

                'Die Bitmap in ein Bytearray umwandeln
                Dim Bitmap1Bytes(0) As Byte
                Bitmap1Bytes = mConverter.ConvertTo(New Drawing.Bitmap(Bitmap1), Bitmap1Bytes.GetType)

                Dim Bitmap2Bytes(0) As Byte
                Bitmap2Bytes = mConverter.ConvertTo(New Drawing.Bitmap(Bitmap2), Bitmap2Bytes.GetType)

                'Einen kryptischen Fingerabdruck des Bytearrays berechnen
                Dim Prüfer As New System.Security.Cryptography.SHA256Managed

                Dim Bitmap1Fingerabdruck() As Byte = Prüfer.ComputeHash(Bitmap1Bytes)
                Dim Bitmap2Fingerabdruck() As Byte = Prüfer.ComputeHash(Bitmap2Bytes)

                'Jetzt brauchen wir nur noch die Fingerabdrücke vergleichen - aus Performanzgründen mit For-Schleife

                If Bitmap1Fingerabdruck.Length = Bitmap2Fingerabdruck.Length Then  ' <- Gleiche Länge der Array essentiell, daher erst prüfen!
                    Ergebnis = True 'Wir machen die Annahme das die Fingerabdrücke übereinstimmen
                    ' Byte-by-byte comparison of the two digests; the first difference ends it
                    ' with False.
                    For i = 0 To Bitmap1Fingerabdruck.Length - 1
                        If Bitmap1Fingerabdruck(i) <> Bitmap2Fingerabdruck(i) Then
                            Ergebnis = False
                            Exit For 'Wir brauchen ja nur eine Nicht-Übereinstimmung 
                        End If
                    Next
                End If

                mConverter = Nothing
            End If

        Catch ex As Exception

        End Try

        Return Ergebnis
    End Function

    ''' <summary>
    ''' Maps DBNull and Nothing to the default and everything else to its ToString text, which suits
    ''' database field values.
    ''' </summary>
    Public Function StringNOTDBNull(ByVal obj As Object, Optional ByVal StandardwertWennNull As String = "") As String
        Try
            If IsDBNull(obj) Or IsNothing(obj) Then
                Return StandardwertWennNull
            Else
                Return obj.ToString
            End If
        Catch ex As Exception
            Return StandardwertWennNull
        End Try
    End Function

    ''' <summary>
    ''' Converts a field value to Integer. DBNull, Nothing, "" and anything CInt cannot convert or
    ''' that overflows give the default. CInt parses strings with the current culture and rounds
    ''' halves to even, so "2.5" under a culture that uses "." gives 2.
    ''' </summary>
    Public Function IntegerNotDBNull(ByVal obj As Object, Optional ByVal StandardwertWennNull As Integer = 0) As Integer
        Try

            If IsDBNull(obj) Or IsNothing(obj) = True Then
                Return StandardwertWennNull
            End If

            If TypeOf obj Is String Then
                If CStr(obj) = "" Then
                    Return StandardwertWennNull 'Wenn der Wert genau hier aufhört, dann ist die Routine 3x schneller.
                Else
                    Return CInt(obj)
                End If
            End If

            'Beim Rest müssen wir es ausprobieren
            Return CInt(obj)
        Catch ex As Exception
            Return StandardwertWennNull
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for Double. CDbl parses with the current culture and accepts group separators,
    ''' so "1,5" is 1.5 under a German culture but 15 under a culture that uses "," for grouping.
    ''' </summary>
    Public Function DoubleNOTDBNull(ByVal obj As Object, Optional ByVal StandardwertWennNull As Double = 0.0) As Double
        Try
            If IsDBNull(obj) Or IsNothing(obj) = True Then
                Return StandardwertWennNull
            End If

            If TypeOf obj Is String Then
                If CStr(obj) = "" Then
                    Return StandardwertWennNull 'Wenn der Wert genau hier aufhört, dann ist die Routine 3x schneller.
                Else
                    Return CDbl(obj)
                End If
            End If

            'Beim Rest müssen wir es ausprobieren
            Return CDbl(obj)
        Catch ex As Exception
            Return StandardwertWennNull
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for Date, with the 1900 default; strings are parsed by CDate with the current
    ''' culture.
    ''' </summary>
    Public Function DateNOTDBNull(ByVal obj As Object, Optional ByVal StandardwertWennNull As Date = #1/1/1900#) As Date
        Try
            If IsDBNull(obj) Or IsNothing(obj) Then
                Return StandardwertWennNull
            End If

            If TypeOf obj Is String Then
                If CStr(obj) = "" Then
                    Return StandardwertWennNull 'Wenn der Wert genau hier aufhört, dann ist die Routine 3x schneller.
                Else
                    Return CDate(obj)
                End If
            End If

            'Beim Rest müssen wir es ausprobieren
            Return CDate(obj)


        Catch ex As Exception
            Return StandardwertWennNull
        End Try
    End Function

    ''' <summary>
    ''' Recognises JA, TRUE and 1 as True, and NEIN, FALSE and 0 as False, by their text in any
    ''' letter case; a Boolean True reads as "TRUE". An empty string gives the default. Other values
    ''' go through CBool, where any non-zero number such as "2" is True, and values CBool rejects
    ''' give False rather than the default.
    ''' </summary>
    Public Function BooleanNotDBnull(ByVal obj As Object, Optional ByVal StandardwertWennNull As Boolean = False) As Boolean
        If IsDBNull(obj) Or IsNothing(obj) Then
            Return StandardwertWennNull
        End If

        Try
            If obj.ToString.ToUpper = "JA" Or obj.ToString.ToUpper = "TRUE" Or obj.ToString.ToUpper = "1" Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

        Try
            If obj.ToString.ToUpper = "NEIN" Or obj.ToString.ToUpper = "FALSE" Or obj.ToString.ToUpper = "0" Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try


        Try
            If TypeOf obj Is String Then
                If CStr(obj) = "" Then
                    Return StandardwertWennNull 'Wenn der Wert genau hier aufhört, dann ist die Routine 3x schneller.
                End If
            End If

            Return CBool(obj)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CLng rounds halves to even, so 2.5 becomes 2. DBNull, Nothing and unconvertible values,
    ''' including "", give the default.
    ''' </summary>
    Public Function LongNotDBnull(ByVal obj As Object, Optional ByVal StandardwertWennNull As Long = 0) As Long
        Try
            If IsDBNull(obj) Or IsNothing(obj) Then
                Return StandardwertWennNull
            End If
            Return CLng(obj)
        Catch ex As Exception
            Return StandardwertWennNull
        End Try
    End Function

    ''' <summary>
    ''' Unlike StringNOTDBNull, only Nothing is tested up front. Other values go through CStr, and
    ''' any value it cannot convert falls back to the default.
    ''' </summary>
    Public Function StringNotNothing(ByVal obj As Object, Optional ByVal StandardwertWennNull As String = "") As String
        Try
            If IsNothing(obj) Then
                Return StandardwertWennNull
            Else
                Return CStr(obj)
            End If
        Catch ex As Exception
            Return StandardwertWennNull
        End Try
    End Function


    ''' <summary>
    ''' Converts HTML to RTF through the UI. A WebBrowser renders the HTML, its select-all and copy
    ''' commands put the rendered content on the clipboard, a RichTextBox pastes it, and the RTF is
    ''' read back through the clipboard. This replaces the clipboard content, needs a thread that
    ''' can host these controls and use the clipboard, and returns "" on any failure.
    ''' </summary>
    Public Function GetRTF_from_HTML(ByVal HTMLCode As String) As String

        Dim webfx As New WebBrowser
        Dim rtf As New RichTextBox
        Dim i As Integer = 0
        Dim rtfOut As String = ""

        Try
            ' Clear contents
            rtf.Clear()
            ' Write text
            webfx.DocumentText = HTMLCode

            ' Wait for events to fire and finish loading
            While webfx.DocumentText <> HTMLCode _
            And i < 100
                ' Waits at most 100 rounds of DoEvents plus 1 ms for the document text to load,
                ' then continues whether or not loading has finished.
                Application.DoEvents()
                i += 1
                System.Threading.Thread.Sleep(1)
            End While

            ' Select all
            webfx.Document.ExecCommand("SelectAll", _
            False, System.DBNull.Value)

            ' Copy
            webfx.Document.ExecCommand("Copy", _
            False, System.DBNull.Value)

            ' Paste into the textbox                       
            rtf.Paste()
            ' Get the content of the textbox
            rtf.SelectAll()
            Clipboard.SetText(rtf.SelectedRtf, _
            TextDataFormat.Rtf)
            rtfOut = CStr(Clipboard.GetData("Rich Text Format"))
        Catch ex As Exception

        End Try

        Try
            webfx.Dispose()
        Catch ex As Exception

        End Try

        Try
            webfx = Nothing
        Catch ex As Exception

        End Try
        Try
            rtf.Dispose()
        Catch ex As Exception

        End Try
        Try
            rtf = Nothing
        Catch ex As Exception

        End Try
        Return rtfOut

    End Function

    ''' <summary>
    ''' Replaces every occurrence of SearchStr, and when the replacement is shorter, repeats until
    ''' none is left: "a___b" with "__" replaced by "_" first gives "a__b" and then "a_b". Each
    ''' repeat shortens the text, so the recursion ends. Nothing or empty input returns "", and a
    ''' failing Replace leaves the text unchanged.
    ''' </summary>
    Public Function Replacestr(ByVal textin As String, ByVal SearchStr As String, ByVal Replacement As String) As String
        'Replacement can be nothing if necesscary!
        'To remove all SHeBANGS or something else.
        Dim Temptext As String = ""
        If IsNothing(textin) Then
            Return ""
        End If

        If textin.Length = 0 Then
            Return ""
        End If

        ' Returns the input as it is when SearchStr does not occur.
        If InStr(textin, SearchStr) = 0 Then
            Return textin
        End If

        Try
            textin = Replace(textin, SearchStr, Replacement)
        Catch ex As Exception
        End Try

        Temptext = textin

        If Not IsNothing(Replacement) Then
            If Replacement.Length < SearchStr.Length Then
                If InStr(Temptext, SearchStr) > 0 Then
                    Temptext = Replacestr(Temptext, SearchStr, Replacement)
                End If
            End If
        End If

        Return Temptext

    End Function

    ''' <summary>
    ''' Writes one DataTable as delimited text, one record per line, without quoting fields. It
    ''' returns False, after a log entry or a message box, when the table is missing, has no rows,
    ''' the old file cannot be deleted or the new one cannot be created.
    ''' </summary>
    Public Function ExportDataSet2CSV(ByVal DS As DataSet, ByVal Tabellenname As String, ByVal Trennzeichen As String, ByVal Exportdateiname As String, Optional ByVal mitHeader As Boolean = False) As Boolean
        'Schreibt eine Datatable an sich aus, die Datatable sollte vorher gefüllt sein.
        'Es soll so schnell wie möglich gehen.
        'Deshalb StringBuilder und direkt in Datei schreiben, der Benutzer soll den Fortschritt sehen

        Dim sb As New Text.StringBuilder
        Dim fs As FileStream
        Dim sw As StreamWriter
        Dim obj As DataRow
        Dim TempStr As String = ""
        Dim i As Integer = 0
        Dim n As Integer = 0 'Aktuelle Rekordnummer
        Dim TempString As String = ""
        Dim AnzahlDatensätze As Integer = 0

        ' An empty separator means ",", and the token "{TAB}" means a tab character.
        If Trennzeichen = "" Then Trennzeichen = ","
        If Trennzeichen = "{TAB}" Then Trennzeichen = ControlChars.Tab

        n = 0

        AnzahlDatensätze = 0
        TempStr = ""

        'Gibt es überhaupt die angeforderte Tabelle?
        If IsNothing(DS.Tables(Tabellenname)) Then
            Meldung = "Kann die Tabelle: " & Tabellenname & " im Dataset nicht finden - hier wird abgebrochen."
            Protokoll.WriteErrorEntry(Meldung)
            Return False
        End If

        AnzahlDatensätze = DS.Tables(Tabellenname).Rows.Count
        fs = Nothing

        If AnzahlDatensätze = 0 Then
            MessageBox.Show("Keine Daten zu exportieren - hier wird abgebrochen")
            Return False
        End If

        ' Clears the hard-error mail flag on the shared ProtokollParameter; it is not restored
        ' afterwards.
        ProtokollParameter.EmailNotice_Hard_Error = False
        If File.Exists(Exportdateiname) Then
            Try
                File.Delete(Exportdateiname)
            Catch ex As Exception
                Meldung = "Kann die Datei: " & Exportdateiname & " nicht löschen. (Genaueres im Protokoll)"
                Protokoll.WriteErrorEntry(Meldung & vbNewLine & ex.Message)
                MessageBox.Show(Meldung)
                Return False
            End Try
        End If

        Try
            ' CreateNew can succeed because any old file was deleted above, and FileShare.Read
            ' lets other programs read the file while it is being written.
            fs = New FileStream(Exportdateiname, FileMode.CreateNew, FileAccess.Write, FileShare.Read)
        Catch ex As Exception
            Meldung = "Ein Fehler ist aufgetreten beim Versuch ein Dataset in eine CSV Datei zu exportieren - hier wird abgebrochen. (Siehe Protokoll)"
            Protokoll.WriteErrorEntry(Meldung & vbNewLine & ex.Message)
            MessageBox.Show(Meldung)
            Return False
        End Try

        sw = New StreamWriter(fs)
        ' Flushes after every line, so the file's size reflects the progress as records are
        ' written.
        sw.AutoFlush = True

        If mitHeader = True Then
            Try
                ' Failures of this log entry are ignored, and the export goes on.
                Protokoll.WriteEntry("ExportDataSet2CSV: " & DS.Tables(Tabellenname).Rows.Count.ToString & " Datensätze mit Header in Datei: " & Exportdateiname, 999)
            Catch ex As Exception
            End Try

            'Extrahiert den Header aus dem Dataset
            'Die erste Zeile werden die Spaltennamen
            For i = 0 To DS.Tables(Tabellenname).Columns.Count - 1
                TempString = DS.Tables(Tabellenname).Columns(i).ColumnName
                ' Tabs in column names become spaces.
                TempString = TempString.Replace(vbTab, " ")
                sb.Append(TempString & Trennzeichen)
            Next

            'Entfernt das letzte Trennzeichen.
            sb.Replace(Trennzeichen, "", sb.Length - 1, 1)
            Try
                sw.WriteLine(sb.ToString)
            Catch ex As Exception
                Protokoll.WriteErrorEntry("Fehler bei ExportData2CSV:" & vbNewLine & ex.Message)
                Return False
            End Try


        Else

            Try
                Protokoll.WriteEntry("ExportDataSet2CSV: " & DS.Tables(Tabellenname).Rows.Count.ToString & " Datensätze ohne Header in Datei: " & Exportdateiname, 999)
            Catch ex As Exception
            End Try

        End If

        'Hier beginnt der Zeilenexport
        n = 0
        For Each obj In DS.Tables(Tabellenname).Rows
            n += 1
            TempStr = ""
            For Each obj2 In obj.ItemArray
                ' Each value is trimmed. Separator characters inside it then become "*", or ";"
                ' when "*" is the separator, so a value cannot split the line: with ";" the value
                ' "a;b" is written as "a*b".
                TempString = Trim(StringNOTDBNull(obj2))
                If Trennzeichen = "*" Then
                    TempString = TempString.Replace(Trennzeichen, ";")
                Else
                    TempString = TempString.Replace(Trennzeichen, "*")
                End If
                TempStr &= TempString & Trennzeichen
            Next
            If Len(TempStr) > 0 Then
                ' Drops the separator appended after the last value.
                TempStr = Left(TempStr, Len(TempStr) - 1)
                If Trennzeichen <> vbTab Then TempStr = TempStr.Replace(vbTab, " ")
                ' CR and LF are removed so that each record stays on one line. Double quotes and
                ' apostrophes are doubled.
                TempStr = TempStr.Replace(vbCr, "")
                TempStr = TempStr.Replace(vbLf, "")
                TempStr = TempStr.Replace(vbCrLf, "")
                TempStr = TempStr.Replace("""", """""") 'Anführungszeichen maskieren
                TempStr = TempStr.Replace("'", "''")
            End If
            ' Records whose text is blank after trimming are not written.
            If TempStr.Trim.Length > 0 Then
                Try
                    sw.WriteLine(TempStr)
                Catch ex As Exception
                    Protokoll.WriteErrorEntry("Fehler bei ExportData2CSV:" & vbNewLine & ex.Message)
                    Return False
                End Try
            End If
            ' Logs progress every 10000 records.
            If n Mod 10000 = 0 Then
                Protokoll.WriteEntry(n.ToString & " / " & AnzahlDatensätze.ToString, 999)
            End If
        Next obj

        Protokoll.WriteEntry(n.ToString & " Datensätze bearbeitet.", 999)

        Try
            If Not sw Is Nothing Then
                ' Closing the writer flushes its buffer and closes the underlying FileStream as
                ' well.
                sw.Close()

            End If
        Catch ex As Exception
        End Try

        Try
            If Not fs Is Nothing Then
                fs.Close()

            End If
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Asks for a target file, exports the table with ";" and a header line, and offers to open the
    ''' result with its associated program, with No as the default button. A cancelled dialog leaves
    ''' FileName empty and ends without exporting. The return value is True in every case; success
    ''' and failure are only shown to the user.
    ''' </summary>
    Public Function ExportDataset2CSV_Dialog(ByVal ds As DataSet, ByVal dstable As String) As Boolean

        Dim dia As New SaveFileDialog
        Dim p As New ProcessStartInfo
        Dim result As DialogResult
        ExportDataset2CSV_Dialog = True
        With dia
            .DefaultExt = "csv"
            Try
                .InitialDirectory = "C:\Windows\Temp\"
            Catch ex As Exception
                .InitialDirectory = "C:\"
            End Try
            .Filter = "CSV Dateien (*.csv)|*.csv"
            .Title = "Daten speichern als CSV Datei unter..."
            .ShowDialog()
            If .FileName.Trim = "" Then Exit Function
        End With

        'Datei exportieren
        If ExportDataSet2CSV(ds, dstable, ";", dia.FileName, True) = True Then
            result = MessageBox.Show("Datei öffnen?", "Öffnen?",
            MessageBoxButtons.YesNo, MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2, 0, False)
            If result = DialogResult.Yes Then
                p.FileName = dia.FileName
                p.WindowStyle = ProcessWindowStyle.Normal
                Process.Start(p)
            End If
        Else
            MessageBox.Show("Fehler beim Anlegen der Datei: " & dia.FileName)
        End If

    End Function


    ''' <summary>
    ''' Copies the characters one by one into a SecureString; the source string itself stays in
    ''' memory as ordinary text.
    ''' </summary>
    Public Function ConvertString2SecureString(ByVal Eingabestring As String) As System.Security.SecureString
        Dim secString As New System.Security.SecureString
        Dim c As Char

        For Each c In Eingabestring
            secString.AppendChar(c)
        Next

        Return secString

    End Function

    'RandomNumberGenerator
    ' RandomNumberGenerator(etwaigeLänge, Trennzeichen, alle wieviele Zeichen das Trennzeichen eingefügt werden soll)
    '
    Public Function RandomNumberGenerator(ByVal length As Integer, Optional ByVal Trennzeichen As String = "", Optional ByVal TrennerPosition As Integer = 0) As String
        'Namespace System.Security.Cryptography
        Dim mrng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create

        ' Builds a random string from 62 letters and digits, using four cryptographic random bytes
        ' per character reduced modulo 62. The crypto type is written with its full namespace
        ' because this function's own name would otherwise hide it.
        Dim ReturnString As String = ""
        Dim ReturnInteger As Integer = 0
        Dim Alphabet As String = "abcdefghijklmnopqrstuvwxyzABCEDFGHIJKLMNOPQRSTUVWXYZ1234567890"
        'This string holds all possible values

        For ReturnInteger = 0 To length - 1
            Dim Temparray(3) As Byte
            mrng.GetBytes(Temparray)

            ' The UInt32 taken modulo 62 gives an index from 0 to 61 into Alphabet.
            Dim num As Integer = CInt(BitConverter.ToUInt32(Temparray, 0) Mod 62UI)

            ReturnString &= Alphabet(num)
            If TrennerPosition > 0 Then
                ' A separator follows every TrennerPosition-th character except the last, so
                ' length 8 with position 4 and "-" gives a pattern like "abcd-efgh". The
                ' ReturnInteger > 0 test skips a separator after the very first character, which
                ' matters only for position 1.
                If (ReturnInteger + 1) Mod TrennerPosition = 0 And ReturnInteger > 0 And ReturnInteger + 1 <> length Then
                    ReturnString &= Trennzeichen
                End If
            End If
        Next

        Return ReturnString

    End Function


    ' converts a base64 encoded string to a byte array
    Public Function StringToByteArray(ByRef str As String) As Byte()
        ' Decodes Base64; invalid text throws a FormatException. The ByRef argument is not
        ' changed.
        Return System.Convert.FromBase64String(str)
    End Function

    ' converts a byte array to a base64 encoded string
    Public Function ByteArrayToString(ByRef Barr() As Byte) As String
        Return System.Convert.ToBase64String(Barr)
    End Function

    ' converts text to a byte array
    Public Function TextStringToByteArray(ByRef str As String) As Byte()
        ' Encoding.Default depends on the platform and system settings, so the bytes only
        ' round-trip through ByteArrayToTextString on a machine with the same default encoding.
        Dim encoding As System.Text.Encoding = System.Text.Encoding.Default
        Return encoding.GetBytes(str)
    End Function

    ' converts a byte array to text
    Public Function ByteArrayToTextString(ByRef Barr() As Byte) As String
        Dim encoding As System.Text.Encoding = System.Text.Encoding.Default
        Return encoding.GetString(Barr)
    End Function

    'Text in Binärstring umwandeln und zurück 
    Public Function TextToBinary(ByVal Text As String, Optional ByVal Separator As String = " ") As String
        ' Writes each ASCII byte as eight binary digits followed by Separator, including after the
        ' last byte, so "Hi" gives "01001000 01101001 ". Non-ASCII characters are first encoded as
        ' "?".
        Dim MyOut As New StringBuilder
        Dim Bytes As Byte()
        Dim CurrentByte As Byte

        Bytes = Encoding.ASCII.GetBytes(Text)
        For Each CurrentByte In Bytes
            MyOut.Append(System.Convert.ToString(CurrentByte, 2).PadLeft(8, "0"c))
            MyOut.Append(Separator)
        Next
        Return MyOut.ToString
    End Function

    Public Function BinaryToText(ByVal BinaryText As String) As String
        Dim Cleaned As String
        Dim ByteArray As Byte()

        ' Drops every character other than 0 and 1, so any separator works. 16 digits give two
        ' bytes, and an empty input gives an empty array and an empty string.
        Cleaned = Regex.Replace(BinaryText, "[^01]", "")
        ' The upper bound is the digit count / 8 - 1, rounded by CInt, so the digit count should
        ' be a multiple of 8. 20 digits round up to three bytes, and the third Substring then runs
        ' past the end and throws.
        ReDim ByteArray(CInt(Cleaned.Length / 8 - 1))

        For i As Integer = 0 To ByteArray.Length - 1
            ByteArray(i) = System.Convert.ToByte(Cleaned.Substring(i * 8, 8), 2)
        Next

        Return Encoding.ASCII.GetString(ByteArray)
    End Function

    ''' <summary>
    ''' Reads the whole file into memory, whatever its type; files of 2 GB or more exceed what CInt
    ''' can hold as a length.
    ''' </summary>
    Public Function ConvertImage2ByteArray(ByVal filePath As String) As Byte()
        ' path is the path to the file on the disk
        Dim stream As New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Dim reader As New BinaryReader(stream)
        Dim data As Byte() = reader.ReadBytes(CInt(stream.Length))
        reader.Close()
        stream.Close()
        Return data
    End Function

    ''' <summary>
    ''' Returns the character index in txt nearest to a screen point. The point is converted to
    ''' client coordinates and packed as x + y * 65536 for EM_CHARFROMPOS, and the low 16 bits of
    ''' the answer hold the index. The client point (30, 5) is sent as 327710.
    ''' </summary>
    Public Function TextBoxCursorPos(ByVal txt As TextBox, ByVal X As Single, ByVal Y As Single) As Long
        'Positionsbestimmung in einer Textbox
        Dim pLoc As Point = txt.PointToClient(New Point(X, Y))
        Dim lResult As Long

        lResult = SendMessageLong(txt.Handle, EM_CHARFROMPOS, 0, pLoc.X + pLoc.Y * &H10000) _
                  And &HFFFF&
        Return lResult
    End Function

    ''' <summary>
    ''' Builds a Hashtable from text: "a=1;b=2" with "=" and ";" gives a mapped to 1 and b mapped to
    ''' 2, or the reverse with INvers. Only the first two parts of a line are used. A line without a
    ''' value separator, or with a duplicate key, is logged and skipped, and that includes an empty
    ''' line after a trailing line separator.
    ''' </summary>
    Public Function String2Hash(ByVal Eingabe As String, ByVal Werttrenner As Char, ByVal Zeilentrenner As Char, Optional ByVal INvers As Boolean = False) As Hashtable
        'Soll aus einem String ein Hash erzeugen und diesen zurückgeben.
        Dim ZeileArr As String()
        Dim Werte As String()
        Dim i As Integer = 0
        ' The CurrentCulture comparer makes the keys case-sensitive.
        Dim myhash As New Hashtable(StringComparer.CurrentCulture)
        ZeileArr = Eingabe.Split(Zeilentrenner)

        i = 0
        Werte = Nothing
        myhash.Clear() 'Vorhandene Werte löschen
        For i = 0 To ZeileArr.Length - 1
            Try
                Werte = ZeileArr(i).Split(Werttrenner)
            Catch ex As Exception
                Meldung = "In der Routine: String2Hash ist ein Fehler aufgetreten: " & vbNewLine & ex.Message & vbNewLine & Eingabe
                Protokoll.WriteErrorEntry(Meldung)
            End Try
            Try
                If INvers = False Then
                    myhash.Add(Werte(0), Werte(1))
                Else
                    myhash.Add(Werte(1), Werte(0))
                End If
            Catch ex As Exception
                Meldung = "In der Routine: String2Hash ist ein Fehler aufgetreten: " & vbNewLine & ex.Message & vbNewLine & Eingabe
                Protokoll.WriteErrorEntry(Meldung)
            End Try
        Next

        Return myhash
    End Function

    ''' <summary>
    ''' Converts HTML to plain text through a chain of regex passes. On any exception it logs, shows
    ''' a message and returns the source unchanged.
    ''' </summary>
    Public Function StripHTML(ByVal source As String) As String
        Try
            'Sauberung des HTML Strings 
            Dim result As String
            ' Line breaks and tabs are the control characters vbCr and vbTab, as the regex patterns
            ' "\r" and "\t" below read them. The final passes turn a pair of vbCr into CRLF and
            ' a single vbCr into CRLF as well.
            ' Replace carriage returns with spaces. 
            result = source.Replace(vbCr, " ")
            ' Replace line breaks with spaces. 
            result = result.Replace(vbLf, " ")
            ' Remove step-formatting. 
            result = result.Replace(vbTab, String.Empty)
            ' Remove repeating spaces. 
            result = Regex.Replace(result, "( )+", " ")
            ' Remove the header (prepare first by clearing attributes). 
            result = Regex.Replace(result, "<( )*head([^>])*>", "<head>", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "(<( )*(/)( )*head( )*>)", "</head>", RegexOptions.IgnoreCase)
            ' Line breaks were turned into spaces above, so these .* patterns can span what were
            ' separate lines. Being greedy, they remove everything from the first opening tag to
            ' the last closing tag of that kind.
            result = Regex.Replace(result, "(<head>).*(</head>)", String.Empty, RegexOptions.IgnoreCase)
            ' Remove all scripts (prepare first by clearing attributes). 
            result = Regex.Replace(result, "<( )*script([^>])*>", "<script>", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "(<( )*(/)( )*script( )*>)", "</script>", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "(<script>).*(</script>)", String.Empty, RegexOptions.IgnoreCase)
            ' Remove all styles (prepare first by clearing attributes). 
            result = Regex.Replace(result, "<( )*style([^>])*>", "<style>", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "(<( )*(/)( )*style( )*>)", "</style>", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "(<style>).*(</style>)", String.Empty, RegexOptions.IgnoreCase)
            ' Insert tabs in spaces of <td> tags. 
            result = Regex.Replace(result, "<( )*td([^>])*>", vbTab, RegexOptions.IgnoreCase)
            ' Insert line breaks in places of <BR> and <LI> tags. 
            result = Regex.Replace(result, "<( )*br( )*>", vbCr, RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "<( )*li( )*>", vbCr, RegexOptions.IgnoreCase)
            ' Insert line paragraphs (double line breaks) in place 
            ' if <P>, <DIV> and <TR> tags. 
            result = Regex.Replace(result, "<( )*div([^>])*>", vbCr & vbCr, RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "<( )*tr([^>])*>", vbCr & vbCr, RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "<( )*p([^>])*>", vbCr & vbCr, RegexOptions.IgnoreCase)
            ' Remove any tags that are left. 
            result = Regex.Replace(result, "<[^>]*>", String.Empty, RegexOptions.IgnoreCase)
            ' Replace special characters like &, <, >, " etc. 
            result = Regex.Replace(result, "&nbsp;", " ", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&bull;", " * ", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&lsaquo;", "<", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&rsaquo;", ">", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&trade;", "(tm)", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&frasl;", "/", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&lt;", "<", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&gt;", ">", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&copy;", "(c)", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&reg;", "(r)", RegexOptions.IgnoreCase)
            ' &amp; is decoded after &lt; and &gt;, so "&amp;lt;" ends as the text "&lt;" and not
            ' as "<".
            result = Regex.Replace(result, "&amp;", "&", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&quot;", "´´", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&auml;", "ä", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&ouml;", "ö", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&uuml;", "ü", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&Auml;", "Ä", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&Ouml;", "Ö", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&Uuml;", "Ü", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&szlig;", "ß", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&oslash;", " Durchmesser ", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "&Oslash;", " Durchmesser ", RegexOptions.IgnoreCase)
            ' Remove excessive lines. 
            ' =============================================== 
            ' First replace all \n control characters with \r. 
            result = result.Replace(vbLf, vbCr)
            ' Remove all \r-\r until they go away. 
            result = Regex.Replace(result, "(\r)( )+(\r)", vbCr & vbCr, RegexOptions.IgnoreCase)
            ' Remove all \t-\t until they go away. 
            result = Regex.Replace(result, "(\t)( )+(\t)", vbTab & vbTab, RegexOptions.IgnoreCase)
            ' Remove all \t-\r until they go away. 
            result = Regex.Replace(result, "(\t)( )+(\r)", vbTab & vbCr, RegexOptions.IgnoreCase)
            ' Remove all \r-\t until they go away. 
            result = Regex.Replace(result, "(\r)( )+(\t)", vbCr & vbTab, RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "(\r)(\t)+(\r)", vbCr & vbCr, RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "(\r)(\t)+", vbCr & vbTab, RegexOptions.IgnoreCase)
            ' Finally, remove redundant tabs. 
            Dim SS As String
            SS = StrDup(5, vbTab)
            Dim i As Integer = 0
            Dim max As Integer = result.Length
            ' Tries runs of 5, 6, 7 and more tabs in turn, each replaced by four tabs, with one
            ' pass per character of the text, so the number of passes grows with the text's
            ' length.
            For i = 0 To max
                result = result.Replace(SS, StrDup(4, vbTab))
                SS += vbTab
            Next i
            ' Replacestr makes a single pass here because the replacement is as long as the search
            ' text, so three CRs give a CRLF plus a lone CR for the next line.
            result = Replacestr(result, vbCr & vbCr, vbCrLf)
            result = Regex.Replace(result, "\r(?!\n)", vbCrLf)
            Return result

        Catch ex As Exception
            Meldung = "Fehler beim HTML zu Text konvertieren. " & ex.Message
            Protokoll.WriteEntry("mdlAllgemein StripHTML: " & Meldung, 999)
            MessageBox.Show(Meldung)
            Return source
        End Try

    End Function


    ''' <summary>
    ''' Tests write access by creating and deleting TEST.TXT. An existing file of that name is
    ''' overwritten and then deleted. Any failure returns False.
    ''' </summary>
    Public Function Schreibrechte_in_Ordner(ByVal Ordnername As String) As Boolean
        'Prüft, ob Schreibrechte im Ordner vorhanden sind.
        'Legt eine Datei (Test.txt) an und löscht diese wieder
        If Right(Ordnername, 1) <> "\" Then Ordnername = Ordnername & "\"

        Try
            Dim TempFileinfo As New System.IO.FileInfo(Ordnername & "TEST.TXT")
            TempFileinfo.Create().Close()
            TempFileinfo.Delete()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces \ / : ? * ^ " &lt; &gt; and | with sChar, which by default removes them, so
    ''' "a:b*c.txt" gives "abc.txt".
    ''' </summary>
    Public Function CleanFilename(ByVal sFilename As String, Optional ByVal sChar As String = "") As String
        ' Control the file name string and return a file
        ' name string without any characters not allowed by Windows
        ' - Filename and extension are better treated separately
        ' */\:*?"<>|
        ' Default return character is empty string ""

        CleanFilename = Regex.Replace(sFilename, "[\\/:?*^""<>|]", sChar)

    End Function

    '==================================================================
    'Checks whether a string contains only a list of valid characters
    Public Function CheckForInvalidChars(ByVal txt As String, _
    ByVal validChars As String, ByVal ReplaceChar As Char) As String
        ' Each character of txt that is not in validChars is replaced by ReplaceChar everywhere in
        ' the result, so "a-b" with the valid characters "ab" and "_" gives "a_b".
        Dim newtxt As String = txt

        For i As Integer = 0 To txt.Length - 1
            If validChars.Contains(txt(i)) = False Then
                'Invalid character found
                newtxt = newtxt.Replace(txt(i), ReplaceChar)
            End If
        Next

        Return newtxt
    End Function

    ''' <summary>
    ''' Scales an image to fit inside MaxBreite x Maxhöhe, keeping the aspect ratio, and writes it
    ''' in the format given by the source extension: .jpg and .jpeg, .png, .gif and .bmp by name,
    ''' any other in the source's own format. Qualität is the JPEG quality from 0 to 100 and applies
    ''' only to .jpg and .jpeg. An empty Zieldatei, or one equal to Quelldatei, replaces the source.
    ''' </summary>
    Public Sub ResizePicture(ByVal Quelldatei As String, ByVal Zieldatei As String, ByVal MaxBreite As Integer, ByVal Maxhöhe As Integer, Optional ByVal Qualität As Integer = 100, Optional ByVal Upscale As Boolean = False)

        'Es wird ein Thumbnail von Originalgröße erzeugt (thumb_images)
        'Quelle:    Bildname.jpg/.jpeg/.png/.bmp/.tiff/.gif
        'Ziel     > Es wird eine 2. Datei mit nachfolgender Aufstellung erzeugt: Bildname.jpg
        'Namespace System.drawing.imaging


        Dim ratio As Double
        Dim imgExt As String
        Dim g As Graphics
        Dim outWidth As Integer
        Dim outHeight As Integer
        Dim Overwrite As Boolean = False
        ' The source extension decides the output format; it is lowercased, so ".JPG" counts as
        ' JPEG.
        imgExt = LCase(System.IO.Path.GetExtension(Quelldatei))
        Dim w1 As Double = 0
        Dim h1 As Double = 0
        ' Every call is logged with the source and target names.
        Protokoll.WriteEntry("ResizePicture: aufgerufen: Quelldatei / Zieldatei: " & Quelldatei & " / " & Zieldatei, 999)

        'Quell und Zieldatei überprüfen - wenn identisch dann wird die Quelldatei überschrieben
        If Zieldatei = "" Or Zieldatei = Quelldatei Then
            ' Overwrite mode writes to Quelldatei.tmp, then deletes the source and renames the new
            ' file, because Image.FromFile keeps the source file locked until the image is
            ' disposed.
            Zieldatei = Quelldatei & ".tmp"
            Overwrite = True
            Protokoll.WriteEntry("ResizePicture: Zieldatei und Quelldatei sind identisch.", 999)
        End If

        Dim myImageCodecInfo As ImageCodecInfo
        Dim myEncoderParameters As EncoderParameters
        myImageCodecInfo = GetEncoderInfo("image/jpeg")

        'Params
        myEncoderParameters = New EncoderParameters(1)
        ' The quality setting reaches only the JPEG encoder; the other formats are saved without
        ' these parameters.
        myEncoderParameters.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, Qualität)
        Dim original As System.Drawing.Image = System.Drawing.Image.FromFile(Quelldatei, True)

        'Get Height & Width of uploaded picture
        h1 = Maxhöhe / original.Height
        w1 = MaxBreite / original.Width

        ' Uses the smaller of the two scale factors so the result fits both limits: 4000 x 3000
        ' into 800 x 800 gives 0.2 for the width and 0.267 for the height, so 0.2 is used and the
        ' output is 800 x 600.
        If h1 > w1 Then
            ratio = w1
        Else
            ratio = h1
        End If

        ' Without Upscale, an image already within the limits keeps its size. In overwrite mode
        ' nothing is written and the source stays untouched; otherwise the image is re-encoded at
        ' its original size into Zieldatei.
        If Not Upscale And ratio >= 1 Then
            If Overwrite = True Then GoTo Original_freigeben 'Wenn es keine Größenveränderung gibt und das Vorschaubild 1:1 ins Upload-Verzeichnis kopiert werden soll, dann abbrechen
            outWidth = original.Width
            outHeight = original.Height
        Else
            outWidth = CInt(original.Width * ratio)
            outHeight = CInt(original.Height * ratio)
        End If

        Dim thumbnail As Bitmap
        thumbnail = New Bitmap(outWidth, outHeight)

        g = Graphics.FromImage(thumbnail)

        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        ' Draws the whole original into the new bitmap's size using high-quality bicubic
        ' interpolation.
        g.DrawImage(original, 0, 0, outWidth, outHeight)

        'Save thumbnail
        If imgExt = ".jpg" Or imgExt = ".jpeg" Then
            ' JPEG output uses the quality parameter; PNG, GIF and BMP use their default encoders,
            ' and any other extension reuses the original's own format.
            thumbnail.Save(Zieldatei, myImageCodecInfo, myEncoderParameters)
        ElseIf imgExt = ".png" Then
            thumbnail.Save(Zieldatei, ImageFormat.Png)
        ElseIf imgExt = ".gif" Then
            thumbnail.Save(Zieldatei, ImageFormat.Gif)
        ElseIf imgExt = ".bmp" Then
            thumbnail.Save(Zieldatei, ImageFormat.Bmp)
        Else
            thumbnail.Save(Zieldatei, original.RawFormat)
        End If

        'Wenn Quelle und Ziel identisch sind
        If Overwrite = True Then

            Try
                thumbnail.Dispose()
            Catch ex As Exception

            End Try

            Try
                ' original must be disposed before Kill, because the file lock lasts until then.
                original.Dispose()
            Catch ex As Exception

            End Try

            Try
                Kill(Quelldatei)
            Catch ex As Exception
                Meldung = "Es ist ein Fehler aufgetreten beim Versuch die Datei: " & Quelldatei & " zu löschen. Die Fehlermeldung lautet: " & vbCrLf & ex.Message
                Protokoll.WriteEntry("ResizePicture: " & Meldung, 999)
            End Try

            Try
                ' If the delete failed, the move fails as well because the target name still
                ' exists, and Quelldatei.tmp remains. Both failures are only logged.
                IO.File.Move(Zieldatei, Quelldatei)
            Catch ex As Exception
                Meldung = "Es ist ein Fehler aufgetreten beim Versuch das Bild: " & Zieldatei & " umzubenennen in den Dateinamen: " & Quelldatei & vbCrLf & "Die Fehlermeldung lautet: " & ex.Message
                Protokoll.WriteEntry("ResizePicture:" & Meldung, 999)
            End Try

        End If

        Try
            thumbnail.Dispose()
        Catch ex As Exception

        End Try

        Try
            thumbnail = Nothing

        Catch ex As Exception

        End Try

        Try
            g.Dispose()
        Catch ex As Exception

        End Try

        Try
            g = Nothing
        Catch ex As Exception

        End Try
' Target of the GoTo above; on that path g and thumbnail are never created.
Original_freigeben:
        Try
            original.Dispose()
        Catch ex As Exception

        End Try
        Try
            original = Nothing
        Catch ex As Exception

        End Try

        Try
            myImageCodecInfo = Nothing
        Catch ex As Exception

        End Try

        Try
            myEncoderParameters.Dispose()
        Catch ex As Exception

        End Try

        Try
            myEncoderParameters = Nothing
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Matches the Name property of open forms, ignoring case; neither the caption nor the type
    ''' name counts. An exception during the enumeration gives False.
    ''' </summary>
    Public Function FormIsLoaded(ByVal Formname As String) As Boolean
        FormIsLoaded = False
        Try
            For Each ofrm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                If ofrm.Name.ToUpper = Formname.ToUpper Then
                    Return True
                End If
            Next
        Catch ex As Exception
        End Try

    End Function

    Public Function FormCloseifLoaded(ByVal Formname As String) As Boolean
        FormCloseifLoaded = False
        ' Close can remove the form from OpenForms, so returning right away keeps the loop from
        ' enumerating a changed collection.
        For Each ofrm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
            If ofrm.Name.ToUpper = Formname.ToUpper Then
                ofrm.Close() : Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Tests only whether a form with this name is open, exactly as FormIsLoaded does but without
    ''' its exception handling; the Visible property is not read.
    ''' </summary>
    Public Function FormIsVisible(ByVal Formname As String) As Boolean
        FormIsVisible = False
        For Each ofrm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
            If ofrm.Name.ToUpper = Formname.ToUpper Then
                Return True
            End If
        Next
    End Function


    ' =========================================================================================
    '   Retrieve all filnames within given path (matching to pattern).
    ' =========================================================================================
    Public Function GetAllFilenamesInPath(ByVal path As String, ByVal pattern As String, ByRef arr As ArrayList, Optional ByVal Rekursiv As Boolean = True) As Boolean

        ' Appends the matching files of path, and with Rekursiv those of every subfolder,
        ' depth-first to the caller's arr. The return value covers only this level, because the
        ' result of each recursive call is ignored.
        GetAllFilenamesInPath = True
        Dim Unterpfad As String

        Try
            ' First, process all the files directly under this folder.
            arr.AddRange(System.IO.Directory.GetFiles(path, pattern))
            If Rekursiv = True Then
                ' Second, process all of the subdirectories under this folder.
                For Each Unterpfad In System.IO.Directory.GetDirectories(path)
                    GetAllFilenamesInPath(Unterpfad, pattern, arr, True)
                    ' DoEvents runs during the walk to keep the UI responsive, and is skipped
                    ' whenever the count is a multiple of 4.
                    If arr.Count Mod 4 <> 0 Then
                        System.Windows.Forms.Application.DoEvents() 'Kein ruckeln mehr in der Anzeige...
                    End If
                Next
            End If

        Catch ex As Exception
            GetAllFilenamesInPath = False
            ' Only for a last DLL error of 53 is the message logged and shown; every other failure
            ' returns False silently.
            If Err.LastDllError = 53 Then
                Meldung = "Die Verbindung zu dem Ordner " & vbCrLf & path & vbCrLf & " kann nicht hergestellt werden." & vbCrLf
                Meldung &= "Die Routine wird abgebrochen."
                Protokoll.WriteEntry("mdlAllgemein GetAllFilenamesinPath: " & Meldung, 999)
                MessageBox.Show(Meldung, "KEINE VERBINDUNG", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            End If
        End Try
    End Function

    Public Sub Protokollordneröffnen()
        Dim objProcessStartinfo As New ProcessStartInfo
        Try
            ' Starts the folder path CommonAppDataFolder\Protokoll as a process; any error is
            ' ignored.
            objProcessStartinfo.FileName() = CommonAppDataFolder & "\Protokoll"
            objProcessStartinfo.WindowStyle() = ProcessWindowStyle.Normal
            Process.Start(objProcessStartinfo)
        Catch ex As Exception
        End Try
    End Sub

    '   ===========================================================================
    '   Print a PDF file, with a timeout
    '   ===========================================================================
    Public Function PrintPDF(ByVal PDFFile As String, ByVal Printername As String, ByVal Timeout As Integer) As Integer

        ' An empty printer name means the default printer, read from a new PrinterSettings.
        If Printername.Trim.Length = 0 Then
            'Standarddrucker verwenden
            Dim PrinterSettings As System.Drawing.Printing.PrinterSettings = New System.Drawing.Printing.PrinterSettings
            Printername = PrinterSettings.PrinterName
        End If

        Dim myProcess As Process
        myProcess = New Process
        myProcess.EnableRaisingEvents = True
        myProcess.StartInfo.FileName = PDFFile
        myProcess.StartInfo.Arguments = ControlChars.Quote & Printername & ControlChars.Quote
        ' The PrintTo verb hands the file and the quoted printer name to the print command
        ' registered for the file type. A missing registration makes Start throw to the caller.
        myProcess.StartInfo.Verb = "PrintTo"
        myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
        myProcess.StartInfo.CreateNoWindow = True

        myProcess.Start()

        ' Polls once per second for up to Timeout seconds, then kills the process if it is still
        ' running. The function returns 0 in every case, whether printing finished or not.
        While Timeout > 0 AndAlso myProcess.HasExited = False
            Threading.Thread.Sleep(1000)
            Timeout -= 1
        End While

        If myProcess.HasExited = False Then
            myProcess.Kill()
        End If

        myProcess.Close()

        Return 0 'Erfolg
    End Function

    Public Function PrintPDF(ByVal PDFFile As String) As Integer
        ' Default printer with a 60-second timeout.
        Return PrintPDF(PDFFile, "", 60)
    End Function

    Public Function PrintPDF(ByVal PDFFile As String, ByVal Timeout As Integer) As Integer
        ' Default printer with a timeout in seconds chosen by the caller.
        Return PrintPDF(PDFFile, "", Timeout)
    End Function

    'MailSyntax anpassen
    Private Function SetEmailSyntax(ByVal str1 As String) As String
        ' Percent-encodes text for a mail link. "%" must be encoded first, or the "%" of every
        ' later code would be encoded again. CRLF is handled before a lone CR so that each line
        ' break becomes a single "%0A"; umlauts and ß get their single-byte Latin-1 codes.
        str1 = Replacestr(str1, "%", "%25")
        str1 = Replacestr(str1, vbCrLf, "%0A")
        str1 = Replacestr(str1, vbCr, "%0A")
        str1 = Replacestr(str1, " ", "%20")
        str1 = Replacestr(str1, "!", "%21")
        str1 = Replacestr(str1, "#", "%23")
        str1 = Replacestr(str1, "*", "%2A")
        str1 = Replacestr(str1, "/", "%2F")
        str1 = Replacestr(str1, "?", "%3F")
        str1 = Replacestr(str1, "Ä", "%C4")
        str1 = Replacestr(str1, "Ö", "%D6")
        str1 = Replacestr(str1, "Ü", "%DC")
        str1 = Replacestr(str1, "ß", "%DF")
        str1 = Replacestr(str1, "ä", "%E4")
        str1 = Replacestr(str1, "ö", "%F6")
        str1 = Replacestr(str1, "ü", "%FC")
        Return str1
    End Function

    Public Function ReadTextFiletoString(ByVal TExtdateiname As String) As String
        ' Returns "" when CheckFileinUse reports a lock. A missing file passes that check, and the
        ' StreamReader then throws to the caller.
        If CheckFileinUse(TExtdateiname) = False Then

            Dim sr As New System.IO.StreamReader(TExtdateiname)
            Dim inhalt As String = sr.ReadToEnd()
            sr.Close()
            Return inhalt
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Unlike FileinUse, it checks for existence first, so a missing file returns False without
    ''' being created.
    ''' </summary>
    Public Function CheckFileinUse(ByVal Dateiname As String) As Boolean

        Dim iFile As Integer
        Dim Ergebnis As Boolean = False
        iFile = FreeFile()

        If System.IO.File.Exists(Dateiname) = True Then
            Try
                Microsoft.VisualBasic.FileOpen(iFile, Dateiname, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
            Catch ex As Exception
                'Problem mit der Datei, Datei gesperrt oder nicht öffenbar.
                'Is not able to open the file - maybe the file has a lock on it.
                Ergebnis = True
            Finally
                FileClose(iFile)
            End Try
        End If

        Return Ergebnis
    End Function

    ''' <summary>
    ''' Looks for the database engine key under HKEY_LOCAL_MACHINE, in the native and in the 32-bit
    ''' Wow6432Node view, and returns True when either key opens. Otherwise it copies a download
    ''' link to the clipboard, explains the missing component in a message box, opens the download
    ''' page in the default browser, and returns False.
    ''' </summary>
    Public Function DataAccessConnectivityIsInstalled() As Boolean
        Dim ln As String = ""
        Dim Schlüssel As Microsoft.Win32.RegistryKey = Nothing

        ln = "SOFTWARE\Microsoft\Office\12.0\Access Connectivity Engine\Engines\ACE"
        Try
            ' A registry error while opening the key counts as not found.
            Schlüssel = My.Computer.Registry.LocalMachine.OpenSubKey(ln)
        Catch ex As Exception
            Schlüssel = Nothing
        End Try
        If Not IsNothing(Schlüssel) Then Return True

        ln = "SOFTWARE\Wow6432Node\Microsoft\Office\12.0\Access Connectivity Engine\Engines\ACE"
        Try
            Schlüssel = My.Computer.Registry.LocalMachine.OpenSubKey(ln)
        Catch ex As Exception
            Schlüssel = Nothing
        End Try
        If Not IsNothing(Schlüssel) Then Return True

        Try
            Clipboard.SetText("https://goo.gl/66yZR")
        Catch ex As Exception
        End Try
        Meldung = "Die notwendige Komponente zum Einlesen von Office 2007/2010 Dateiformaten wurde nicht gefunden." & vbCrLf
        Meldung += "Bitte laden Sie die Komponente unter folgender Adresse herunter und installieren Sie diese: " & vbCrLf & vbCrLf
        Meldung += "https://www.microsoft.com/de-DE/download/details.aspx?id=23734" & vbCrLf & vbCrLf
        Meldung += "oder" & vbCrLf
        Meldung += "https://www.microsoft.com/de-ch/download/details.aspx?id=13255" & vbCrLf
        Meldung += "Beim Bestätigen wird sich der Standardinternetbrowser öffnen." & vbCrLf
        Meldung += "Der Link steht auch in der Zwischenablage zur Verfügung."
        MessageBox.Show(Meldung, "Office 2007/2010 Konverter fehlt...",
                   MessageBoxButtons.OK, MessageBoxIcon.Error,
                   MessageBoxDefaultButton.Button1, 0, False)

        Try
            Process.Start("https://www.microsoft.com/de-DE/download/details.aspx?id=23734")
        Catch ex As Exception
            Meldung = "Ein Fehler ist aufgetreten: " & ex.Message & vbCrLf
            MessageBox.Show(Meldung, "Fehler",
                       MessageBoxButtons.OK, MessageBoxIcon.Error,
                       MessageBoxDefaultButton.Button1, 0, False)
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Joins the items with Trenner between them and none after the last. It counts positions, so
    ''' duplicate items do not matter: a, b, c with "," give "a,b,c", and an empty list gives "".
    ''' </summary>
    Public Function ListOf2String(ByVal Liste As List(Of String), ByVal Trenner As Char) As String
        'Wandelt eine Liste von Strings in einen String - abgetrennt durch das Trennzeichen
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer = 0

        For Each z In Liste
            sb.Append(z)
            i += 1
            If i <> Liste.Count And Trenner <> "" Then
                sb.Append(Trenner)
            End If

        Next

        Return sb.ToString

    End Function

    'Gridview speichern - Aktuell nur Spalten -Reihenfolge und Spaltenbreite werden ermittelt und als Zeichenkette zurückgegeben.
    Public Function DGV_SaveColumnLayoutOrder(ByVal dgv As DataGridView) As String

        ' Writes "DisplayIndex/Width$" for each column in Columns order. If the grid is sorted, it
        ' then adds "|name|order" with SortOrder as a number (1 ascending, 2 descending). Two
        ' columns with an ascending sort give "1/100$0/80$|Name|1". DGV_LoadColumnLayoutOrder
        ' reads this back.
        Dim Ergebnis As String = String.Empty
        Dim i As Integer = 0

        For i = 0 To dgv.Columns.Count - 1
            Ergebnis &= dgv.Columns(i).DisplayIndex.ToString
            Ergebnis &= "/"
            Ergebnis &= dgv.Columns(i).Width.ToString
            Ergebnis &= "$"
        Next

        'Sortierspalte und Sortierreihenfolge ermitteln
        If Not IsNothing(dgv.SortedColumn) Then
            Try
                ' Concatenating the SortOrder enum writes its numeric value.
                Ergebnis &= "|" & dgv.SortedColumn.Name & "|" & dgv.SortOrder
            Catch ex As Exception
            End Try
        End If

        Return Ergebnis

    End Function

    'Gridview speichern - Aktuell nur Spalten -Reihenfolge und Spaltenbreite werden ermittelt und als Zeichenkette zurückgegeben.
    Public Function DGV_SaveColumnLayoutOrder_ColumnName(ByVal dgv As DataGridView) As String

        ' Writes "Name/DisplayIndex/Width$" for each column, with no sort part.
        ' DGV_LoadColumnLayoutOrder_Columnname reads this back by column name, so it survives
        ' added or reordered columns.
        Dim Ergebnis As String = String.Empty
        Dim i As Integer = 0

        For i = 0 To dgv.Columns.Count - 1
            Ergebnis &= dgv.Columns(i).Name
            Ergebnis &= "/"
            Ergebnis &= dgv.Columns(i).DisplayIndex.ToString
            Ergebnis &= "/"
            Ergebnis &= dgv.Columns(i).Width.ToString
            Ergebnis &= "$"
        Next

        Return Ergebnis

    End Function

    ''' <summary>
    ''' Applies the entries by the column name stored in each one, taking one entry per grid column
    ''' in string order. Missing, extra or malformed entries are skipped through the empty catches.
    ''' The sort part after "|" is split off, but no sort is applied. Returns "" in every case.
    ''' </summary>
    Public Function DGV_LoadColumnLayoutOrder_Columnname(ByVal dgv As DataGridView, ByVal Eingabestring As String) As String
        Dim sortstring As String = ""
        Dim sorted() As String = Nothing
        Dim Eingabestr As String() = Nothing
        If InStr(Eingabestring, "|") > 0 Then
            sortstring = Mid(Eingabestring, InStr(Eingabestring, "|") + 1)
            Eingabestring = Left(Eingabestring, InStr(Eingabestring, "|"))
            sorted = sortstring.Split("|"c)
        End If
        Eingabestr = Eingabestring.Split("$"c)

        Dim str() As String = Nothing
        Dim i As Integer = 0

        For i = 0 To dgv.Columns.Count - 1
            str = Nothing
            Try
                str = Eingabestr(i).Split("/"c)
            Catch ex As Exception
            End Try
            Try
                ' str(0) is the column name, str(1) the display index and str(2) the width. Each
                ' property is tried separately, so one bad value does not block the other.
                dgv.Columns(str(0)).DisplayIndex = CInt(str(1))
            Catch ex As Exception
            End Try
            Try
                dgv.Columns(str(0)).Width = CInt(str(2))
            Catch ex As Exception
            End Try
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Applies entry i to column i, so the grid must have the same columns as when the string was
    ''' saved, and malformed entries are skipped. A stored order of 1 or 2 then sorts ascending or
    ''' descending by the named column, while order 0 sorts nothing.
    ''' </summary>
    Public Function DGV_LoadColumnLayoutOrder(ByVal dgv As DataGridView, ByVal Eingabestring As String) As String
        Dim sortstring As String = ""
        Dim sorted() As String = Nothing
        Dim Eingabestr As String() = Nothing
        If InStr(Eingabestring, "|") > 0 Then
            sortstring = Mid(Eingabestring, InStr(Eingabestring, "|") + 1)
            ' Left with the position minus 1 drops the "|" itself, leaving only the column
            ' entries.
            Eingabestring = Left(Eingabestring, InStr(Eingabestring, "|") - 1)
            sorted = sortstring.Split("|"c)
        End If
        Eingabestr = Eingabestring.Split("$"c)
        Dim i As Integer = 0
        Dim str() As String = Nothing
        For i = 0 To dgv.Columns.Count - 1
            str = Nothing
            Try
                str = Eingabestr(i).Split("/"c)
            Catch ex As Exception
            End Try
            Try
                dgv.Columns(i).DisplayIndex = CInt(str(0))
            Catch ex As Exception
            End Try
            Try
                dgv.Columns(i).Width = CInt(str(1))
            Catch ex As Exception
            End Try

        Next

        If sortstring <> "" Then
            Try
                ' sorted(0) is the column name and sorted(1) the SortOrder number written by
                ' DGV_SaveColumnLayoutOrder.
                Select Case sorted(1)
                    Case "1"
                        dgv.Sort(dgv.Columns(sorted(0)), System.ComponentModel.ListSortDirection.Ascending)
                    Case "2"
                        dgv.Sort(dgv.Columns(sorted(0)), System.ComponentModel.ListSortDirection.Descending)
                End Select
            Catch ex As Exception
            End Try
        End If

        Return ""

    End Function

    ''' <summary>
    ''' MD5 of the file's content, returned as uppercase hex or as Base64.
    ''' </summary>
    Public Function ComputeMD5Hash_of_file(ByVal fileName As String, Optional ByVal bitbase64 As Boolean = False) As String
        Return ComputeHash_of_File(fileName, New MD5CryptoServiceProvider, bitbase64)
    End Function

    ''' <summary>
    ''' SHA-1 of the file's content, returned as uppercase hex or as Base64.
    ''' </summary>
    Public Function ComputeSHA1Hash_of_File(ByVal fileName As String, Optional ByVal bitbase64 As Boolean = False) As String
        Return ComputeHash_of_File(fileName, New SHA1CryptoServiceProvider, bitbase64)
    End Function

    ''' <summary>
    ''' Hashes the whole file stream. Hex output comes from BitConverter with its dashes removed, so
    ''' the bytes AB and 01 give "AB01". The Finally closes the file even when hashing throws.
    ''' </summary>
    Public Function ComputeHash_of_File(ByVal fileName As String, ByVal hashAlgorithm As HashAlgorithm, ByVal bitbase64 As Boolean) As String

        Dim fs As FileStream = File.OpenRead(fileName)
        Try
            Dim hash() As Byte = hashAlgorithm.ComputeHash(fs)
            If bitbase64 = True Then
                Return System.Convert.ToBase64String(hash).Replace("-", "")
            Else
                Return BitConverter.ToString(hash).Replace("-", "")
            End If
        Finally
            fs.Close()
        End Try

    End Function

    ''' <summary>
    ''' Turns text into a portable file name. Reserved and some punctuation characters are removed,
    ''' umlauts and a few symbols are spelled out, spaces become "_", runs of underscores collapse,
    ''' and any remaining character outside 0-9, A-Z, a-z, "_", "." and "-" becomes "-". "Bär &amp;
    ''' Öl (2).txt" gives "Baer_OEl_2.txt".
    ''' </summary>
    Public Function DateinameKorrektur(ByVal Dateiname As String) As String
        Dim i As Integer = 0
        Dateiname = Dateiname.Replace("/", "")
        Dateiname = Dateiname.Replace("\", "")
        Dateiname = Dateiname.Replace(":", "")
        Dateiname = Dateiname.Replace("*", "")
        Dateiname = Dateiname.Replace("?", "")
        Dateiname = Dateiname.Replace("""", "")
        Dateiname = Dateiname.Replace("<", "")
        Dateiname = Dateiname.Replace(">", "")
        Dateiname = Dateiname.Replace("|", "")
        Dateiname = Dateiname.Replace("(", "")
        Dateiname = Dateiname.Replace(")", "")
        Dateiname = Dateiname.Replace(",", "")
        Dateiname = Dateiname.Replace("+", "") 'Wird im Suchstring von Google als Leerzeichen interpretiert
        Dateiname = Dateiname.Replace("&", "")
        Dateiname = Dateiname.Replace(vbCr, "")
        Dateiname = Dateiname.Replace(vbLf, "")
        Dateiname = Dateiname.Replace("ü", "ue")
        Dateiname = Dateiname.Replace("ö", "oe")
        Dateiname = Dateiname.Replace("ä", "ae")
        Dateiname = Dateiname.Replace("Ü", "UE")
        Dateiname = Dateiname.Replace("Ö", "OE")
        Dateiname = Dateiname.Replace("Ä", "AE")
        Dateiname = Dateiname.Replace("ß", "ss")
        Dateiname = Dateiname.Replace("²", "2")
        Dateiname = Dateiname.Replace("³", "3")
        Dateiname = Dateiname.Replace("µ", "micro")
        Dateiname = Dateiname.Replace("'", "")
        Dateiname = Dateiname.Replace(" ", "_")
        ' Replacestr repeats until no double underscore is left, so any run of underscores
        ' collapses to one.
        Dateiname = Replacestr(Dateiname, "__", "_")
        Dim strstr1 As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_.-"
        Dim strstr2 As String = ""
        ' Every replacement keeps the length, so the Mid positions stay valid even though
        ' Dateiname changes inside the loop.
        For i = 1 To Len(Dateiname)
            strstr2 = Mid(Dateiname, i, 1)
            If InStr(strstr1, strstr2) = 0 Then
                Dateiname = Dateiname.Replace(strstr2, "-")
            End If
        Next
        Return Dateiname
    End Function



    'der normale VB.NET-Befehl mit zu erwartender Zeitersparnis durch Split und Join bräuchte
    'fast genau so lange

    Dim SplitTeile() As String
    ''' <summary>
    ''' Cuts Text into pieces of NumChars characters, the last one possibly shorter: "abcdefg" with
    ''' 3 gives "abc", "def" and "g", which is (7 - 1) \ 3 + 1 = 3 elements. A NumChars of 0 or less
    ''' counts as 1. Text no longer than NumChars gives one element, and empty text gives Split's
    ''' single empty string. The result is held in the module field SplitTeile.
    ''' </summary>
    Public Function SplitEvery(ByRef Text As String, ByVal NumChars As Integer) As String()
        'Text wird in Stücken von NumChars in eine Array aufgeteilt
        Dim i As Integer, j As Integer
        Dim count As Integer = Len(Text)

        If (NumChars <= 0) Then NumChars = 1
        If count > NumChars Then
            ' Sizes the array to the number of pieces; the upper bound is (count - 1) \ NumChars.
            ReDim Preserve SplitTeile((count - 1) \ NumChars)
            For i = 1 To count Step NumChars
                ' Mid takes up to NumChars characters from position i, so the last piece takes
                ' whatever remains.
                SplitTeile(j) = Mid(Text, i, NumChars)
                j += 1
            Next
        ElseIf (count > 0) Then
            ReDim SplitTeile(0)
            SplitTeile(0) = Text
        Else
            SplitTeile = Split(Nothing)
        End If
        Return SplitTeile
    End Function


    ''' <summary>
    ''' Highlights the input control that has focus in yellow and resets its colour when focus
    ''' leaves.
    ''' </summary>
    Public Class MyBackGroundColors
        ''' <summary>
        ''' Attaches the Enter and Leave handlers to every control below parentCtr except Buttons,
        ''' GroupBoxes and Panels, which are still walked when they have children. The loop variable
        ''' ctl is the module field of that name.
        ''' </summary>
        Public Sub doSet(ByVal parentCtr As Control)
            For Each ctl In parentCtr.Controls
                If Not TypeOf ctl Is Button And Not TypeOf ctl Is GroupBox And Not TypeOf ctl Is Panel Then
                    AddHandler ctl.Leave, AddressOf meLeave
                    AddHandler ctl.Enter, AddressOf meEnter
                    doSet(ctl)
                End If
                If ctl.HasChildren Then
                    doSet(ctl)
                End If
            Next
        End Sub

        Private Sub meLeave(ByVal sender As Object, ByVal e As EventArgs)
            Dim ctlTemp As Control = CType(sender, Control)
            ' Color.Empty makes the control take its parent's background colour again.
            ctlTemp.BackColor = Color.Empty
        End Sub

        Private Sub meEnter(ByVal sender As Object, ByVal e As EventArgs)
            Dim ctlTemp As Control = CType(sender, Control)
            ctlTemp.BackColor = Color.Yellow
        End Sub

    End Class

    ''' <summary>
    ''' Grid column whose cells are edited through a date picker; its cell template is a
    ''' CalendarCell.
    ''' </summary>
    Public Class CalendarColumn
        Inherits DataGridViewColumn

        Public Sub New()
            MyBase.New(New CalendarCell())
        End Sub

        Public Overrides Property CellTemplate() As DataGridViewCell
            Get
                Return MyBase.CellTemplate
            End Get
            Set(ByVal value As DataGridViewCell)
                ' Rejects any template that is not a CalendarCell, so every cell in the column
                ' edits through CalendarEditingControl.
                If value IsNot Nothing AndAlso Not GetType(CalendarCell).IsAssignableFrom(value.[GetType]()) Then
                    Throw New InvalidCastException("Must be a CalendarCell")
                End If
                MyBase.CellTemplate = value
            End Set
        End Property
    End Class

    Public Class CalendarCell
        Inherits DataGridViewTextBoxCell

        Public Sub New()
            ' Format "d" shows the value as a short date in the current culture.
            Me.Style.Format = "d"
        End Sub

        ''' <summary>
        ''' Copies the cell's value into the editing control that the grid created from EditType.
        ''' </summary>
        Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
            MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
            ' A local ctl, separate from the module field of the same name.
            Dim ctl As CalendarEditingControl = CType(DataGridView.EditingControl, CalendarEditingControl)
            ' A null cell value starts with DateTime.Now from DefaultNewRowValue, as a new row does.
            If Me.Value Is Nothing OrElse IsDBNull(Me.Value) Then
                ctl.Value = CDate(Me.DefaultNewRowValue)
            Else
                ctl.Value = CDate(Me.Value)
            End If
        End Sub

        Public Overrides ReadOnly Property EditType() As Type
            Get
                ' Return the type of the editing contol that CalendarCell uses.
                Return GetType(CalendarEditingControl)
            End Get
        End Property

        Public Overrides ReadOnly Property ValueType() As Type
            Get
                Return GetType(DateTime)
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultNewRowValue() As Object
            Get
                ' Evaluated on every read, so a new row, or a cell with no value opened for
                ' editing, starts at the current moment.
                Return DateTime.Now
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Date picker that the grid hosts as the editing control for CalendarCell. Its interface
    ''' members pass values and style between the grid and the picker.
    ''' </summary>
    Public Class CalendarEditingControl
        Inherits DateTimePicker
        Implements IDataGridViewEditingControl
        Private dataGridViewControl As DataGridView
        Private valueIsChanged As Boolean = False
        Private rowIndexNum As Integer

        Public Sub New()
            ' The short format shows only the date, matching the cell's "d" format.
            Me.Format = DateTimePickerFormat.[Short]
        End Sub

        ' Implements the IDataGridViewEditingControl.EditingControlFormattedValue 
        ' property.
        Public Property EditingControlFormattedValue() As Object Implements _
                    IDataGridViewEditingControl.EditingControlFormattedValue
            Get
                ' The grid receives the date as short date text, without a time.
                Return Me.Value.ToShortDateString()
            End Get
            Set(ByVal value As Object)
                ' Only string values are taken, parsed with the current culture. Values of other
                ' types leave the picker unchanged, and unparsable text throws.
                If TypeOf value Is String Then
                    Me.Value = DateTime.Parse(CStr(value))
                End If
            End Set
        End Property

        ' Implements the 
        ' IDataGridViewEditingControl.GetEditingControlFormattedValue method.
        Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements  _
                    IDataGridViewEditingControl.GetEditingControlFormattedValue
            Return Me.Value.ToShortDateString()
        End Function

        ' Implements the 
        ' IDataGridViewEditingControl.ApplyCellStyleToEditingControl method.
        Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements _
                    IDataGridViewEditingControl.ApplyCellStyleToEditingControl
            Me.Font = dataGridViewCellStyle.Font
            Me.CalendarForeColor = dataGridViewCellStyle.ForeColor
            Me.CalendarMonthBackground = dataGridViewCellStyle.BackColor
        End Sub

        ' Implements the IDataGridViewEditingControl.EditingControlRowIndex 
        ' property.
        Public Property EditingControlRowIndex() As Integer Implements _
                    IDataGridViewEditingControl.EditingControlRowIndex
            Get
                Return rowIndexNum
            End Get
            Set(ByVal value As Integer)
                rowIndexNum = value
            End Set
        End Property

        ' Implements the IDataGridViewEditingControl.EditingControlWantsInputKey 
        ' method.
        Public Function EditingControlWantsInputKey(ByVal key As Keys, _
                    ByVal dataGridViewWantsInputKey As Boolean) As Boolean _
                    Implements IDataGridViewEditingControl.EditingControlWantsInputKey
            ' Let the DateTimePicker handle the keys listed.
            Select Case key And Keys.KeyCode
                ' Modifiers are masked off first, so Shift+Left counts as Left. Arrow, Home, End
                ' and page keys always stay in the picker; other keys go to it only when the grid
                ' does not claim them.
                Case Keys.Left, Keys.Up, Keys.Right, Keys.Down, Keys.Home, _
                        Keys.End, Keys.PageDown, Keys.PageUp

                    Return True
                Case Else
                    Return Not dataGridViewWantsInputKey
            End Select
        End Function

        ' Implements the IDataGridViewEditingControl.PrepareEditingControlForEdit 
        ' method.
        Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements  _
                    IDataGridViewEditingControl.PrepareEditingControlForEdit
            ' No preparation needs to be done.
        End Sub

        ' Implements the IDataGridViewEditingControl 
        ' .RepositionEditingControlOnValueChange property.
        Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean _
                    Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
            Get
                Return False
            End Get
        End Property

        ' Implements the IDataGridViewEditingControl 
        ' .EditingControlDataGridView property.
        Public Property EditingControlDataGridView() As DataGridView Implements _
                    IDataGridViewEditingControl.EditingControlDataGridView
            Get
                Return dataGridViewControl
            End Get
            Set(ByVal value As DataGridView)
                dataGridViewControl = value
            End Set
        End Property

        ' Implements the IDataGridViewEditingControl 
        ' .EditingControlValueChanged property.
        Public Property EditingControlValueChanged() As Boolean Implements _
                    IDataGridViewEditingControl.EditingControlValueChanged
            Get
                Return valueIsChanged
            End Get
            Set(ByVal value As Boolean)
                valueIsChanged = value
            End Set
        End Property

        ' Implements the IDataGridViewEditingControl 
        ' .EditingPanelCursor property.
        Public ReadOnly Property EditingPanelCursor() As Cursor Implements _
                    IDataGridViewEditingControl.EditingPanelCursor
            Get
                Return MyBase.Cursor
            End Get
        End Property

        Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
            ' Notify the DataGridView that the contents of the cell
            ' have changed.
            valueIsChanged = True
            ' Marks the current cell dirty so the grid commits the picker's value when editing
            ' ends. This relies on the grid having set EditingControlDataGridView beforehand.
            Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
            MyBase.OnValueChanged(eventargs)
        End Sub
    End Class
End Module
