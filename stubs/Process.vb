' Stand-in for the shell opening a web link, built on machines that are not Windows: Mono's
' Process.Start(url) throws Win32Exception "Cannot find the specified file" even with xdg-utils
' installed. Start hands the address to xdg-open, which opens it in the desktop's browser or in the
' one that BROWSER names. This class hides the framework's Process, which is reached through its
' assembly.
Namespace Global.System.Diagnostics
    Public Class Process
        Public Shared Sub Start(ByVal fileName As String)
            GetType(ProcessStartInfo).Assembly.GetType("System.Diagnostics.Process").GetMethod("Start", {GetType(String), GetType(String)}).Invoke(Nothing, {"xdg-open", fileName})
        End Sub
    End Class
End Namespace
