' Part of the working replacement of the framework assembly (see Registry.vb): logging, the
' resource files of a task, and a plain stand-in for the window functions of user32.dll, which
' can't be had here: there are no windows of the word processor to find, so none is found.
Imports System.IO
Imports System.Reflection

Public Class LogUtility
    Public Shared Sub WriteEntry(method As MethodBase, message As String, type As TraceEventType)
        Trace.WriteLine(String.Format("{0} {1}.{2}: {3}", type, method.DeclaringType.Name, method.Name, message))
    End Sub

    Public Shared Sub WriteException(ex As Exception, type As TraceEventType, message As String)
        Trace.WriteLine(String.Format("{0} {1}: {2}", type, message, ex))
    End Sub
End Class

Public Class FileUtility
    ''' <summary>The file of that name beside the current work document.</summary>
    Public Shared Function ResourceFileInDocument(file As FileInfo) As FileInfo
        Dim folder = TestManager.Instance.CurrentTestContent.WorkDocumentFile.DirectoryName
        Return New FileInfo(Path.Combine(folder, file.Name))
    End Function
End Class

Public Class User32APIUtility
    Public Enum GetWindow_Cmd
        GW_CHILD = 5
    End Enum

    Public Shared Function FindWindow(className As String, windowName As String) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
        Return False
    End Function

    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Shared Function GetWindow(hWnd As IntPtr, cmd As GetWindow_Cmd) As IntPtr
        Return IntPtr.Zero
    End Function
End Class
