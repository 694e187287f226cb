''' <summary>
''' Startet Check4DLL.exe wie ein Benutzer und prüft, was das Programm im Ordner hinterlässt. Alle
''' Tests stehen in einer Klasse, damit xunit sie nacheinander ausführt.
''' </summary>
Public Class DateicheckTests

    <Fact>
    Public Sub Laedt_fehlende_Dateien_ueber_HTTP_und_beendet_sich()
        ' Each test gets its own temporary folder with a fresh copy of the program, its own HTTP
        ' server on loopback and its own DLLCHECK.TXT; disposing it stops the server and deletes
        ' the folder.
        Using l As New Programmlauf
            l.Dateien("a.dll") = Programmlauf.Zufallsdaten(300000)
            l.Dateien("b.dll") = Programmlauf.Zufallsdaten(5000)
            ' Leaves a log from an earlier run in place, so the DoesNotContain check further down
            ' shows that the program starts a new log instead of appending to the old one.
            File.WriteAllText(l.Datei("Check4DLL.txt"), "Protokoll des letzten Laufs")
            ' Each line is "checksum;source". Using the MD5 of the served bytes makes both
            ' downloads pass the check.
            l.Liste(Programmlauf.MD5(l.Dateien("a.dll")) & ";" & l.Url("a.dll"), Programmlauf.MD5(l.Dateien("b.dll")) & ";" & l.Url("b.dll"))

            ' Starten returns how many message boxes it answered with OK, so 0 means the run
            ' showed no dialog.
            Assert.Equal(0, l.Starten())

            Assert.Equal(l.Dateien("a.dll"), File.ReadAllBytes(l.Datei("a.dll")))
            Assert.Equal(l.Dateien("b.dll"), File.ReadAllBytes(l.Datei("b.dll")))
            Assert.DoesNotContain("letzten Laufs", l.Protokoll)
            Assert.EndsWith("Alles kontrolliert.", l.Protokoll.TrimEnd())
        End Using
    End Sub

    <Fact>
    Public Sub Abbruch_entfernt_die_Teildatei_und_die_Anzeige_zeigt_die_echte_Geschwindigkeit()
        Using l As New Programmlauf
            ' 4096 Bytes alle 50 ms sind 80 KB/s.
            l.Dateien("langsam.dll") = Programmlauf.Zufallsdaten(4096 * 150)
            l.Verzoegerung = 50
            ' Only the speed and the abort path are tested here, so the checksum 00 doesn't need
            ' to match anything.
            l.Liste("00;" & l.Url("langsam.dll"))
            Dim Geschwindigkeit As String = ""
            ' The callback runs once per polling round of Starten. It reads the title of the first
            ' visible window ending in KB/s and then clicks the Abbruch button; after the first
            ' success, the filled Geschwindigkeit makes every later call return at once.
            Dim Meldungen = l.Starten(Waehrenddessen:=
                Sub()
                    If Geschwindigkeit <> "" Then Exit Sub
                    Dim Anzeige = Programmlauf.Fenster("KB/s$")
                    If Anzeige = "" Then Exit Sub
                    Geschwindigkeit = Programmlauf.Xdotool("getwindowname " & Anzeige)
                    Programmlauf.Xdotool("mousemove --window " & Programmlauf.Fenster("^Abbruch$") & " 10 10 click 1")
                End Sub)

            ' Val reads the leading number of the window title, so a title such as "80 KB/s" gives
            ' 80.
            Dim KBs = Val(Geschwindigkeit)
            Assert.InRange(KBs, 70, 90)
            ' Exactly one dialog must appear after the abort, and the next two checks show that
            ' the partly written file was deleted and the failure was logged.
            Assert.Equal(1, Meldungen)
            Assert.False(File.Exists(l.Datei("langsam.dll")))
            Assert.Contains("frmDownload: ABBRUCH", l.Protokoll)
            Assert.Contains("Die Datei " & l.Url("langsam.dll") & " konnte nicht geladen werden.", l.Protokoll)
        End Using
    End Sub

    <Fact>
    Public Sub Passende_Datei_und_Kommentarzeile_werden_nicht_angefragt()
        Using l As New Programmlauf
            Dim Vorhanden = Programmlauf.Zufallsdaten(1000)
            File.WriteAllBytes(l.Datei("da.dll"), Vorhanden)
            l.Dateien("neu.dll") = Programmlauf.Zufallsdaten(1000)
            ' The first entry already matches a file on disk, and the second starts with an
            ' apostrophe and is treated as a comment. The Anfragen check below shows that only
            ' neu.dll reached the server.
            l.Liste(Programmlauf.MD5(Vorhanden) & ";" & l.Url("da.dll"),
                    "'Kommentar;" & l.Url("kommentar.dll"),
                    Programmlauf.MD5(l.Dateien("neu.dll")) & ";" & l.Url("neu.dll"))

            Assert.Equal(0, l.Starten())

            Assert.Equal({"neu.dll"}, l.Anfragen)
            Assert.True(File.Exists(l.Datei("neu.dll")))
            Assert.EndsWith("Alles kontrolliert.", l.Protokoll.TrimEnd())
        End Using
    End Sub

    <Fact>
    Public Sub Laedt_ueber_FTP_und_aus_einem_Dateipfad()
        Using l As New Programmlauf
            Dim Quelle = Path.Combine(l.Ordner, "quelle")
            Directory.CreateDirectory(Quelle)
            Dim Ftp = Programmlauf.Zufallsdaten(20000)
            Dim Kopie = Programmlauf.Zufallsdaten(20000)
            File.WriteAllBytes(Path.Combine(Quelle, "ftp.dll"), Ftp)
            File.WriteAllBytes(Path.Combine(Quelle, "kopie.dll"), Kopie)
            Dim Port = Programmlauf.FreierPort()
            ' Standard error is redirected and read asynchronously so the FTP server's output
            ' doesn't appear in the test output.
            Using Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -d " & Quelle) With {.UseShellExecute = False, .RedirectStandardError = True})
                Server.BeginErrorReadLine()
                Dim Bereit = False
                ' Tries to connect up to 50 times, 100 ms apart, so the server has about five
                ' seconds to start listening before the test fails.
                For i = 1 To 50
                    Try
                        Call New Sockets.TcpClient("127.0.0.1", Port).Close()
                        Bereit = True
                        Exit For
                    Catch
                        Thread.Sleep(100)
                    End Try
                Next
                Assert.True(Bereit)
                ' The second source is a plain local file path, so that file is copied rather than
                ' fetched from a server.
                l.Liste(Programmlauf.MD5(Ftp) & ";ftp://127.0.0.1:" & Port & "/ftp.dll", Programmlauf.MD5(Kopie) & ";" & Path.Combine(Quelle, "kopie.dll"))

                Assert.Equal(0, l.Starten())
                ' The server is stopped before the result files are compared, because it's no
                ' longer needed once the program has exited.
                Server.Kill()
            End Using

            Assert.Equal(Ftp, File.ReadAllBytes(l.Datei("ftp.dll")))
            Assert.Equal(Kopie, File.ReadAllBytes(l.Datei("kopie.dll")))
            Assert.EndsWith("Alles kontrolliert.", l.Protokoll.TrimEnd())
        End Using
    End Sub

    <Fact>
    Public Sub Der_dritte_Fehler_bricht_den_Lauf_ab()
        Using l As New Programmlauf
            ' None of these names is in Dateien, so every request gets a 404.
            l.Liste("00;" & l.Url("f1.dll"), "00;" & l.Url("f2.dll"), "00;" & l.Url("f3.dll"), "00;" & l.Url("f4.dll"))

            ' Four dialogs are answered even though only three files are requested, because the
            ' run stops after the third failure and f4.dll is never asked for.
            Assert.Equal(4, l.Starten())

            Assert.Equal({"f1.dll", "f2.dll", "f3.dll"}, l.Anfragen)
            Assert.Contains("Die Datei " & l.Url("f3.dll") & " konnte nicht geladen werden.", l.Protokoll)
            Assert.Contains("Beim Download sind bislang schon 3 Fehler aufgetreten", l.Protokoll)
            Assert.DoesNotContain("Alles kontrolliert.", l.Protokoll)
        End Using
    End Sub

    <Fact>
    Public Sub Eine_Datei_mit_anderer_Pruefsumme_wird_gemeldet()
        Using l As New Programmlauf
            l.Dateien("anders.dll") = Programmlauf.Zufallsdaten(1000)
            ' The checksum comes from a different random block, so the downloaded content can't
            ' match it and one dialog reports the failure.
            l.Liste(Programmlauf.MD5(Programmlauf.Zufallsdaten(1000)) & ";" & l.Url("anders.dll"))

            Assert.Equal(1, l.Starten())

            Assert.Contains("Beim Versuch die Datei: " & l.Url("anders.dll") & " zu laden ist ein Fehler aufgetreten.", l.Protokoll)
        End Using
    End Sub

    <Fact>
    Public Sub Fehlende_Liste_und_Liste_ohne_Eintrag_werden_gemeldet()
        Using l As New Programmlauf
            ' The first run has no DLLCHECK.TXT at all. The second run, after the list is written,
            ' has a list whose only line has no semicolon.
            Assert.Equal(1, l.Starten(False))
            Assert.Contains("Die notwendige Datei: DLLCHECK.TXT kann nicht gefunden werden", l.Protokoll)

            l.Liste("keine Einträge")
            Assert.Equal(1, l.Starten(False))
            Assert.Contains("Eine wichtige Prüfdatei konnte nicht geladen werden.", l.Protokoll)
        End Using
    End Sub

    <Fact>
    Public Sub Ohne_Internetverbindung_wird_nichts_geladen()
        Using l As New Programmlauf
            l.Dateien("a.dll") = Programmlauf.Zufallsdaten(1000)
            l.Liste(Programmlauf.MD5(l.Dateien("a.dll")) & ";" & l.Url("a.dll"))

            ' Offline, the stub hosts file isn't mounted. The program stops before any request,
            ' and only the log text is checked, not the return value.
            l.Starten(False)

            Assert.Contains("weil offensichtlich keine Internetverbindung besteht.", l.Protokoll)
            Assert.Empty(l.Anfragen)
            Assert.False(File.Exists(l.Datei("a.dll")))
        End Using
    End Sub

    <Fact>
    Public Sub Eine_Quelle_ohne_Pfad_wird_uebersprungen()
        Using l As New Programmlauf
            ' A source without a directory or URL part is only logged and skipped. The run still
            ' ends normally with no dialog.
            l.Liste("00;datei.dll")

            Assert.Equal(0, l.Starten(False))

            Assert.Contains("Da stimmt was nicht mit dem Web-Dateiname: datei.dll der Name ist ungültig.", l.Protokoll)
            Assert.EndsWith("Alles kontrolliert.", l.Protokoll.TrimEnd())
        End Using
    End Sub
End Class
