Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' Settings provider for a setting that lives for the session only: it starts at its default
    ''' and is never written to the settings file. The login password uses it, so that it is not
    ''' stored on disk in plain text.
    ''' </summary>
    Friend NotInheritable Class SessionSettingsProvider
        Inherits Global.System.Configuration.SettingsProvider

        Public Overrides Property ApplicationName As String = ""

        Public Overrides Sub Initialize(name As String, config As Global.System.Collections.Specialized.NameValueCollection)
            MyBase.Initialize(If(String.IsNullOrEmpty(name), NameOf(SessionSettingsProvider), name), config)
        End Sub

        Public Overrides Function GetPropertyValues(context As Global.System.Configuration.SettingsContext,
                                                    collection As Global.System.Configuration.SettingsPropertyCollection) As Global.System.Configuration.SettingsPropertyValueCollection
            Dim Values As New Global.System.Configuration.SettingsPropertyValueCollection
            For Each Prop As Global.System.Configuration.SettingsProperty In collection
                Values.Add(New Global.System.Configuration.SettingsPropertyValue(Prop))
            Next
            Return Values
        End Function

        Public Overrides Sub SetPropertyValues(context As Global.System.Configuration.SettingsContext,
                                               collection As Global.System.Configuration.SettingsPropertyValueCollection)
        End Sub
    End Class
End Namespace
