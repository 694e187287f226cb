''' <summary>
''' Ein Lauf von Check4DLL, wie ihn ein Benutzer startet: eigener Ordner mit dem gebauten Programm,
''' DLLCHECK.TXT daneben, HTTP-Server auf Loopback, Meldungsfenster werden mit OK beantwortet.
''' </summary>
Public Class Programmlauf
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per instance keeps parallel or leftover runs from sharing a folder.
    ''' </summary>
    Public ReadOnly Ordner As String = Path.Combine(Path.GetTempPath(), "Check4DLL-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Maps a request path without its leading slash to the bytes served; names missing from it get
    ''' 404.
    ''' </summary>
    Public ReadOnly Dateien As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Request names in arrival order. Handlers run on pool threads, so they lock the list while
    ''' adding to it.
    ''' </summary>
    Public ReadOnly Anfragen As New List(Of String)
    ''' <summary>
    ''' Milliseconds to sleep after each 4096-byte chunk; 0 serves at full speed.
    ''' </summary>
    Public Verzoegerung As Integer = 0
    Public ReadOnly Port As Integer = FreierPort()
    Private ReadOnly Listener As New HttpListener
    Private Shared ReadOnly Basis As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
    ' tests/Check4DLL.Tests/bin/<Konfiguration>/net48 liegt fünf Ebenen unter dem Projektordner.
    Private Shared ReadOnly Projekt As String = Path.GetFullPath(Path.Combine(Basis.FullName, "..", "..", "..", "..", ".."))

    Public Sub New()
        Directory.CreateDirectory(Ordner)
        ' Basis.Parent.Name is the build configuration folder, so the program is copied from the
        ' same configuration as the test assembly.
        For Each f In Directory.GetFiles(Path.Combine(Projekt, "src", "bin", Basis.Parent.Name, "net48"))
            If f.EndsWith(".exe") OrElse f.EndsWith(".dll") OrElse f.EndsWith(".config") Then File.Copy(f, Path.Combine(Ordner, Path.GetFileName(f)))
        Next
        ' Url("") ends in "/", which HttpListener requires for a prefix.
        Listener.Prefixes.Add(Url(""))
        Listener.Start()
        ' A background thread doesn't keep the test host alive if Dispose is never reached.
        Dim t As New Thread(AddressOf Bedienen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Shared Function FreierPort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        ' Port 0 makes the OS pick an unused port; the listener is stopped at once so the caller
        ' can bind it.
        FreierPort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Function Url(ByVal Name As String) As String
        Return "http://127.0.0.1:" & Port & "/" & Name
    End Function

    Public Shared Function MD5(ByVal Inhalt As Byte()) As String
        Return BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(Inhalt)).Replace("-", "")
    End Function

    Public Shared Function Zufallsdaten(ByVal Laenge As Integer) As Byte()
        Dim b(Laenge - 1) As Byte
        Call New Random().NextBytes(b)
        Return b
    End Function

    ''' <summary>Schreibt DLLCHECK.TXT mit CRLF-Zeilenenden.</summary>
    Public Sub Liste(ByVal ParamArray Zeilen As String())
        File.WriteAllText(Path.Combine(Ordner, "DLLCHECK.TXT"), String.Join(vbCrLf, Zeilen) & vbCrLf)
    End Sub

    Public Function Datei(ByVal Name As String) As String
        Return Path.Combine(Ordner, Name)
    End Function

    Public ReadOnly Property Protokoll As String
        Get
            Return File.ReadAllText(Datei("Check4DLL.txt"))
        End Get
    End Property

    Private Sub Bedienen()
        While Listener.IsListening
            Try
                ' GetContext blocks until a request arrives, and each request is handled on a pool
                ' thread so a throttled download doesn't hold up others. Once Dispose closes the
                ' listener, GetContext throws and the loop ends.
                ThreadPool.QueueUserWorkItem(AddressOf Antworten, Listener.GetContext())
            Catch
                Return
            End Try
        End While
    End Sub

    Private Sub Antworten(ByVal o As Object)
        Dim k As HttpListenerContext = o
        Dim Name = k.Request.Url.AbsolutePath.TrimStart("/"c)
        SyncLock Anfragen
            Anfragen.Add(Name)
        End SyncLock
        Try
            If Not Dateien.ContainsKey(Name) Then
                k.Response.StatusCode = 404
            Else
                Dim Inhalt = Dateien(Name)
                ' The length is set before any bytes are written so the client knows the full
                ' size. For example, 300000 bytes go out as 73 full chunks and one of 992 bytes.
                k.Response.ContentLength64 = Inhalt.Length
                For i = 0 To Inhalt.Length - 1 Step 4096
                    k.Response.OutputStream.Write(Inhalt, i, Math.Min(4096, Inhalt.Length - i))
                    ' Flushing each chunk before sleeping lets the client see the slow, steady
                    ' rate that the speed test measures.
                    k.Response.OutputStream.Flush()
                    Thread.Sleep(Verzoegerung)
                Next
            End If
            k.Response.Close()
        Catch
            ' Der Client hat abgebrochen.
        End Try
    End Sub

    Public Shared Function Xdotool(ByVal Argumente As String) As String
        Dim i As New ProcessStartInfo("xdotool", Argumente) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(i)
            ' Standard output is read to the end before WaitForExit, so a full pipe can't block
            ' the child process.
            Xdotool = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
        End Using
    End Function

    ''' <summary>Erstes sichtbares Fenster, dessen Name zum Muster passt, sonst "".</summary>
    Public Shared Function Fenster(ByVal Muster As String) As String
        ' An empty search result splits into one empty string, which gives the "" for "no window".
        Return Xdotool("search --onlyvisible --name """ & Muster & """").Split(CChar(vbLf))(0)
    End Function

    ''' <summary>
    ''' Startet Check4DLL.exe mit MONO_IOMAP=all; online zeigt www.google.de über stubs/hosts auf
    ''' diesen Rechner. Beantwortet jedes Meldungsfenster mit OK und gibt ihre Anzahl zurück.
    ''' </summary>
    Public Function Starten(Optional ByVal Online As Boolean = True, Optional ByVal Waehrenddessen As Action = Nothing) As Integer
        Dim i As New ProcessStartInfo With {.WorkingDirectory = Ordner, .UseShellExecute = False}
        If Online Then
            i.FileName = "unshare"
            ' unshare -m gives the program a private mount namespace, so the bind mount replaces
            ' /etc/hosts only for this process.
            i.Arguments = "-m sh -c ""mount --bind '" & Path.Combine(Projekt, "stubs", "hosts") & "' /etc/hosts && exec mono Check4DLL.exe"""
        Else
            i.FileName = "mono"
            i.Arguments = "Check4DLL.exe"
        End If
        ' MONO_IOMAP=all lets Mono find files whose names differ only in upper and lower case.
        i.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim Meldungen = 0
        Dim Ende = Now.AddSeconds(120)
        Using p = Process.Start(i)
            ' Polls every 300 ms and gives up after 120 seconds, killing the process so a hanging
            ' dialog doesn't block the test run.
            While Not p.WaitForExit(300)
                If Now > Ende Then
                    p.Kill()
                    Throw New TimeoutException("Check4DLL hat sich nicht selbst beendet.")
                End If
                Dim OK = Fenster("^OK$")
                If OK <> "" Then
                    Xdotool("key Return")
                    Meldungen += 1
                    ' Waits until this dialog's window is gone or the program exits, so one dialog
                    ' is never counted twice.
                    While Fenster("^OK$") = OK AndAlso Not p.WaitForExit(100)
                    End While
                End If
                If Waehrenddessen IsNot Nothing Then Waehrenddessen()
            End While
        End Using
        Return Meldungen
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes GetContext throw, which ends the serving thread.
        Listener.Close()
        Try
            ' Errors while deleting are ignored, so cleanup doesn't hide the test's own result.
            Directory.Delete(Ordner, True)
        Catch
        End Try
    End Sub
End Class
