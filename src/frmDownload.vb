Imports System.ComponentModel
Imports System.Net
Imports System.Security.Permissions
Imports System.IO
Imports System.Threading

''' <summary>
''' Downloads one file from an HTTP(S) or FTP address, or copies it from a local path, into the
''' target path shown on the form, and reports progress, speed and errors to the user and the log. A
''' click or the autostart option starts a BackgroundWorker whose DoWork opens the connection and
''' copies the stream in 4096-byte chunks. DoWork sends BGWProgress objects to ProgressChanged,
''' which updates the bar and labels or handles errors on the UI thread. RunWorkerCompleted then
''' sets the result text and DialogResult and deletes the target file on error or cancel.
''' Fernwartung_starten looks for the Fernwartung program locally, uses this form as a modal
''' unattended downloader if it is missing, and then starts it.
''' </summary>
Public Class frmDownload
    ''' <summary>
    ''' True from the start of a download until RunWorkerCompleted or Load resets it; it blocks a
    ''' second start and is what the Closing handler waits on.
    ''' </summary>
    Private am_laden As Boolean = False
    ''' <summary>
    ''' Result for the caller to read after the dialog closes: "" (not finished), "ABBRUCH", "ZU
    ''' KLEIN", "KEIN BILD" or "OK".
    ''' </summary>
    Friend Rueckgabewert_im_Klartext As String = ""

    ''' <summary>
    ''' The buttons are switched before the guard, so a repeated click while loading still leaves
    ''' Download disabled and Abbruch enabled.
    ''' </summary>
    Private Sub cmddownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDownload.Click
        'Download sofort starten? 
        cmdDownload.Enabled = False
        cmdAbbruch.Enabled = True
        If am_laden = True Then Exit Sub
        am_laden = True
        BGWDownload.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Runs on the worker thread; every exit path either sets e.Result = 100 for success or sets
    ''' e.Cancel after reporting, so RunWorkerCompleted sees Cancelled rather than an error for
    ''' handled failures. Only a failed chunk read is rethrown into e.Error.
    ''' </summary>
    Private Sub BGWDownload_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BGWDownload.DoWork
        Dim BGW As BackgroundWorker = CType(sender, BackgroundWorker)

        Dim httprequest As HttpWebRequest
        Dim ftprequest As FtpWebRequest


        Dim ftpResponse As FtpWebResponse = Nothing
        Dim httpResponse As HttpWebResponse = Nothing

        ' If GetDirectoryName throws, Pfad stays "" and the Exists check below fails, so a bad
        ' target path ends as a "folder missing" error; e.g. "C:\Daten\x.exe" gives "C:\Daten",
        ' which must exist.
        Dim Pfad As String = ""
        Try
            Pfad = Path.GetDirectoryName(lblZieldatei.Text.Trim)
        Catch ex As Exception

        End Try


        If Directory.Exists(Pfad) = False Then
            Dim BGWProgress As New BGWProgress
            BGWProgress.Art = BGWProgressArt.FEHLER
            Meldung = "Beim Laden der Datei ist ein Fehler aufgetreten. Der Zielordner: '" & lblZieldatei.Text.Trim & "' ist nicht vorhanden."

            BGWProgress.Meldung = Meldung
            BGW.ReportProgress(0, BGWProgress)
            e.Cancel = True
            Exit Sub
        End If


        ' The "http" prefix also matches "https". Anything else leaves LinkArt empty and falls to
        ' the local-file branch of the Select below.
        Dim LinkArt As String = ""
        If lblQuelldatei.Text.ToLower.Trim.StartsWith("http") = True Then
            LinkArt = "HTTP"
        ElseIf lblQuelldatei.Text.ToLower.Trim.StartsWith("ftp:") = True Then
            LinkArt = "FTP"
        Else
            Meldung = "Der Downloadlink zeigt nicht auf eine gültige Webseite (fängt weder mit http noch mit ftp an) (" & lblQuelldatei.Text.ToLower.Trim & ")"
            Dim BGWProgress As New BGWProgress
            BGWProgress.Meldung = Meldung
            BGW.ReportProgress(0, BGWProgress)
        End If
        Try
            Select Case LinkArt
                Case "HTTP"
                    ' Credentials are only attached when a user name is given; the log line masks
                    ' the password.
                    httprequest = CType(System.Net.HttpWebRequest.Create(lblQuelldatei.Text.Trim), HttpWebRequest)
                    Protokoll.WriteEntryProcedure("HTTP Request: " & lblQuelldatei.Text.Trim, 10)
                    If Len(lblBenutzername.Text.Trim) > 0 Then
                        httprequest.Credentials = New NetworkCredential(lblBenutzername.Text, lblKennwort.Text)
                        Protokoll.WriteEntryProcedure("HTTP Download mit Zugangsdaten: *" & lblBenutzername.Text & "* und dem Kennwort: *****", 10)
                    End If
                    httprequest.Method = "GET"

                    httprequest.UserAgent = "Mozilla/5.0 (Windows NT 6.3; WOW64; rv:31.0) Gecko/20100101 Firefox/31.0"
                    httprequest.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
                    httprequest.Headers.Add(HttpRequestHeader.AcceptLanguage, "en-us,en;q=0.5")

                    ' GetResponse throws for failed connections and HTTP error status codes, which
                    ' lands in the HTTP case of the Catch below.
                    httpResponse = CType(httprequest.GetResponse, HttpWebResponse)
                Case "FTP"
                    ftprequest = CType(System.Net.WebRequest.Create(lblQuelldatei.Text.Trim), FtpWebRequest)
                    If Len(lblBenutzername.Text.Trim) > 0 Then ftprequest.Credentials = New NetworkCredential(lblBenutzername.Text, lblKennwort.Text)
                    ' 30000 ms, i.e. the attempt to get the FTP response gives up after 30
                    ' seconds.
                    ftprequest.Timeout = 30000

                    ftpResponse = CType(ftprequest.GetResponse(), FtpWebResponse)
                Case Else
                    ' Local source: FileCopy copies the file in one step, no progress is reported,
                    ' and Result 100 marks it as a success.
                    If System.IO.File.Exists(lblQuelldatei.Text.Trim) = True Then
                        FileCopy(lblQuelldatei.Text.Trim, lblZieldatei.Text.Trim)
                        e.Result = 100
                        Exit Sub
                    Else
                        Dim BGWProgress As New BGWProgress
                        BGWProgress.Art = BGWProgressArt.FEHLER
                        Meldung = "Der Downloadlink ist kein HTTP(s) oder FTP Link - und die Datei ist nicht als Datei im Quellordner zu finden." & VbCrLf
                        Meldung = Meldung & lblQuelldatei.Text.Trim

                        BGWProgress.Meldung = Meldung
                        BGW.ReportProgress(0, BGWProgress)
                        e.Cancel = True
                        Exit Sub
                    End If
            End Select



        Catch ex As Exception
            ' Failure handling by link type: FTP gets a second connection attempt with passive
            ' mode set explicitly before an error is reported; HTTP and local copy report the
            ' exception at once.
            Select Case LinkArt
                Case "FTP"
                    Try
                        ftprequest = CType(System.Net.WebRequest.Create(lblQuelldatei.Text.Trim), FtpWebRequest)
                        ftprequest.UsePassive = True
                        If Len(lblBenutzername.Text.Trim) > 0 Then ftprequest.Credentials = New NetworkCredential(lblBenutzername.Text, lblKennwort.Text)
                        ftprequest.Timeout = 30000

                        ' If this retry succeeds, execution continues past the Try block as if the
                        ' first request had worked.
                        ftpResponse = CType(ftprequest.GetResponse, FtpWebResponse)
                    Catch ex2 As Exception
                        Dim BGWProgress As New BGWProgress
                        BGWProgress.Art = BGWProgressArt.FEHLER
                        Meldung = "Beim Laden der Datei ist ein Fehler aufgetreten. Mögliche Ursachen:" & VbCrLf
                        Meldung = Meldung & "1) Datei existiert nicht" & VbCrLf
                        Meldung = Meldung & "2) Allgemeiner Fehler" & VbCrLf
                        Meldung = Meldung & "3) falscher Benutzername oder falsches Kennwort" & VbCrLf

                        Meldung = Meldung & "Fehlermeldung: " & VbCrLf
                        Meldung = Meldung & ex2.Message & VbCrLf

                        Meldung = Meldung & "Link: " & lblQuelldatei.Text.Trim

                        BGWProgress.Meldung = Meldung
                        Try
                            If LinkArt = "HTTP" Then
                                httpResponse.GetResponseStream.Close()
                                httpResponse.Close()
                            Else
                                ftpResponse.GetResponseStream.Close()
                                ftpResponse.Close()
                            End If
                        Catch ex3 As Exception

                        End Try

                        BGW.ReportProgress(0, BGWProgress)
                        e.Cancel = True
                        Exit Sub
                    End Try
                Case "HTTP"
                    Dim BGWProgress As New BGWProgress
                    BGWProgress.Art = BGWProgressArt.FEHLER
                    Meldung = "Beim Laden der Datei ist ein Fehler aufgetreten. Mögliche Ursachen:" & VbCrLf
                    Meldung = Meldung & "1) Datei existiert nicht" & VbCrLf
                    Meldung = Meldung & "2) Allgemeiner Fehler" & VbCrLf
                    Meldung = Meldung & "3) falscher Benutzername oder falsches Kennwort" & VbCrLf

                    Meldung = Meldung & "Fehlermeldung: " & VbCrLf
                    Meldung = Meldung & ex.Message & VbCrLf

                    Meldung = Meldung & "Link: " & lblQuelldatei.Text.Trim

                    BGWProgress.Meldung = Meldung
                    Try
                        If LinkArt = "HTTP" Then
                            httpResponse.GetResponseStream().Close()
                            httpResponse.Close()
                        Else
                            ftpResponse.GetResponseStream.Close()
                            ftpResponse.Close()
                        End If
                    Catch ex3 As Exception

                    End Try
                    BGW.ReportProgress(0, BGWProgress)
                    e.Cancel = True

                    Exit Sub
                Case Else
                    Dim BGWProgress As New BGWProgress
                    BGWProgress.Art = BGWProgressArt.FEHLER
                    Meldung = "Der Downloadlink ist kein HTTP(s) oder FTP Link - und beim Kopieren gab es einen Fehler."
                    Meldung = Meldung & "Fehlermeldung: " & VbCrLf
                    Meldung = Meldung & ex.Message & VbCrLf

                    Meldung = Meldung & "Link: " & lblQuelldatei.Text.Trim

                    BGWProgress.Meldung = Meldung
                    BGW.ReportProgress(0, BGWProgress)
                    e.Cancel = True

                    Exit Sub
            End Select

        End Try

        ' ContentLength is -1 when the server sends no length; it is then replaced by 100, which
        ' ProgressChanged treats as "size unknown" and shows as a marquee. A file that really is
        ' 100 bytes is shown the same way.
        Dim contentLen As Long
        Select Case LinkArt
            Case "HTTP"
                contentLen = httpResponse.ContentLength
            Case "FTP"
                contentLen = ftpResponse.ContentLength
        End Select

        If contentLen = -1 Then contentLen = 100


        Dim BGWProgress2 As New BGWProgress

        BGWProgress2.Counter = 0
        BGWProgress2.Rekordanzahl = contentLen
        BGWProgress2.Art = BGWProgressArt.FORTSCHRITTSANZEIGE
        ' First report with Counter 0 sets up the progress display before any bytes arrive.
        BGW.ReportProgress(0, BGWProgress2)


        Dim fs As FileStream = Nothing

        Try
            ' FileMode.Create overwrites an existing target file.
            fs = New FileStream(lblZieldatei.Text.Trim, System.IO.FileMode.Create)
        Catch ex As Exception
            Meldung = "Ein Schreibfehler ist aufgetreten: " & ex.Message & VbCrLf
            Meldung = Meldung & lblZieldatei.Text.Trim
            Try
                Protokoll.WriteEntry(Meldung, 999)

            Catch ex2 As Exception

            End Try
            ' BGWProgress2 is reused here and below as the error report; ProgressChanged shows and
            ' logs it.
            BGWProgress2.Art = BGWProgressArt.FEHLER
            BGWProgress2.Meldung = Meldung
            Try
                Select Case LinkArt
                    Case "HTTP"
                        httpResponse.GetResponseStream().Close()
                        httpResponse.Close()
                    Case Else
                        ftpResponse.GetResponseStream.Close()
                        ftpResponse.Close()
                End Select
                fs.Close()

            Catch


            End Try
            BGW.ReportProgress(0, BGWProgress2)
            e.Cancel = True
            Exit Sub

        End Try

        ' Speed measurement: the stopwatch runs only during each read and write, and after every
        ' 10 chunks the speed is recomputed and the watch reset. iSpeed stays -1 until then, which
        ' the UI shows as "being calculated".
        Dim sw As New Stopwatch()
        Dim iSpeed As Double = -1
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim iRead As Integer
        Dim totalBytes As Long = 0

        Do
            ' Cancellation is checked both before a read and after a write, so a cancel request is
            ' honoured within one chunk.
            If BGW.CancellationPending = True Then
                'Start Abbruch
                Try
                    Select Case LinkArt
                        Case "HTTP"
                            httpResponse.GetResponseStream().Close()
                            httpResponse.Close()
                        Case Else
                            ftpResponse.GetResponseStream.Close()
                            ftpResponse.Close()
                    End Select
                    fs.Close()

                Catch
                    'mit Absicht
                End Try
                e.Cancel = True
                Exit Sub
            Else
                sw.Start() 'Stoppuhr für ST-Geschwindigkeit

                ' A new 4096-byte buffer is allocated per chunk; Read may fill fewer bytes, and
                ' only iRead bytes are written.
                Dim b(4096 - 1) As Byte
                Try
                    Select Case LinkArt
                        Case "HTTP"
                            iRead = httpResponse.GetResponseStream.Read(b, 0, 4096)

                        Case Else
                            iRead = ftpResponse.GetResponseStream.Read(b, 0, 4096)

                    End Select
                Catch
                    'Verbindung abgebrochen: Zieldatei und Antwort freigeben, der Fehler geht weiter an RunWorkerCompleted
                    fs.Close()
                    If LinkArt = "HTTP" Then httpResponse.Close() Else ftpResponse.Close()
                    Throw
                End Try
                totalBytes += iRead
                k += 1

                ' Reports on the first chunk and on every 50th after it, i.e. about every 50 ×
                ' 4096 = 204800 bytes, to keep UI updates few.
                If k Mod 50 = 0 Or k = 1 Then
                    Dim BGWProgress3 As New BGWProgress
                    BGWProgress3.Art = BGWProgressArt.FORTSCHRITTSANZEIGE
                    BGWProgress3.Counter = totalBytes
                    BGWProgress3.Rekordanzahl = contentLen  'Total
                    ' The speed travels as text in Meldung; ProgressChanged parses it back with
                    ' Val.
                    BGWProgress3.Meldung = CStr(iSpeed)
                    BGW.ReportProgress(0, BGWProgress3)

                End If

                ' Only an empty response on the very first read is an error; a zero read later is
                ' the normal end of stream handled after the loop.
                If iRead = 0 And totalBytes = 0 Then
                    BGWProgress2.Art = BGWProgressArt.FEHLER
                    BGWProgress2.Meldung = "Es konnten keine Daten empfangen werden."
                    Try
                        Select Case LinkArt
                            Case "HTTP"
                                httpResponse.GetResponseStream.Close()
                                httpResponse.Close()
                            Case Else
                                ftpResponse.GetResponseStream.Close()
                                ftpResponse.Close()
                        End Select
                        fs.Close()

                    Catch
                        '#Absicht
                    End Try

                    BGW.ReportProgress(0, BGWProgress2)
                    e.Cancel = True
                    Exit Sub
                End If
                fs.Write(b, 0, iRead)
                sw.Stop() 'ANhalten der Stoppuhr für ST-Geschwindigkeit

                j += 1


                If j >= 10 Then
                    ' Counts every chunk as a full 4096 bytes: 10 chunks in 200 ms give 40960 /
                    ' 0.2 = 204800 bytes/s, shown as 200 KB/s.
                    iSpeed = 4096 * 10 / (sw.ElapsedMilliseconds / 1000)
                    sw.Reset()
                    j = 0
                End If
                If BGW.CancellationPending = True Then

                    Try
                        Select Case LinkArt
                            Case "HTTP"
                                httpResponse.GetResponseStream.Close()
                                httpResponse.Close()
                            Case Else
                                ftpResponse.GetResponseStream.Close()
                                ftpResponse.Close()
                        End Select
                        fs.Close()

                    Catch
                        '#Absicht
                    End Try
                    e.Cancel = True
                    Exit Sub
                End If
            End If
            ' A zero read after data has arrived means the stream is finished.
            If iRead = 0 Then Exit Do

        Loop

        Select Case LinkArt
            Case "HTTP"
                httpResponse.GetResponseStream.Close()
                httpResponse.Close()
            Case "FTP"
                ftpResponse.GetResponseStream.Close()
                ftpResponse.Close()
        End Select

        Try
            fs.Close()
            fs.Dispose()
        Catch

        End Try

        ' 100 is the success marker that RunWorkerCompleted checks.
        e.Result = 100

    End Sub

    ''' <summary>
    ''' Closing while loading requests cancellation and then pumps messages until RunWorkerCompleted
    ''' clears am_laden; without DoEvents that handler could not run on the UI thread and the loop
    ''' would never end.
    ''' </summary>
    Private Sub frmDownload_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If am_laden = True Then
            BGWDownload.CancelAsync()
            Do While am_laden = True
                Application.DoEvents()
            Loop
        End If
    End Sub

    Private Sub frmDownload_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblMeldung.Text = ""
        lblGeschwindigkeit.Text = ""
        lblDateigroesse.Text = ""
        PBFortschritt.Value = 0
        ' The label is shrunk to nothing but its Text still carries the minimum file size read in
        ' RunWorkerCompleted.
        lblMindestgröße.Size = New System.Drawing.Size(0, 0)
        Rueckgabewert_im_Klartext = ""
        am_laden = False
    End Sub

    ''' <summary>
    ''' Sets the result text before cancelling; RunWorkerCompleted then takes the Cancelled branch
    ''' and deletes the partial file.
    ''' </summary>
    Private Sub cmdabbruch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbbruch.Click
        Rueckgabewert_im_Klartext = "ABBRUCH"
        BGWDownload.CancelAsync()
    End Sub
    ''' <summary>
    ''' With autostart checked, the download begins as soon as the form is visible, with no user
    ''' action.
    ''' </summary>
    Private Sub frmDownload_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown

        If chkAutostartDownload.Checked = True Then
            cmdDownload.PerformClick()
        End If

    End Sub

    ''' <summary>
    ''' Dispatches on the report type: progress updates the bar and labels, errors show a message
    ''' box (only in manual mode), are logged and cancel the worker, and plain messages are only
    ''' logged.
    ''' </summary>
    Private Sub BGWDownload_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BGWDownload.ProgressChanged
        Dim BGWProgress As BGWProgress = CType(e.UserState, BGWProgress)


        If BGWProgress.Art = BGWProgressArt.FORTSCHRITTSANZEIGE Then
            lblGeschwindigkeit.Visible = True
            ' Val("-1") is negative, so the initial iSpeed of -1 shows the "being calculated"
            ' text.
            If Val(BGWProgress.Meldung) < 0 Then
                lblGeschwindigkeit.Text = "Geschwindigkeit wird berechnet..."
            Else
                lblGeschwindigkeit.Text = CStr(Math.Round(Val(BGWProgress.Meldung) / 1024, 2)) & " KB/s"
            End If

            ' Unknown size (see the 100 set in DoWork): the bar only steps up by one per report
            ' and wraps from 99 back to 1, and the label shows bytes loaded so far in KB.
            If BGWProgress.Rekordanzahl = 100 Then
                PBFortschritt.Value += 1
                lblDateigroesse.Visible = False
                lblDateigroesse_Text.Visible = True
                lblDateigroesse_Text.Text = "Bereits geladen: " & CStr(Math.Round(BGWProgress.Counter / 1024, 2)) & " KB"
                PBFortschritt.Style = ProgressBarStyle.Marquee
                If PBFortschritt.Value = 99 Then PBFortschritt.Value = 1
            Else
                If BGWProgress.Rekordanzahl > 0 Then
                    ' Percentage of bytes received; e.g. 512000 of 1024000 bytes sets the bar to
                    ' 50.
                    PBFortschritt.Value = CInt((BGWProgress.Counter * 100) / BGWProgress.Rekordanzahl)
                Else
                    PBFortschritt.Value = 0
                End If
                lblDateigroesse.Visible = True
                lblDateigroesse_Text.Visible = True

                lblDateigroesse.Text = CStr(Math.Round(BGWProgress.Rekordanzahl / 1024, 2)) & " KB"
            End If

        ElseIf BGWProgress.Art = BGWProgressArt.FEHLER Then
            If chkAutostartDownload.Checked = False Then
                MessageBox.Show(BGWProgress.Meldung, "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False)
            End If
            Try
                Protokoll.WriteErrorEntry(BGWProgress.Meldung)
            Catch ex As Exception

            End Try

            ' The worker has normally already set e.Cancel and left DoWork; this also stops it if
            ' it is still running.
            BGWDownload.CancelAsync()
        ElseIf BGWProgress.Art = BGWProgressArt.MELDUNG Then
            Protokoll.WriteErrorEntry(BGWProgress.Meldung)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork ends and picks one outcome: error, cancel, success, or
    ''' any other result. It also re-enables the buttons and clears am_laden, which ends the wait
    ''' loop in the Closing handler.
    ''' </summary>
    Private Sub BGWDownload_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGWDownload.RunWorkerCompleted
        Dim fs As FileStream = Nothing
        cmdDownload.Enabled = True
        cmdAbbruch.Enabled = False
        am_laden = False
        lblGeschwindigkeit.Visible = False

        ' An exception from DoWork, in practice a failed chunk read; the partly written target
        ' file is deleted.
        If e.Error IsNot Nothing Then
            'Fehler aufgetreten...
            If chkAutostartDownload.Checked = False Then
                Meldung = "Ein Fehler ist beim Download aufgetreten. Bitte wiederholen Sie den Vorgang mit PROTOKOLL und mailen das Protokoll zur Überprüfung an Allerex." & VbCrLf
                Meldung = Meldung & e.Error.Message
                MessageBox.Show(Meldung, "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False)
            End If

            Try
                Protokoll.WriteErrorEntry("frmDownload: " & Meldung)
            Catch ex As Exception

            End Try

            Try
                File.Delete(lblZieldatei.Text.Trim)
            Catch ex As Exception

            End Try
            lblMeldung.Text = "Fehler..."
            ' When the form is shown as a dialog, assigning DialogResult closes it once this
            ' handler returns.
            Me.DialogResult = Windows.Forms.DialogResult.Abort

        ElseIf e.Cancelled = True Then
            'Wurde Abgebrochen...
            Try
                File.Delete(lblZieldatei.Text.Trim)
            Catch ex As Exception

            End Try
            Try
                Protokoll.WriteEntry("frmDownload: ABBRUCH", 999)
            Catch ex As Exception

            End Try
            lblMeldung.Text = "Abbruch..."

            Me.DialogResult = Windows.Forms.DialogResult.Abort

        ElseIf CInt(e.Result) = 100 Then
            Try
                Protokoll.WriteEntry("frmDownload: FERTIG", 999)
            Catch ex As Exception

            End Try


            'alles in Ordnung...
            If chkAutostartDownload.Checked = True Then 'CUSTOM für Fernwartung / automatischer Ablauf

                ' A minimum of 0 or non-numeric text is raised to 1, so an empty file is always
                ' rejected in autostart mode.
                If CLng(Val(lblMindestgröße.Text)) = 0 Then lblMindestgröße.Text = "1"
                ' Files below the minimum are deleted and reported as "ZU KLEIN" with DialogResult
                ' Ignore; e.g. a minimum of "2048" rejects a 2000-byte file.
                If FileLen(lblZieldatei.Text.Trim) < CLng(Val(lblMindestgröße.Text)) Then
                    Try
                        Kill(lblZieldatei.Text.Trim)
                    Catch ex As Exception

                    End Try
                    Rueckgabewert_im_Klartext = "ZU KLEIN"
                    Me.DialogResult = Windows.Forms.DialogResult.Ignore
                Else
                    'mehr als Mindestgröße...
                    If chkDownload_ist_Bilddatei.Checked = True Then  'soll es eine Bilddatei sein?
                        'Datei soll Bilddatei sein
                        Try
                            fs = New FileStream(lblZieldatei.Text.Trim, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            ' Decoding the file as an image serves only as a check; the image is
                            ' dropped at once, and any failure makes the result "KEIN BILD" and
                            ' deletes the file.
                            PBIstBilddatei.Image = Image.FromStream(fs)
                            PBIstBilddatei.Image = Nothing
                            fs.Close()
                            fs.Dispose()
                            Rueckgabewert_im_Klartext = "OK"
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        Catch ex As Exception
                            Rueckgabewert_im_Klartext = "KEIN BILD"
                            Me.DialogResult = Windows.Forms.DialogResult.Ignore
                            Try
                                Kill(lblZieldatei.Text.Trim)
                            Catch
                                '# mit Absicht
                            End Try
                            Try
                                PBIstBilddatei.Image = Nothing
                            Catch
                                '# mit Absicht
                            End Try
                            Try
                                fs.Close()
                                fs.Dispose()
                            Catch
                                '# mit Absicht
                            End Try

                            '# mit Absicht
                        End Try
                    Else

                        Rueckgabewert_im_Klartext = "OK"
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                    End If
                End If
                ' Autostart mode closes the form itself; manual mode leaves it open and only shows
                ' a success message.
                Me.Close()
            Else
                PBFortschritt.Value = PBFortschritt.Maximum
                Rueckgabewert_im_Klartext = "OK"
                Me.DialogResult = Windows.Forms.DialogResult.OK
                lblMeldung.Text = "Datei erfolgreich geladen..."
                MessageBox.Show("Datei erfolgreich geladen!", "Alles in Ordnung", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            'Fehler aufgetreten...
            If chkAutostartDownload.Checked = False Then
                Meldung = "Ein Fehler ist beim Download aufgetreten. Bitte wiederholen Sie den Vorgang mit PROTOKOLL und mailen das Protokoll zur Überprüfung an Allerex." & VbCrLf
                Meldung = Meldung & e.Error.Message
                MessageBox.Show(Meldung, "FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False)
            End If

            Try
                Protokoll.WriteErrorEntry("frmDownload: " & Meldung)
            Catch ex As Exception

            End Try

            Try
                File.Delete(lblZieldatei.Text.Trim)
            Catch ex As Exception

            End Try
            lblMeldung.Text = "Fehler..."
            Me.DialogResult = Windows.Forms.DialogResult.Abort

        End If

    End Sub
    ''' <summary>
    ''' Starts the Fernwartung program, looking first in the application's startup folder and then
    ''' at the path under CommonAppDataFolder. If neither exists it downloads the file with this
    ''' form as a modal, unattended dialog and starts it afterwards. The form is disposed after that
    ''' dialog, so it cannot be shown again.
    ''' </summary>
    Sub Fernwartung_starten()
        Dim StartDatei As String = System.Windows.Forms.Application.StartupPath & "\AllerexFernwartung.exe"
        Dim Rueckgabewert As System.Windows.Forms.DialogResult
        Dim check_Internetverbindung As Boolean
        Dim FWZieldatei As String = CommonAppDataFolder & "\AllerexFernwartung.exe"
        Dim FWQuelldatei As String
        Dim FWProgrammdatei As String = ""

        FWQuelldatei = "https://www.support-homepage.example/Dateien/AllerexFernwartung.exe"
        Dim p As New Process
        check_Internetverbindung = False
        Rueckgabewert = Windows.Forms.DialogResult.None

        If IO.File.Exists(StartDatei) = True Then
            FWProgrammdatei = StartDatei
        End If



        If FWProgrammdatei = "" Then
            'nicht vorhanden  (download --> u.U neueste version)

            If IO.File.Exists(FWZieldatei) = True Then
                FWProgrammdatei = FWZieldatei
            End If

        End If

        ' The wait cursor stays while the ping and the download run and is reset on every exit
        ' path.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        If FWProgrammdatei = "" Then

            Meldung = "Fernwartung im lokal nicht gefunden - es wird versucht diese aus dem Internet nachzuladen."
            Try
                Protokoll.WriteEntryProcedure(Meldung, 999)
            Catch ex As Exception

            End Try
            Try
                ' A 100 ms ping serves as the internet check; a timeout or an exception counts as
                ' no connection.
                If My.Computer.Network.Ping("www.google.de", 100) = True Then
                    check_Internetverbindung = True
                End If
            Catch ex As Exception
                check_Internetverbindung = False
            End Try

            If check_Internetverbindung = False Then
                Meldung = "Kann die notwendige Fernwartungsdatei nicht laden - ein Ping auf www.google.de hat nicht funktioniert - möglicherweise besteht keine Internetverbindung." & vbCrLf
                Meldung = Meldung & "Bitte laden Sie die Datei über die Homepage: www.support-homepage.example" & VbCrLf

                Try
                    Protokoll.WriteErrorEntry(Meldung)
                Catch

                End Try
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                MsgBox(Meldung)
                If System.IO.File.Exists(FWZieldatei) = True Then
                    System.IO.File.Delete(FWZieldatei)
                End If
                Exit Sub
            End If

            ' Sets up the form for an unattended download: no credentials, no image check, and
            ' autostart, so Shown starts the download and RunWorkerCompleted closes the form.
            Me.lblBenutzername.Text = ""
            Me.lblKennwort.Text = ""
            Me.lblQuelldatei.Text = FWQuelldatei.Trim
            Me.lblZieldatei.Text = FWZieldatei.Trim
            Me.chkDownload_ist_Bilddatei.Checked = False
            chkAutostartDownload.Checked = True
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "AllerexFernwartung wird geladen."
            Me.BringToFront()
            Try
                ' Blocks until RunWorkerCompleted closes the form; the DialogResult it set is
                ' returned here.
                Rueckgabewert = ShowDialog()
            Catch ex As Exception

            End Try
            ' Ignore means the file was too small or rejected and already deleted; clearing the
            ' path makes the Exists check below fail and report it.
            If Rueckgabewert = System.Windows.Forms.DialogResult.Ignore Then
                FWZieldatei = ""
            ElseIf Rueckgabewert = System.Windows.Forms.DialogResult.Abort Then
                Meldung = "Die Datei " & FWQuelldatei & " konnte nicht geladen werden." & VbCrLf
                Meldung = Meldung & "Prüfen Sie das Protokoll und / oder kontaktieren Sie Allerex, falls das Programm nicht starten sollte." & VbCrLf

                Meldung = Meldung & "Bitte laden Sie die Datei über die Homepage: www.support-homepage.example"

                Try
                    Protokoll.WriteEntry(Meldung, 999)
                Catch

                End Try
                MessageBox.Show(Meldung)
            End If
            ' After this the form instance is unusable; only local variables are used from here
            ' on.
            Me.Dispose()

            If System.IO.File.Exists(FWZieldatei) = False Then
                Meldung = "Kann Fernwartungsdatei: " & FWZieldatei & " nicht finden." & VbCrLf
                Meldung = Meldung & "Bitte laden Sie die Datei über die Homepage: www.support-homepage.example"
                Try
                    Protokoll.WriteEntryProcedure(Meldung, 999)
                Catch

                End Try

                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                MsgBox(Meldung)

                Exit Sub
            End If

            FWProgrammdatei = FWZieldatei
        Else
            Try
                Protokoll.WriteEntry("Fernwartung wird gestartet aus diesem Ordner: " & FWProgrammdatei, 999)
            Catch

            End Try
        End If  'FWProgrammdatei = ""
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Defensive exit: the branches above leave FWProgrammdatei set or have already left the
        ' method.
        If FWProgrammdatei = "" Then
            Exit Sub
        End If

        Try
            p.StartInfo.FileName = FWProgrammdatei
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p.Start()
        Catch exP1 As Exception
            Meldung = "Die Fernwartung konnte nicht gestartet werden. Der Ordner, in dem die Datei liegt wird nun geöffnet."
            Try
                Protokoll.WriteErrorEntry(Meldung & VbCrLf & exP1.Message)
            Catch

            End Try
            ' If the program cannot be started, the folder containing it is handed to the shell
            ' instead, so the user can start the file by hand.
            p.StartInfo.FileName = System.IO.Path.GetDirectoryName(FWProgrammdatei)
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p.Start()
        End Try

    End Sub
End Class
