' Keeps command-line session state in per-user registry values so separate runs can share it.
' CreateSession writes a session's path and starting exit code and resets its progress values; the
' current-session properties sit directly on the base key; DeleteSession removes a session's whole
' subtree. Every write goes through SetValue as an invariant-culture string, and each typed getter
' parses that string back, so both sides must keep the same format.
Imports Microsoft.Win32

Public Class SessionRegistry

    ''' <summary>
    ''' Both fields name the same key: this one carries the hive prefix that Registry.GetValue and
    ''' SetValue need, the next is relative to Registry.CurrentUser for OpenSubKey, so change them
    ''' together.
    ''' </summary>
    Private _baseKey As String = "HKEY_CURRENT_USER\Software\GarneRia Software\CustomWorks 6\CommandLine"
    Private _currentUserBaseKey As String = "Software\GarneRia Software\CustomWorks 6\CommandLine"

    Public Function CreateSession(sessionId As String, sessionPath As String) As String
        Dim sessionsKey = "\Sessions\" & sessionId
        Dim progressKey = sessionsKey & "\Progress"

        ' The exit code starts at -1, stored like every value here as a string.
        SetString(sessionsKey, "ExitCode", "-1")
        SetString(sessionsKey, "Path", sessionPath)

        ' clear out values that may have been left over from earlier runs
        SetString(progressKey, "Title", "")
        SetString(progressKey, "Message", "")
        SetBool(progressKey, "End", False)
        SetBool(progressKey, "IsIndeterminate", True)
        SetBool(progressKey, "WaitForExit", False)
        SetDouble(progressKey, "Minimum", 0)
        SetDouble(progressKey, "Maximum", 0)
        SetDouble(progressKey, "CurrentValue", 0)

        ' The id is handed back unchanged; nothing here makes it unique.
        Return sessionId
    End Function


    Public Function GetSessionPath(sessionId As String) As String
        Dim sessionsKey = "\Sessions\" & sessionId
        Return GetString(sessionsKey, "Path", "")
    End Function

    Public Property CurrentSession() As String
        Get
            Return GetString("", "CurrentSession", "")
        End Get
        Set(value As String)
            SetString("", "CurrentSession", value)
        End Set
    End Property

    Public Property CurrentSessionPath() As String
        Get
            Return GetString("", "CurrentSessionPath", "")
        End Get
        Set(value As String)
            SetString("", "CurrentSessionPath", value)
        End Set
    End Property

    Public Property CurrentSessionExitCode() As Integer
        Get
            ' A missing or unreadable value yields ExitCode.Error, which Convert.ToInt32 turns
            ' into its integer value.
            Return GetInt("", "CurrentSessionExitCode", ExitCode.Error)
        End Get
        Set(value As Integer)
            SetInt("", "CurrentSessionExitCode", value)
        End Set
    End Property


    Public Sub DeleteSession(sessionId As String)
        ' Both the Sessions key and the named subkey must exist: OpenSubKey returns Nothing for a
        ' missing key, and DeleteSubKeyTree throws for a missing subkey.
        Using sessionsKey = Registry.CurrentUser.OpenSubKey(_currentUserBaseKey & "\Sessions", True)
            sessionsKey.DeleteSubKeyTree(sessionId)
        End Using
    End Sub


#Region "Registry Handling"

    ''' <summary>
    ''' Any exception while reading, such as denied access, gives back defaultValue.
    ''' So does a key that does not exist yet, for which Registry.GetValue gives back Nothing.
    ''' </summary>
    Private Function GetValue(subkey As String, valueName As String, defaultValue As Object) As Object
        Try
            Return If(Microsoft.Win32.Registry.GetValue(_baseKey & subkey, valueName, defaultValue), defaultValue)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    Private Sub SetValue(subKey As String, valueName As String, value As Object)
        ' Registry.SetValue creates missing keys on the way, and every type is stored as a string
        ' value, so 0.5 becomes "0.5" and True becomes "True" whatever the user's locale.
        Microsoft.Win32.Registry.SetValue(_baseKey & subKey, valueName, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture), Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Sub SetString(subkey As String, valueName As String, value As String)
        SetValue(subkey, valueName, value)
    End Sub

    Private Function GetString(subkey As String, valueName As String, defaultValue As String) As String
        ' A missing or unreadable value reads back as an empty string.
        Return Convert.ToString(GetValue(subkey, valueName, ""), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub SetDouble(subkey As String, valueName As String, value As Double)
        SetValue(subkey, valueName, value)
    End Sub

    Private Function GetDouble(subkey As String, valueName As String, defaultValue As Double) As Double
        ' Parsing is invariant too, so a stored "0.5" reads back as 0.5 even where the locale uses
        ' a decimal comma.
        Return Convert.ToDouble(GetValue(subkey, valueName, defaultValue), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub SetBool(subkey As String, valueName As String, value As Boolean)
        SetValue(subkey, valueName, value)
    End Sub

    Private Function GetBool(subkey As String, valueName As String, defaultValue As Boolean) As Boolean
        ' Only text such as "True" or "False" converts; any other stored text throws
        ' FormatException here, outside GetValue's Try.
        Return Convert.ToBoolean(GetValue(subkey, valueName, defaultValue), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub SetInt(subkey As String, valueName As String, value As Integer)
        SetValue(subkey, valueName, value)
    End Sub

    Private Function GetInt(subkey As String, valueName As String, defaultValue As Integer) As Integer
        Return Convert.ToInt32(GetValue(subkey, valueName, defaultValue), System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region
End Class
