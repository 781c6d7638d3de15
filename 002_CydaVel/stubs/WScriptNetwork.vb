' Stand-in for Windows Script Host's WScript.Network COM object, which CreateObject finds by its ProgId.
<ProgId("WScript.Network")>
Public Class WshNetwork

    Public ReadOnly Property UserName As String = Environment.UserName

    Public ReadOnly Property ComputerName As String = Environment.MachineName

End Class
