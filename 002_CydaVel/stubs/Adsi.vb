' Stand-in for an ADSI WinNT user object: the local account is a key of this stand-in's own, HKLM
' SAM\Accounts\<name>, with values Password and UserFlags. Put changes only the cache; SetInfo writes it.
Public Class AdsiUser

    Private ReadOnly accountKey As String
    Private ReadOnly cache As New Dictionary(Of String, Object)

    Public Sub New(ByVal userName As String)
        accountKey = "SAM\Accounts\" & userName
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(accountKey)
            If key Is Nothing Then
                Throw New COMException("The user name could not be found.", &H800708AD)
            End If
        End Using
    End Sub

    Public Sub SetPassword(ByVal password As String)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(accountKey, True)
            key.SetValue("Password", password)
        End Using
    End Sub

    Public Function [Get](ByVal name As String) As Object
        If cache.ContainsKey(name) Then Return cache(name)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(accountKey)
            Return key.GetValue(name)
        End Using
    End Function

    Public Sub Put(ByVal name As String, ByVal value As Object)
        cache(name) = value
    End Sub

    Public Sub SetInfo()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(accountKey, True)
            For Each change In cache
                key.SetValue(change.Key, change.Value)
            Next
        End Using
    End Sub

End Class
