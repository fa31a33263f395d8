' Stand-in for the Windows shell's automation object (Shell32.Shell, ProgId Shell.Application): its
' Windows() lists the open stand-in browsers.
Imports System.Runtime.InteropServices

Namespace Shell32

    <ProgId("Shell.Application"), ComVisible(True)>
    Public Class Shell
        ''' <summary>Opens a visible browser on about:blank when none is open, as a Windows user has one.</summary>
        Public Sub New()
            If SHDocVw.WebBrowser.Open.Count = 0 Then
                Dim b As New SHDocVw.WebBrowser
                b.Visible = True
                b.Navigate("about:blank")
            End If
        End Sub

        Public Function Windows() As Object
            Return New mshtml.HTMLCollection(SHDocVw.WebBrowser.Open.ToArray())
        End Function
    End Class

End Namespace
