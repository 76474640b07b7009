' Wraps the Windows registry behind shared methods that take a full key path such as
' "HKCU\Software\A", supporting only the classes-root, current-user and local-machine hives. The
' nested Helper splits each path into a root key and a subkey path, and opens the key. The outer
' methods then create, delete, read or write through it. Each public operation first clears
' LastFailed. It reports failure by setting that flag rather than throwing: either directly, or
' through HandleEx when an exception is caught.
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices

Public Class mRegistry
    ''' <summary>
    ''' True after the latest operation failed. Every public method resets it to False on entry.
    ''' </summary>
    Public Shared LastFailed As Boolean
    ''' <summary>
    ''' Written only by HandleEx, never reset on entry, so it describes the most recently caught
    ''' exception. True means it was a security or access-denied error.
    ''' </summary>
    Public Shared LastFailedS As Boolean
    Public Class Helper

        ''' <summary>
        ''' Only the text before the first backslash is matched, ignoring case. Any other hive name,
        ''' such as "HKU", gives Nothing.
        ''' </summary>
        Public Shared Function getRootKey(ByVal KeyPath As String) As RegistryKey
            If KeyPath.Contains("\") Then KeyPath = KeyPath.Split("\"c)(0)
            Select Case KeyPath.ToUpper
                Case "HKEY_CLASSES_ROOT", "HKCR"
                    Return Registry.ClassesRoot
                Case "HKEY_CURRENT_USER", "HKCU"
                    Return Registry.CurrentUser
                Case "HKEY_LOCAL_MACHINE", "HKLM"
                    Return Registry.LocalMachine
            End Select
            Return Nothing
        End Function
        Public Shared Function NativeKeyPath(ByVal KeyPath As String) As String
            Dim rk As RegistryKey = getRootKey(KeyPath)
            If rk Is Nothing Then Return Nothing
            Dim result As String = ""
            ' Compares by reference against the shared root keys that getRootKey hands out.
            Select Case True
                Case rk Is Registry.ClassesRoot : result = "CLASSES_ROOT"
                Case rk Is Registry.CurrentUser : result = "CURRENT_USER"
                Case rk Is Registry.LocalMachine : result = "MACHINE"
            End Select
            ' For example, "HKLM\Software\A" gives "MACHINE\Software\A", and "HKLM" gives "MACHINE".
            If KeyPath.Contains("\") Then result &= "\" & SubKeyPath(KeyPath)
            Return result
        End Function
        Public Shared Function getRegKey(ByVal KeyPath As String, Optional ByVal Writable As Boolean = True) As RegistryKey
            Dim rk As Microsoft.Win32.RegistryKey = getRootKey(KeyPath)
            If rk Is Nothing Then Return Nothing
            ' Opens the key writable unless asked not to, so the existence checks and reads, which
            ' pass False, need only read access.
            Return rk.OpenSubKey(SubKeyPath(KeyPath), Writable)
        End Function
        ''' <summary>
        ''' Opens the key without value-write rights but with rights to read and change its access
        ''' rules and take ownership. It returns Nothing when the hive is unknown or the subkey is
        ''' absent.
        ''' </summary>
        Public Shared Function getRegKeyForChangePermission(ByVal KeyPath As String) As RegistryKey
            Dim rk As Microsoft.Win32.RegistryKey = getRootKey(KeyPath)
            If rk Is Nothing Then Return Nothing
            Return rk.OpenSubKey(SubKeyPath(KeyPath), RegistryKeyPermissionCheck.ReadWriteSubTree, (RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys Or RegistryRights.Notify Or RegistryRights.ReadPermissions Or RegistryRights.ChangePermissions Or RegistryRights.TakeOwnership))
        End Function
        ''' <summary>
        ''' "HKCU\Software\A" gives "Software\A". With no backslash, IndexOf returns -1, so the
        ''' whole string comes back unchanged.
        ''' </summary>
        Public Shared Function SubKeyPath(ByVal KeyPath As String) As String
            Return KeyPath.Substring(KeyPath.IndexOf("\") + 1)
        End Function
    End Class
    ''' <summary>
    ''' Treats an existing key as a failure, so this only succeeds when it actually creates the key.
    ''' </summary>
    Public Shared Sub CreateKey(ByVal KeyPath As String)
        LastFailed = False
        Dim rk As Microsoft.Win32.RegistryKey = Helper.getRootKey(KeyPath)
        If rk Is Nothing Then LastFailed = True : Exit Sub
        Try
            If isKeyExist(KeyPath) Then LastFailed = True : Exit Sub
            Dim newKey As Microsoft.Win32.RegistryKey = rk.CreateSubKey(Helper.SubKeyPath(KeyPath))
            If newKey Is Nothing Then LastFailed = True : Exit Sub
            newKey.Close()
            rk.Close()
        Catch ex As Exception : HandleEx(ex)
        End Try
    End Sub
    ''' <summary>
    ''' DeleteSubKeyTree removes the key together with all its subkeys. A missing key is reported
    ''' through LastFailed instead.
    ''' </summary>
    Public Shared Sub DeleteKey(ByVal KeyPath As String)
        LastFailed = False
        Dim rk As Microsoft.Win32.RegistryKey = Helper.getRootKey(KeyPath)
        If rk Is Nothing Then LastFailed = True : Exit Sub
        Try
            If isKeyExist(KeyPath) = False Then LastFailed = True : Exit Sub
            rk.DeleteSubKeyTree(Helper.SubKeyPath(KeyPath))
            rk.Close()
        Catch ex As Exception : HandleEx(ex)
        End Try
    End Sub
    Public Shared Sub DeleteValue(ByVal KeyPath As String, ByVal ValueName As String)
        LastFailed = False
        Try
            Dim pKey As Microsoft.Win32.RegistryKey = Helper.getRegKey(KeyPath)
            If pKey Is Nothing Then LastFailed = True : Exit Sub
            Try
                ' Passing True makes a missing value throw, so HandleEx marks it as a failure. The
                ' Finally still closes the key.
                pKey.DeleteValue(ValueName, True)
            Finally
                pKey.Close()
            End Try
        Catch ex As Exception : HandleEx(ex)
        End Try
    End Sub
    Public Shared Sub DeleteAllValues(ByVal KeyPath As String)
        LastFailed = False
        Try
            Dim rk As Microsoft.Win32.RegistryKey = Helper.getRegKey(KeyPath)
            If rk Is Nothing Then LastFailed = True : Exit Sub
            ' GetValueNames returns a snapshot array, so deleting while looping does not disturb
            ' the enumeration.
            For Each name As String In rk.GetValueNames
                rk.DeleteValue(name, True)
            Next
            rk.Close()
        Catch ex As Exception : HandleEx(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing on failure but an empty list for a key that has no values, so callers can
    ''' tell the two apart.
    ''' </summary>
    Public Shared Function GetValueNameList(ByVal KeyPath As String) As List(Of String)
        LastFailed = False
        Try
            Dim pKey As Microsoft.Win32.RegistryKey = Helper.getRegKey(KeyPath, False)
            If pKey Is Nothing Then LastFailed = True : Return Nothing

            Dim result As New List(Of String)
            For Each name As String In pKey.GetValueNames
                result.Add(name)
            Next
            pKey.Close()
            Return result
        Catch ex As Exception : HandleEx(ex)
        End Try
        Return Nothing
    End Function
    Public Shared Function GetValue(ByVal KeyPath As String, ByVal ValueName As String) As Object
        LastFailed = False
        Try
            ' Checking first, case-insensitively, separates a missing value, which sets
            ' LastFailed, from the Nothing that RegistryKey.GetValue returns for absent names.
            If Not isValueExist(KeyPath, ValueName) Then LastFailed = True : Return Nothing
            Dim pKey As Microsoft.Win32.RegistryKey = Helper.getRegKey(KeyPath, False)
            If pKey Is Nothing Then LastFailed = True : Return Nothing
            Dim result As Object = pKey.GetValue(ValueName)
            pKey.Close()
            Return result
        Catch ex As Exception : HandleEx(ex)
        End Try
        Return Nothing
    End Function
    Public Shared Sub SetValue(ByVal KeyPath As String, ByVal ValueName As String, Optional ByVal ValueType As RegistryValueKind = RegistryValueKind.String, Optional ByVal ValueData As Object = Nothing)
        LastFailed = False
        Try
            Dim pKey As Microsoft.Win32.RegistryKey = Helper.getRegKey(KeyPath)
            ' A missing key is created and reopened. If the hive is unknown, both steps fail, pKey
            ' stays Nothing, and the next call throws into HandleEx.
            If pKey Is Nothing Then CreateKey(KeyPath) : pKey = Helper.getRegKey(KeyPath)
            ' With ValueData left as Nothing, RegistryKey.SetValue throws, so that call ends with
            ' LastFailed set.
            pKey.SetValue(ValueName, ValueData, ValueType)
            pKey.Close()
        Catch ex As Exception : HandleEx(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A missing key returns False without setting LastFailed. Only a caught exception marks
    ''' failure here.
    ''' </summary>
    Public Shared Function isKeyExist(ByVal KeyPath As String) As Boolean
        LastFailed = False
        Try
            Dim pKey As Microsoft.Win32.RegistryKey = Helper.getRegKey(KeyPath, False)
            If pKey Is Nothing Then Return False
            pKey.Close()
            Return True
        Catch ex As Exception : HandleEx(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Unlike isKeyExist, a missing key sets LastFailed. By default names are compared in upper
    ''' case, so "Path" matches "PATH".
    ''' </summary>
    Public Shared Function isValueExist(ByVal KeyPath As String, ByVal ValueName As String, Optional ByVal CaseSensitive As Boolean = False) As Boolean
        LastFailed = False
        Try
            Dim pKey As Microsoft.Win32.RegistryKey = Helper.getRegKey(KeyPath, False)
            If pKey Is Nothing Then LastFailed = True : Return False
            Try
                For Each name As String In pKey.GetValueNames
                    If CaseSensitive Then
                        If name = ValueName Then Return True
                    Else
                        If name.ToUpper = ValueName.ToUpper Then Return True
                    End If
                Next
            Finally
                pKey.Close()
            End Try
        Catch ex As Exception : HandleEx(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Every catch block in the class routes through here. It keeps LastFailedS as the only record
    ''' of whether the error concerned permissions.
    ''' </summary>
    Private Shared Sub HandleEx(ByVal ex As Exception)
        mRegistry.LastFailed = True
        If TypeOf ex Is SecurityException Or TypeOf ex Is UnauthorizedAccessException Then
            mRegistry.LastFailedS = True
        Else
            mRegistry.LastFailedS = False
        End If
    End Sub

End Class
