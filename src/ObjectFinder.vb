Option Strict Off
Option Explicit On

Imports System.Reflection

' Diese Class sucht sich die geforderte Form innerhalb der Application und erstellt die Instanz mit 'CreateFormInstance dazu muß das Projekt als DLL kompiliert werden.
Public Class ObjectFinder
    ''' <summary>
    ''' Names without a dot get the executing assembly's name as a prefix. Returns Nothing on any
    ''' exception.
    ''' </summary>
    Public Shared Function CreateObjectInstance(ByVal objectName As String) As Object
        ' Check to see if objectName includes a period.
        ' If not, use current executing name space.
        Dim biz As String = ""
        Try
        If objectName.LastIndexOf(".") = -1 Then
            biz = Reflection.Assembly.GetExecutingAssembly.GetName.Name
            ' bei Remoteaufrufen wird das Namespace mituebergeben, an dieser stelle muß dann alles, was nach .biz kommt abgeschnitten werden.
            If InStr(biz, ".biz") > 0 Then
                ' Example: assembly name "App.biz.Server" and "Form1" give "App.Form1".
                biz = Left(biz, InStr(biz, ".biz") - 1)
            End If
            objectName = biz & "." & objectName
        End If
            Protokoll.WriteEntry("CreateObject: ObjectName: " & objectName, 10)
        Return System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(objectName)
        Catch ex As Exception
            Protokoll.WriteEntry("Ein Fehler ist aufgetreten bei 'CreateObjectInctance: " & ex.Message & vbCrLf)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' An object that is not a Form fails the implicit cast here, outside the Try.
    ''' </summary>
    Public Shared Function CreateForm(ByVal formName As String) As Windows.Forms.Form
        ' abdeckung für formen im namespace 
        Return CreateObjectInstance(formName)
    End Function
End Class
