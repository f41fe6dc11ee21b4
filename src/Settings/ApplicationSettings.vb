Imports Microsoft.Win32

Namespace Settings

    ''' <summary>
    ''' The add-in's settings, kept in the registry so that they last between runs.
    ''' </summary>
    Public Class ApplicationSettings

        Private Const SettingsKey As String = "HKEY_CURRENT_USER\Software\GarneRia Software\CustomWorks 6\Settings"

        ''' <summary>
        ''' The path of the active profile; empty when none is active.
        ''' </summary>
        Public Property ActiveProfile As String
            Get
                Return CStr(Registry.GetValue(SettingsKey, "ActiveProfile", ""))
            End Get
            Set(value As String)
                Registry.SetValue(SettingsKey, "ActiveProfile", value)
            End Set
        End Property

    End Class

End Namespace
