' Stand-in for the SHDocVw COM interop library (Windows only): the one member of IWebBrowser2 that
' silentWebBrowser sets. On Mono no browser engine hands in such an object.
Public Interface IWebBrowser2
    Property Silent As Boolean
End Interface
