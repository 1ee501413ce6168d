' Helpers to end the running macro and release COM wrappers.
Namespace JalbeNix
Public Module _Utility
    Public Sub StopDebugging()
        System.Threading.Thread.CurrentThread.Abort()
    End Sub

    Private Sub ReleaseIfComObject(ByVal o As Object)
        If Runtime.InteropServices.Marshal.IsComObject(o) Then
            Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
    End Sub

    Public Sub ReleaseObject(ByVal o As Object)
        ' IsComObject throws on Nothing; the empty catch absorbs that and any release failure.
        Try
            ReleaseIfComObject(o)
        Catch ex As Exception
        End Try
    End Sub
End Module
End Namespace
