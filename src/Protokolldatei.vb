' Writes timestamped text lines to a log file that the constructor recreates empty and opens with
' auto flush. WriteEntry and WriteEntryProcedure share the global switch Protokollfunktion, the
' threshold Protokoll_Protokollierstufe and the last-entry field Protokoll_LetzterEintrag, which
' they use to filter by level and drop repeats. WriteErrorEntry skips both filters and can also
' send the text by mail through ProtokollParameter. Close releases the writer and stream.
Option Strict Off
Option Explicit On

Imports System.IO
Public Class Protokolldatei
    Private protokollPfad As String
    Dim ProtokollFilestream As FileStream
        Dim ProtokollStreamWriter As StreamWriter
    ' erstellt das Protokoll
    Public Sub New(ByVal Pfad As String)
        Dim ex As Exception
        ' löscht erstmal die Protokolldatei, sofern pfad <> "" ist
        If Pfad <> "" Then
            ' Any exception while deleting the old file shows a critical message box and ends the
            ' whole program through End.
            Try
                If File.Exists(Pfad) Then
                    File.Delete(Pfad)
                End If
            Catch ex
                MsgBox("Die Protokolldatei ist durch ein anderes Programm gesperrt und kann nicht überschrieben werden. Das Programm wird beendet.", MsgBoxStyle.Critical, "Protokolldatei kann nicht erstellt werden.")
                End
            End Try
            ' Mail on hard errors is switched off here, so WriteErrorEntry sends nothing until
            ' this flag is set True again.
            ProtokollParameter.EmailNotice_Hard_Error = False
            ' FileShare.Read lets other programs read the log while it is open, and AutoFlush
            ' writes each line out at once.
            ProtokollFilestream = New FileStream(Pfad, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
            ProtokollStreamWriter = New StreamWriter(ProtokollFilestream)
            ProtokollStreamWriter.AutoFlush = True
        End If
    End Sub

    Public Sub WriteEntry(ByVal message As String, Optional ByVal Protokollstufe As Integer = 999)
        If Not Protokollfunktion Then
            Exit Sub
        End If
        Dim EintragString As String = ""
        ' Ohne Parameter wird immer protokolliert
        If Protokollstufe <> 999 Then
            ' Level 999 is the default and is always logged, 0 is never logged, and higher levels
            ' pass only up to the threshold; with threshold 5, level 3 is written and level 10 is
            ' dropped.
            Select Case Protokollstufe
                Case 0
                    Exit Sub
                Case Is > Protokoll_Protokollierstufe
                    Exit Sub
            End Select
        End If

        ' zeilenumbruch in Message wird berücksichtigt.
        message = message.Replace(vbCrLf, vbCrLf & Space(22))

        EintragString = Now.ToString & " - " & message
        ' The comparison includes the timestamp, so the same message is dropped only when it
        ' repeats with identical timestamp text.
        If Protokoll_LetzterEintrag = EintragString Then Exit Sub

        Try
            Protokoll_LetzterEintrag = EintragString
            ' When the path was empty the writer is Nothing, and the catch silently discards the
            ' entry.
            ProtokollStreamWriter.WriteLine(EintragString)
        Catch Ex As Exception

        End Try
    End Sub

    Public Sub WriteEntryProcedure(ByVal message As String, Optional ByVal Protokollstufe As Integer = 999)
        If Not Protokollfunktion Then Exit Sub
        Dim EintragString As String = ""
        ' Ohne Parameter wird immer protokolliert
        If Protokollstufe <> 999 Then
            Select Case Protokollstufe
                Case 0
                    Exit Sub
                Case Is > Protokoll_Protokollierstufe
                    Exit Sub
            End Select
        End If

        ' zeilenumbruch wird berücksichtigt.
        message = message.Replace(vbCrLf, vbCrLf & Space(22))

        Try
            ' If the caller lookup throws, the message is still logged without the prefix.
            message = GetCallingProcedure() & ":" & message
        Catch ex As Exception

        End Try

        EintragString = Now.ToString & " - " & message
        If Protokoll_LetzterEintrag = EintragString Then Exit Sub
        Try
            Protokoll_LetzterEintrag = EintragString
            ProtokollStreamWriter.WriteLine(EintragString)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub WriteErrorEntry(ByVal message As String)
        Dim ergebnis As String = ""
        ' zeilenumbruch wird berücksichtigt.
        message = message.Replace(vbCrLf, vbCrLf & Space(22))

        ' Error entries bypass the level filter and the repeat check.
        message = Now.ToString & " - !!! AUSNAHMEFEHLER - " & GetCallingProcedure() & ":" & message
        If Protokollfunktion Then
        Try
            ProtokollStreamWriter.WriteLine(message)
        Catch ex As Exception

        End Try
        End If

        If Not IsNothing(ProtokollParameter) Then
            If ProtokollParameter.EmailNotice_Hard_Error Then
                ergebnis = SendSMTPeMail(ProtokollParameter.Mailto, ProtokollParameter.Mailfrom, _
                           "Ausnahmefehler im " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name, _
                            message, ProtokollParameter.SMTPServer, ProtokollParameter.Prio, Nothing, ProtokollParameter.AuthUser, _
                            ProtokollParameter.AuthPassword, ProtokollParameter.SMTPPort, "")

                ' Any result other than this exact text is logged as a mail failure.
                If ergebnis <> "Mail wurde verschickt." Then
                    Protokoll.WriteEntry("Ausnahmefehler - Protokoll Emailversand: " & ergebnis)
                End If
            End If
        End If

    End Sub

    Public Sub Close()
        ' The writer is closed before its stream, and both stay Nothing when the path was empty.
        If Not ProtokollStreamWriter Is Nothing Then
            ProtokollStreamWriter.Close()
        End If
        If Not ProtokollFilestream Is Nothing Then
            ProtokollFilestream.Close()
        End If
    End Sub

End Class
