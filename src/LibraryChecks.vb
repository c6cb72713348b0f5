' Checks whether the WebView2 runtime is registered by probing registry keys. CheckForWebView2
' only writes the result to debug output, while IsWebView2Installed does the probing and can be
' called on its own.
Imports Microsoft.Win32
Module LibraryChecks
    Public Sub CheckForWebView2()

        ' Check if WebView2 is installed
        If (IsWebView2Installed()) Then
            Debug.Print("WebView2 is installed.")
        Else
            Debug.Print("WebView2 is not installed.")
        End If

    End Sub

    Public Function IsWebView2Installed() As Boolean
        Dim registryPath32bit As String = "SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
        Dim registryPath64bit As String = "SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"

        ' Three locations are tried in order: the 64-bit machine path, the WOW6432Node machine
        ' path, then the per-user path. The first key that opens decides the result and is closed
        ' before returning.
        Dim webView2Key As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(registryPath64bit, False)
        If webView2Key IsNot Nothing Then
            webView2Key.Close()
            Return True
        End If

        webView2Key = My.Computer.Registry.LocalMachine.OpenSubKey(registryPath32bit, False)
        If webView2Key IsNot Nothing Then
            webView2Key.Close()
            Return True
        End If

        webView2Key = My.Computer.Registry.CurrentUser.OpenSubKey(registryPath64bit, False)
        If webView2Key IsNot Nothing Then
            webView2Key.Close()
            Return True
        End If

        ' This is reached only when none of the three keys could be opened.
        Return False
    End Function
End Module
