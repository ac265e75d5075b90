''' <summary>
''' The device registry as the script's registry statements and getowner use it. Root key numbers:
''' 0 classes root, 1 current user, 2 local machine, 3 users. Each call returns 0 on success and 1
''' on failure, as the device's registry calls return an error code.
''' </summary>
Public Class Registry

    Private Shared Function RootKey(ByVal root As Integer) As Microsoft.Win32.RegistryKey
        Select Case root
            Case 0
                Return Microsoft.Win32.Registry.ClassesRoot
            Case 1
                Return Microsoft.Win32.Registry.CurrentUser
            Case 2
                Return Microsoft.Win32.Registry.LocalMachine
            Case 3
                Return Microsoft.Win32.Registry.Users
        End Select
        Return Nothing
    End Function

    Public Shared Function CreateKey(ByVal root As Integer, ByVal subkey As String) As Integer
        Try
            RootKey(root).CreateSubKey(subkey).Close()
            Return 0
        Catch
            Return 1
        End Try
    End Function

    Public Shared Function DeleteKey(ByVal root As Integer, ByVal subkey As String) As Integer
        Try
            RootKey(root).DeleteSubKeyTree(subkey)
            Return 0
        Catch
            Return 1
        End Try
    End Function

    Public Shared Function GetStringValue(ByVal root As Integer, ByVal subkey As String, ByVal name As String, ByRef value As String) As Integer
        Try
            Using key As Microsoft.Win32.RegistryKey = RootKey(root).OpenSubKey(subkey)
                value = key.GetValue(name).ToString
            End Using
            Return 0
        Catch
            Return 1
        End Try
    End Function

    Public Shared Function CreateValueString(ByVal root As Integer, ByVal subkey As String, ByVal name As String, ByVal value As String) As Integer
        Try
            Using key As Microsoft.Win32.RegistryKey = RootKey(root).CreateSubKey(subkey)
                key.SetValue(name, value)
            End Using
            Return 0
        Catch
            Return 1
        End Try
    End Function

    Public Shared Function DeleteValue(ByVal root As Integer, ByVal subkey As String, ByVal name As String) As Integer
        Try
            Using key As Microsoft.Win32.RegistryKey = RootKey(root).OpenSubKey(subkey, True)
                key.DeleteValue(name)
            End Using
            Return 0
        Catch
            Return 1
        End Try
    End Function

End Class
