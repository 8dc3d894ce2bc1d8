Imports Microsoft.Win32
Imports System.IO
Imports Prinovan.ActiveDirectory

''' <summary>
''' Provides a means to read/write values from the registry, to/from the HKEY_CURRENT_USER subkey.
''' </summary>
Public Class SettingsEditor
    ''' <summary>
    ''' This path is relative to HKEY_CURRENT_USER and is shared by every read and write. It
    ''' should be set before the first call.
    ''' </summary>
    Public Shared Property SettingsPath As String

    ''' <summary>
    ''' Saves a string value to the HKEY_CURRENT_USER branch of the registry
    ''' </summary>
    ''' <param name="ValueName">Name of value</param>
    ''' <param name="Value">Actual value</param>
    Public Overloads Shared Sub SaveSingleValue(ByVal ValueName As String, ByVal Value As String)
        ' RegistryKey.SetValue rejects a null value, so Nothing is stored as an empty string.
        If String.IsNullOrEmpty(Value) Then Value = String.Empty
        WriteSingleRegistryValue(ValueName, Value, RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Saves an integer value to the HKEY_CURRENT_USER branch of the registry
    ''' </summary>
    ''' <param name="ValueName">Name of value</param>
    ''' <param name="Value">Actual value</param>
    Public Overloads Shared Sub SaveSingleValue(ByVal ValueName As String, ByVal Value As Integer)
        WriteSingleRegistryValue(ValueName, Value, RegistryValueKind.DWord)
    End Sub

    ''' <summary>
    ''' Saves a boolean value to the HKEY_CURRENT_USER branch of the registry
    ''' </summary>
    ''' <param name="ValueName">Name of value</param>
    ''' <param name="Value">Actual value</param>
    Public Overloads Shared Sub SaveSingleValue(ByVal ValueName As String, ByVal Value As Boolean)
        Dim intValue As Integer = 0
        ' Booleans are stored as DWORD 0 or 1 rather than as text.
        If Value = True Then intValue = 1
        WriteSingleRegistryValue(ValueName, intValue, RegistryValueKind.DWord)
    End Sub

    ''' <summary>
    ''' Overload that allows specification of Registry data type
    ''' </summary>
    Public Overloads Shared Sub WriteSingleRegistryValue(ByVal ValueName As String, ByVal Value As Object, ByVal RegType As RegistryValueKind)
        WriteSingleRegistryValue(ValueName, Value, RegType, String.Empty)
    End Sub


    Private Overloads Shared Sub WriteSingleRegistryValue(ByVal ValueName As String, ByVal Value As Object, ByVal RegType As RegistryValueKind, ByVal SubKeyName As String)
        Dim RootKey As RegistryKey
        Dim RegKey As RegistryKey = Nothing
        RootKey = Nothing

        Try
            RootKey = Registry.CurrentUser
            ' CreateSubKey opens the key or creates it, so the first write creates the
            ' settings key. SubKeyName is appended with no separator.
            RegKey = RootKey.CreateSubKey(SettingsPath & SubKeyName)
            RegKey.SetValue(ValueName, Value, RegType)

        Catch ex As Exception
            ' Any failure is wrapped, and only the message of the original exception is kept.
            Throw New ApplicationException("Error writing to registry: " & ex.Message)
        Finally
            If Not RegKey Is Nothing Then
                RegKey.Close()
            End If
            If Not RootKey Is Nothing Then
                RootKey.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Writes a multi-value (list) of string values to the HKEY_CURRENT_USER branch of the registry
    ''' </summary>
    ''' <param name="SettingName">Name of the setting</param>
    ''' <param name="ValueList">Values to add</param>
    Public Overloads Shared Sub SaveMultiValue(ByVal SettingName As String, ByVal ValueList As List(Of String))
        Dim RootKey As RegistryKey
        Dim RegKey As RegistryKey = Nothing
        RootKey = Nothing

        Try
            RootKey = Registry.CurrentUser
            ' Each list lives in its own subkey SettingsPath\SettingName\List, with one string
            ' value per item named Item1, Item2 and so on. For example, {"a","b"} is stored as
            ' Item1="a" and Item2="b".
            RegKey = RootKey.CreateSubKey(SettingsPath & "\" & SettingName & "\List")

            'First, delete all existing values
            For Each subkey As String In RegKey.GetValueNames()
                RegKey.DeleteValue(subkey)
            Next

            ' An empty list leaves the key with no values, and ReadMultiValue then returns an
            ' empty list.
            For i As Integer = 0 To ValueList.Count - 1
                RegKey.SetValue("Item" & (i + 1), ValueList(i), RegistryValueKind.String)
            Next

        Catch ex As Exception
            Throw New ApplicationException("Error writing to registry: " & ex.Message)
        Finally
            If Not RegKey Is Nothing Then
                RegKey.Close()
            End If
            If Not RootKey Is Nothing Then
                RootKey.Close()
            End If
        End Try
    End Sub

    Public Shared Function ReadStringValue(ByVal ValueName As String) As String
        Return ReadSingleValue(ValueName, SettingsPath)
    End Function

    ''' <summary>
    ''' Returns a boolean value from the registry or Nothing if the value does not exist.
    ''' </summary>
    ''' <param name="ValueName">Name of value to return</param>
    ''' <returns>A Boolean object or Nothing if the value does not exist.</returns>
    Public Shared Function ReadBooleanValue(ByVal ValueName As String) As Boolean?
        Dim readValue As String = ReadSingleValue(ValueName, SettingsPath)
        If readValue Is Nothing Then Return Nothing
        ' "1" and "0" from SaveSingleValue(Boolean) become True and False. Text that is not
        ' boolean or numeric throws InvalidCastException, which is not wrapped.
        Return CBool(readValue)
    End Function

    Public Shared Function ReadIntegerValue(ByVal ValueName As String) As Integer?
        Dim readValue As String = ReadSingleValue(ValueName, SettingsPath)
        If readValue Is Nothing Then Return Nothing
        Return CInt(readValue)
    End Function

    ''' <summary>
    ''' Returns a specified value from the registey, as a string.
    ''' </summary>
    ''' <param name="ValueName">Name of the value to be retrieved</param>
    ''' <param name="RegistryPath">Path to be looked in</param>
    ''' <returns>If value exists, returns the string value. Otherwise returns null</returns>
    Private Overloads Shared Function ReadSingleValue(ByVal ValueName As String, ByVal RegistryPath As String) As String
        Dim RootKey As RegistryKey
        Dim RegKey As RegistryKey = Nothing
        RootKey = Nothing

        Try
            RootKey = Registry.CurrentUser
            ' The key is opened read-only, and Nothing is returned if it does not exist.
            RegKey = RootKey.OpenSubKey(RegistryPath)
            ' A missing key and a missing value both give Nothing, so callers can tell "not
            ' set" apart from an empty string.
            If Not RegKey Is Nothing AndAlso RegKey.GetValueNames().Contains(ValueName) Then
                ' A DWORD is returned as decimal text, for example 1 becomes "1".
                ' ReadBooleanValue and ReadIntegerValue convert that text back.
                Return CStr(RegKey.GetValue(ValueName, String.Empty))
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw New ApplicationException("Error reading " & ValueName & " setting from registry: " & ex.Message)
        Finally
            If Not RegKey Is Nothing Then
                RegKey.Close()
            End If
            If Not RootKey Is Nothing Then
                RootKey.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a (list) of multi-value (list) of string values from the HKEY_CURRENT_USER branch of the registry
    ''' </summary>
    ''' <param name="SubkeyName">Name of the subkey tha holds the settings</param>
    ''' <returns>A list of strings, or a blank list for non-existent values</returns>
    Public Overloads Shared Function ReadMultiValue(ByVal SubkeyName As String) As List(Of String)
        Dim RootKey As RegistryKey
        Dim RegKey As RegistryKey = Nothing
        RootKey = Nothing

        Try
            RootKey = Registry.CurrentUser
            ' This must match the path built in SaveMultiValue.
            RegKey = RootKey.OpenSubKey(SettingsPath & "\" & SubkeyName & "\List")

            Dim ValueList As New List(Of String)
            If Not RegKey Is Nothing Then
                ' Every value under the List key is returned, whatever its name, because the
                ' names are not parsed.
                For Each subkey As String In RegKey.GetValueNames()
                    ValueList.Add(CStr(RegKey.GetValue(subkey)))
                Next
            End If
            Return ValueList

        Catch ex As Exception
            Throw New ApplicationException("Error reading from " & SettingsPath & "\" & SubkeyName & "\List : " & ex.Message)
        Finally
            If Not RegKey Is Nothing Then
                RegKey.Close()
            End If
            If Not RootKey Is Nothing Then
                RootKey.Close()
            End If
        End Try
    End Function

End Class

Public Class TableColumn

End Class
