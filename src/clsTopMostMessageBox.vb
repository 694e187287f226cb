Option Strict Off
Option Explicit On

Public Class clsTopMostMessageBox

    ''' <summary>
    ''' Gives the message box a 1x1 topmost owner form placed outside the screen, so the dialog
    ''' shows in front of other windows.
    ''' </summary>
    Public Shared Function Show(ByVal message As String, ByVal title As String, ByVal buttons As MessageBoxButtons, ByVal icons As MessageBoxIcon, ByVal defbutton As MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        ' Null is die Lösung
        ' Erstellt eine Null Form mit der Owner für ein Message Dialog ausserhalb des Bildschirmes
        ' --> Startup form für Run Application ist eine Null Form
        ' das hält die App aus der Taskbar fern
        Dim nullForm As New Form
        ' Null Size Form
        nullForm.Size = New System.Drawing.Size(1, 1)
        ' Position ausserhalb des Bilschirms
        nullForm.StartPosition = FormStartPosition.Manual
        Dim objRectangle As Drawing.Rectangle = SystemInformation.VirtualScreen
        nullForm.Location = New System.Drawing.Point(objRectangle.Bottom + 10, objRectangle.Right + 10)
        ' Messagebox erstellen ( Owner = Null Form, Modal, Nicht sichtbar)
        nullForm.Show()
        nullForm.Focus()
        nullForm.BringToFront()
        nullForm.TopMost = True
        Show = MessageBox.Show(nullForm, message, title, buttons, icons, defbutton)
        ' MessageBox.Show blocks until the dialog closes, so the owner form can be disposed right
        ' after.
        nullForm.Dispose()
    End Function

End Class
