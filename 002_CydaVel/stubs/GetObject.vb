' Stand-in for COM's GetObject, which fails under Mono: answers the two monikers that Module1 uses with the
' WMI and ADSI stand-ins. VB finds this module of the root namespace before Interaction.GetObject.
Public Module ComMonikers

    Public Function GetObject(ByVal PathName As String) As Object
        If PathName.StartsWith("winmgmts:") Then
            Return New WmiService()
        End If
        Dim user As Match = Regex.Match(PathName, "^WinNT://[^/]+/(.+), user$")
        If user.Success Then
            Return New AdsiUser(user.Groups(1).Value)
        End If
        Throw New Exception("Cannot create ActiveX component.")
    End Function

End Module
