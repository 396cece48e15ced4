Imports System.Runtime.InteropServices

''' <summary>
''' The script engine that the XPLM host creates by its ProgId; every CMainModule entry point is
''' reachable on it by name.
''' </summary>
<ComVisible(True), ProgId("ValriNor.CScriptEngine")>
Public Class CScriptEngine
    Inherits CMainModule
End Class
