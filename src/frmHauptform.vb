''' <summary>
''' Startup window that makes sure the files listed in DLLCHECK.TXT in the program folder are
''' present and match their listed checksums, downloads any that differ, and then ends the process.
''' On Load it places and shows itself, replaces the Check4DLL.txt log in the program folder with a
''' fresh Protokolldatei, and calls Dateicheck. Dateicheck walks the list line by line, hashes each
''' local file with mdlAllgemein.ComputeMD5Hash_of_file and opens a modal frmDownload dialog for
''' each mismatch. It also raises the shared counter Anzahl_Geladener_Dateien, which Load reads
''' afterwards to choose a five- or one-second pause before it closes the log and calls End. The log
''' must be open before Dateicheck runs, because every message there is written through Protokoll.
''' </summary>
Public Class frmHauptform
    ''' <summary>
    ''' Counts the files for which Dateicheck started a download dialog. It is raised before the
    ''' result is known, so failed or ignored downloads count too. Load only tests whether it is
    ''' above zero, to pick the longer closing pause.
    ''' </summary>
    Public Anzahl_Geladener_Dateien As Integer = 0
    Private Sub frmHauptform_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The block runs only when iside() returns True. The window placement, log and check below
        ' run the same either way.
        If iside() Then
            Dim l As New List(Of String)
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmbr18.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmct18.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmdw18.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmll18.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmll18xl.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmls18.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmll1800.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmls1800.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmmx18.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\cmut18.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll18\combit.ListLabel18.ClientProfile.dll")
            l.Add("H:\VB Programmierung\dll\fb21\FirebirdSql.Data.FirebirdClient.dll")
            l.Add("H:\VB Programmierung\dll\ioniczip\Ionic.Zip.dll")
            l.Add("H:\VB Programmierung\dll\mysql637\MySql.Data.dll")
            l.Add("H:\VB Programmierung\dll\pure\PureComponents.ActionSet.dll")
            l.Add("H:\VB Programmierung\dll\pure\PureComponents.EntrySet.dll")
            l.Add("H:\VB Programmierung\dll\pure\PureComponents.ScheduleSet.dll")
            l.Add("C:\Kunden\VB Programmierung\dll\lumenworks\LumenWorks.Framework.IO.dll")
            l.Add("H:\VB Programmierung\ShopObdeTixOxid\Doku\OXID_mit_XAMPP_lokal_einrichten.pdf")
            l.Add("C:\Disks\Firebird\Installationsanleitung\FBServerinstallation.pdf")
            l.Add("H:\VB Programmierung\VS Grundmodule\Mathe\HInterpreter.dll")
            l.Add("H:\VB Programmierung\VS Grundmodule\Mathe\HInterpreter.pdb")
            l.Add("H:\VB Programmierung\VS Grundmodule\Mathe\HInterpreter.pdb")
            l.Add("H:\VB Programmierung\dll\ll\ll18\update1\combit.ListLabel18.ClientProfile.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmbr19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmct19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmdw19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmll19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmll19xl.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmLL1900.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmls19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmLS1900.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmmx19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\cmut19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\combit.ListLabel19.ClientProfile.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmBR19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmct19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmdw19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmll19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmll19xl.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmLL1900.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmls19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmLS1900.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmmx19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\cmut19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp1\combit.ListLabel19.ClientProfile.dll")
            l.Add("H:\VB Programmierung\dll\fb277\FirebirdSql.Data.FirebirdClient.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmBR19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmCT19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmDW19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmLL19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmll19xl.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmll1900.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmLS19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmls1900.lng")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmMX19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmUT19.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\combit.ListLabel19.ClientProfile.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmll19pr.dll")
            l.Add("H:\VB Programmierung\dll\ll\ll19\sp3\cmll19ex.llx")
            l.Add("H:\VB Programmierung\dll\mysql683\MySql.Data.dll")

            l.Add("C:\Disks\Visual Studio\FTP\winscp\574\WinSCP.exe")
            l.Add("C:\Disks\Visual Studio\FTP\winscp\574\WinSCPnet.dll")

            l.Add("C:\Disks\SQLite\Net Connector\System.Data.SQLite.dll")
            l.Add("C:\Disks\Visual Studio\JSON\Json70r1\Bin\Net20\Newtonsoft.Json.dll")
            l.Add("C:\Disks\Visual Studio\FTP\Chilkatsoft\32bit\framework 20 visual studio 2005\ChilkatDotNet2-9.5.0-win32\ChilkatDotNet2.dll")
            l.Add("C:\Disks\Visual Studio\RTF2HTML\Sautinsoft\Sautinsoft V6 Vollversion Jan 2017\RTF-to-HTML DLL .Net Full (6.1.13.23)\Bin\Net 2.0\SautinSoft.RtfToHtml.dll")
            l.Add("H:\VB Programmierung\dll\rtf2html\5.1.12.24\SautinSoft.RtfToHtml.dll")
            l.Add("C:\Disks\Visual Studio\RTF2HTML\Sautinsoft\Vollversion\RTF-to-HTML DLL .Net Full (3.5.10.30)\Bin\Net 2.0\SautinSoft.RtfToHtml.dll")

            For Each a As String In l

            Next

            Debugger.Break()
        End If


        ' The division yields a Double that is converted to the Integer Top, so with a working
        ' area 1040 pixels high, Top becomes 520 + 120 = 640, in the lower half of the screen.
        ' Show and Refresh paint the window before the blocking work below, since Load has not
        ' finished yet.
        Me.Top = Screen.PrimaryScreen.WorkingArea.Height / 2 + 120
        Me.Show()
        Me.Refresh()
        ' The log sits in the program folder. The old one is removed first so each run starts a
        ' new file, and a failed delete is ignored.
        Dim Protokollpfad As String = Application.StartupPath & "\Check4DLL.txt"


        If System.IO.File.Exists(Protokollpfad) Then
            Try '-- DLL Überprüfungsdatei löschen, damit sie im nächsten Schritt neu geschrieben wird.
                System.IO.File.Delete(Protokollpfad)
            Catch ex As Exception

            End Try

        End If

        '--- Protokoll öffnen
        Protokoll = New Protokolldatei(Protokollpfad)
        Protokollfunktion = True

        ' Dateicheck runs to completion on the UI thread, with modal download dialogs, before the
        ' closing message appears. It can return early on a missing or unusable list, a missing
        ' connection or three failures, and the program still ends the same way below.
        Dateicheck()
        ' The pause is measured from the end of the check, not from program start.
        Dim dtSchluss As DateTime = Now()
        Me.BringToFront()
        Me.TopMost = True

        ' Any download attempt, even a failed one, selects the five-second pause so the message
        ' can be read. With no attempts the program ends after about one second.
        If Me.Anzahl_Geladener_Dateien > 0 Then
            Me.lblHinweis.Text = "Alles abgearbeitet. Das Programm beendet sich in 5 Sekunden." & vbNewLine & "Sie können mit dem Setup-Programm fortfahren."
            Me.Refresh()

            ' The wait blocks the UI thread in 500 ms steps, so the label shows only because of
            ' the Refresh above. The loop ends at the first check past the deadline, at most about
            ' half a second late.
            While (DateAdd(DateInterval.Second, 5, dtSchluss) > Now())
                System.Threading.Thread.Sleep(500)
            End While
        Else
            Me.lblHinweis.Text = "Alles abgearbeitet. Das Programm beendet sich in 1 Sekunde." & vbNewLine & "Sie können mit dem Setup-Programm fortfahren."
            Me.Refresh()

            While (DateAdd(DateInterval.Second, 1, dtSchluss) > Now())
                System.Threading.Thread.Sleep(500)
            End While
        End If

        ' The log is closed before End, because End stops the process immediately and no later
        ' code or form-closing handler runs.
        Protokoll.Close()
        End '-- Programm beenden
    End Sub
    ''' <summary>
    ''' Each non-comment line of DLLCHECK.TXT holds checksum;source. For each line, the file of the
    ''' same name in the program folder is hashed and compared with the listed checksum. On a
    ''' mismatch a download dialog fetches the source into that folder, and the hash is checked
    ''' again. Results go to the log and to message boxes.
    ''' </summary>
    Public Sub Dateicheck()

        Dim quelle As String = ""
        Dim pruefsumme_liste As String = ""
        Dim zieldatei As String = ""
        Dim pruefsumme_datei As String = ""
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim liesmich As String = Application.StartupPath & "\DLLCHECK.TXT"
        Dim Dateiinhalt As String = ""
        ' Counts the failed downloads in this run; the third one stops the whole check.
        Dim anzahl_gescheiterter_Downloads As Integer = 0
        ' Set once a ping succeeds and never reset inside the loop, so connectivity is probed only
        ' until the first success, and later mismatches reuse that result.
        Dim check_Internetverbindung As Boolean = False
        Dim f As New frmDownload
        ' Without the list nothing can be checked, so the method logs the problem, tells the user
        ' and returns. Load still continues to its closing pause.
        If System.IO.File.Exists(liesmich) = False Then
            Meldung = "Kann keine Prüfung für notwendige DLL Dateien vornehmen." + vbNewLine
            Meldung += "Die notwendige Datei: DLLCHECK.TXT kann nicht gefunden werden - bitte installieren Sie die Anwendung erneut." + vbNewLine
            Meldung += "eventuell vorhandene Daten bleiben beim 'Drüberinstallieren' erhalten."
            Protokoll.WriteEntry(Meldung, 999)
            MessageBox.Show(Meldung)
            Exit Sub
        End If
        Dateiinhalt = My.Computer.FileSystem.ReadAllText(liesmich)
        ' The split is on CR only, so with CRLF line ends each following line still starts with
        ' LF. The comment check skips it, and it is removed from the fields further down.
        Dim s() As String = Dateiinhalt.Split(ControlChars.Cr)
        ' A file without any semicolon has no usable line, so the check is abandoned before any
        ' hashing or network access.
        If s.Length = 0 Or InStr(Dateiinhalt, ";") = 0 Then
            Meldung = "DLL Versionsprüfung: " + vbNewLine
            Meldung += liesmich + vbNewLine
            Meldung += "Eine wichtige Prüfdatei konnte nicht geladen werden. Sollte es Probleme beim Ablauf der Software kommen kontaktieren Sie bitte Allerex oder installieren Sie die Anwendung erneut."
            Protokoll.WriteEntry(Meldung, 999)
            MessageBox.Show(Meldung)
            Exit Sub
        End If

        check_Internetverbindung = False
        For n As Integer = 0 To s.Length - 1
            ' InStr is 1-based and returns 0 when the character is absent, so lines without a
            ' semicolon, such as blank ones, are passed over silently.
            i = InStr(s(n), ";")
            If i <> 0 Then
                If Len(s(n)) = 0 Then Exit For
                ' A line whose first character, after the leading LF left by the split, is an
                ' apostrophe counts as a comment and is skipped even if it contains a semicolon.
                If Microsoft.VisualBasic.Left(s(n).TrimStart(ControlChars.Lf), 1) = "'" Then Continue For
                Try
                    quelle = Mid(s(n), i + 1)
                Catch ex As Exception

                End Try

                Try
                    pruefsumme_liste = Microsoft.VisualBasic.Left(s(n), i - 1)
                Catch ex As Exception

                End Try


                ' Both fields lose every CR and LF, which also removes the LF carried over from
                ' the previous line end.
                quelle = quelle.Replace(vbCr, "")
                quelle = quelle.Replace(vbLf, "")

                pruefsumme_liste = pruefsumme_liste.Replace(vbCr, "")
                pruefsumme_liste = pruefsumme_liste.Replace(vbLf, "")

                '+++++++++++ Itemnamen aus quelle (Location der Quelldatei) ermitteln
                i = InStrRev(quelle, "\")
                ' A backslash separator is looked for first, and a slash only when there is none,
                ' so both file paths and URLs yield a name. A source with neither, such as
                ' "x.dll", is logged and skipped.
                If i = 0 Then
                    i = InStrRev(quelle, "/")
                End If

                If i = 0 Then
                    Meldung = "Da stimmt was nicht mit dem Web-Dateiname: " & quelle & " der Name ist ungültig."
                    Protokoll.WriteEntry(Meldung, 999)
                    Continue For
                End If
                ' Both values are reset for each line, so a hash or target from the previous line
                ' cannot leak into this comparison.
                pruefsumme_datei = "" : zieldatei = ""

                ' The text after the last separator goes through GetFileName, which drops anything
                ' before a remaining separator, so the target always lands directly in the program
                ' folder. An empty name, "." or ".." would not name a file there and is skipped.
                Dim dateiname As String = System.IO.Path.GetFileName(Mid(quelle, i + 1))
                If dateiname = "" OrElse dateiname = "." OrElse dateiname = ".." Then
                    Meldung = "Da stimmt was nicht mit dem Web-Dateiname: " & quelle & " der Name ist ungültig."
                    Protokoll.WriteEntry(Meldung, 999)
                    Continue For
                End If

                zieldatei = Application.StartupPath & "\" & dateiname
                If System.IO.File.Exists(zieldatei) Then
                    ' For a missing file, pruefsumme_datei stays "" and never matches a
                    ' non-empty checksum, so the file is downloaded.
                    pruefsumme_datei = mdlAllgemein.ComputeMD5Hash_of_file(zieldatei, False)
                End If

                ' The listed checksum is compared as text with the computed hash string. Any
                ' difference, including an empty hash for a missing file, leads to a download.
                If pruefsumme_liste <> pruefsumme_datei Then
                    If Not (check_Internetverbindung) Then
                        ' Up to ten pings are tried, each with a 100 ms timeout, and the loop
                        ' stops at the first success. A ping that simply returns False is not
                        ' logged; only one that throws is.
                        For j = 1 To 10
                            Try
                                If My.Computer.Network.Ping("www.google.de", 100) = True Then check_Internetverbindung = True
                            Catch ex As Exception
                                check_Internetverbindung = False
                                Protokoll.WriteEntry("Pingcheck Nr. " & j.ToString & " auf www.google.de - hat nicht funktioniert: " & ex.Message, 999)
                            End Try
                            If check_Internetverbindung Then Exit For
                        Next
                    End If

                    ' Without a connection no later file could be fetched either. So the program
                    ' folder is opened through the shell for manual copying, the user is told, and
                    ' the whole check ends here with the remaining lines unchecked.
                    If check_Internetverbindung = False Then
                        Meldung = "Eine notwendige DLL Datei kann nicht geladen werden, weil offensichtlich keine Internetverbindung besteht." + vbNewLine
                        Meldung += "Öffnen Sie die DLLCHECK.TXT Datei und laden alle darin befindlichen DLL Dateien manuell und speichern Sie die Dateien in diesem Ordner." + vbNewLine
                        Meldung += "Oder stellen Sie sicher, dass eine Internetverbindung vorhanden ist und starten Sie die Applikation 'Check4DLL.exe' erneut."
                        Protokoll.WriteEntry(Meldung, 999)
                        Dim Info As ProcessStartInfo
                        Info = New ProcessStartInfo

                        Info.FileName = Application.StartupPath
                        Info.WindowStyle = ProcessWindowStyle.Normal
                        Process.Start(Info)
                        MessageBox.Show(Meldung)

                        Exit Sub
                    End If
                    ' Counted before the dialog runs, so the counter reflects attempts, not
                    ' successful downloads.
                    Anzahl_Geladener_Dateien += 1
                    ' A new dialog is made for each file and disposed at the end of this branch.
                    ' Source, target, empty credentials and the autostart and image flags are
                    ' handed over through its controls.
                    f = New frmDownload
                    f.lblBenutzername.Text = ""
                    f.lblKennwort.Text = ""
                    f.lblQuelldatei.Text = quelle
                    f.lblZieldatei.Text = zieldatei
                    f.chkDownload_ist_Bilddatei.Checked = False
                    f.chkAutostartDownload.Checked = True
                    f.StartPosition = FormStartPosition.CenterScreen
                    f.Text = "Fehlende Systemdatei (" & System.IO.Path.GetFileNameWithoutExtension(zieldatei) & ") wird einmalig nachgeladen."
                    f.BringToFront()
                    Dim dr As DialogResult
                    ' If ShowDialog throws, dr keeps its default value None and falls into the
                    ' final Else branch. The file is then still rehashed, and a mismatch counts as
                    ' a failure.
                    Try
                        dr = f.ShowDialog
                    Catch ex As Exception
                    End Try
                    ' Ignore is treated as a deliberate skip, with nothing logged or counted.
                    ' Abort counts a failure without rehashing. Any other result is verified by
                    ' the hash below.
                    If dr = Windows.Forms.DialogResult.Ignore Then
                        zieldatei = ""
                    ElseIf dr = Windows.Forms.DialogResult.Abort Then
                        Meldung = "Die Datei " & quelle & " konnte nicht geladen werden." & vbNewLine
                        Meldung += "Prüfen Sie das Protokoll und / oder kontaktieren Sie Allerex, falls das Programm nicht starten sollte."
                        Protokoll.WriteEntry(Meldung, 999)
                        MessageBox.Show(Meldung)
                        anzahl_gescheiterter_Downloads += 1
                    Else
                        '--- Counter überprüfen - Update hat offensichtlich geklappt.
                        If System.IO.File.Exists(zieldatei) Then
                            ' If the file is still missing, pruefsumme_datei keeps its earlier
                            ' value, which already differed from pruefsumme_liste, so this counts
                            ' as a failure.
                            pruefsumme_datei = mdlAllgemein.ComputeMD5Hash_of_file(zieldatei, False)
                        End If

                        If pruefsumme_liste <> pruefsumme_datei Then
                            Meldung = "Beim Versuch die Datei: " & quelle & " zu laden ist ein Fehler aufgetreten." & vbNewLine
                            Meldung += "Prüfen Sie das Protokoll und / oder kontaktieren Sie Allerex, falls das Programm nicht starten sollte."
                            Protokoll.WriteEntry(Meldung, 999)
                            MessageBox.Show(Meldung)
                            anzahl_gescheiterter_Downloads += 1
                        End If


                    End If
                    f.Dispose()
                End If
            End If
            ' Checked after every line. The third failure (count above 2) stops the check, leaves
            ' later lines unchecked and skips the closing log entry below.
            If anzahl_gescheiterter_Downloads > 2 Then
                Meldung = "Beim Download sind bislang schon 3 Fehler aufgetreten - die Routine wird abgebrochen." & vbNewLine
                Meldung += "Bitte stellen Sie sicher, dass eine Internetverbindung vorhanden ist oder laden Sie die notwendigen DLL Dateien manuell." & vbNewLine
                Meldung += "Die DLL Dateien müssen in den gleichen Ordner kopiert werden, wo auch die eigentliche Programmdatei abgelegt ist." & vbNewLine
                Meldung += "Welche das sind entnehmen Sie der Textdatei: DLLCHECK.TXT"
                Protokoll.WriteEntry(Meldung, 999)
                MessageBox.Show(Meldung)
                Exit Sub
            End If
        Next
        ' Reached only when every line was processed without an early return.
        Protokoll.WriteEntry("Alles kontrolliert.", 999)
    End Sub

    ''' <summary>
    ''' Applies the same vertical placement as Load again once the window is first shown.
    ''' </summary>
    Private Sub frmHauptform_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        Me.Top = Screen.PrimaryScreen.WorkingArea.Height / 2 + 120

    End Sub

    Private Sub lblHinweis_Click(sender As System.Object, e As System.EventArgs) Handles lblHinweis.Click

    End Sub

End Class
