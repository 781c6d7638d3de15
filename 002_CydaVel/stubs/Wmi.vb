' Stand-in for WMI's Win32_Service (Windows' service manager is a host program): a service is a key under
' HKLM SYSTEM\CurrentControlSet\Services, which keeps its start mode, log-on account, password and state.
Public Class WmiService

    ''' <summary>
    ''' Ends in a backslash so a service name can be appended directly; Win32Service builds its
    ''' writable key path from this same constant.
    ''' </summary>
    Friend Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services\"

    ' Takes only: Select * from Win32_Service where Name = '...' [or Name = '...' ...]
    Public Function ExecQuery(ByVal query As String) As List(Of Win32Service)
        ' A repeated group keeps every capture, so group 1 holds the first name and group 3 holds
        ' each later "or" name. For example, "... Name = 'A' or Name = 'B' or Name = 'C'" yields A
        ' from group 1 and B, C from group 3. Names containing an apostrophe cannot match.
        Dim wql As Match = Regex.Match(query, "^Select \* from Win32_Service where Name = '([^']*)'( or Name = '([^']*)')*$", RegexOptions.IgnoreCase)
        If Not wql.Success Then
            ' Any other query shape throws a COMException rather than returning an empty list.
            Throw New COMException("Invalid query", &H80041017)
        End If
        Dim services As New List(Of Win32Service)
        ' Names are visited in query order: the first name, then the "or" names.
        For Each name As Capture In wql.Groups(1).Captures.Cast(Of Capture).Concat(wql.Groups(3).Captures.Cast(Of Capture))
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey & name.Value)
                ' A name with no key under Services is dropped without error, so the list can be
                ' shorter than the query. The tests rely on this when ISSM is deleted and count 7
                ' is expected.
                If key IsNot Nothing Then
                    services.Add(New Win32Service(name.Value))
                End If
            End Using
        Next
        Return services
    End Function

End Class

Public Class Win32Service

    ''' <summary>
    ''' The array index is the number stored as Start: Automatic gives 2, Manual 3, Disabled 4. A
    ''' mode not in the list gives -1 from Array.IndexOf.
    ''' </summary>
    Private Shared ReadOnly StartModes() As String = {"Boot", "System", "Automatic", "Manual", "Disabled"}

    Public ReadOnly Property Name As String

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' Opens the service key writable on every call. It returns 0 so StartService, StopService and
    ''' Change report success.
    ''' </summary>
    Private Function Save(ByVal valueName As String, ByVal value As Object) As Integer
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(WmiService.ServicesKey & Name, True)
            key.SetValue(valueName, value)
        End Using
        Return 0
    End Function

    Public Function StartService() As Integer
        Return Save("State", "Running")
    End Function

    Public Function StopService() As Integer
        Return Save("State", "Stopped")
    End Function

    Public Function Change(Optional ByVal DisplayName As String = Nothing, Optional ByVal PathName As String = Nothing,
                           Optional ByVal ServiceType As Object = Nothing, Optional ByVal ErrorControl As Object = Nothing,
                           Optional ByVal StartMode As String = Nothing, Optional ByVal DesktopInteract As Object = Nothing,
                           Optional ByVal StartName As String = Nothing, Optional ByVal StartPassword As String = Nothing) As Integer
        ' Each argument that is not Nothing is saved as its own value. DisplayName, PathName,
        ' ServiceType, ErrorControl and DesktopInteract are accepted but never stored.
        If StartMode IsNot Nothing Then Save("Start", Array.IndexOf(StartModes, StartMode))
        If StartName IsNot Nothing Then Save("ObjectName", StartName)
        If StartPassword IsNot Nothing Then Save("Password", StartPassword)
        Return 0
    End Function

End Class
