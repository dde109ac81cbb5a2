Namespace Global.CodePPC.General
    ''' <summary>
    ''' Keeps an application's settings as strings in the registry, under HKEY_CURRENT_USER
    ''' Software\&lt;app&gt;\&lt;section&gt;, as the Pocket PC does.
    ''' </summary>
    Public Class Tools

        Public Shared Function GetSetting(ByVal wAppName As String, ByVal wSection As String, ByVal wKey As String, ByVal wDefault As String) As String
            ' An absent key or value gives the default.
            Using lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CheminCle(wAppName, wSection))
                If lKey Is Nothing Then Return wDefault
                Return CStr(lKey.GetValue(wKey, wDefault))
            End Using
        End Function

        Public Shared Sub SaveSetting(ByVal wAppName As String, ByVal wSection As String, ByVal wKey As String, ByVal wValue As String)
            Using lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(CheminCle(wAppName, wSection))
                lKey.SetValue(wKey, wValue)
            End Using
        End Sub

        Private Shared Function CheminCle(ByVal wAppName As String, ByVal wSection As String) As String
            Return String.Format("Software\{0}\{1}", wAppName, wSection)
        End Function

    End Class
End Namespace
