''' <summary>
''' The program's texts in its four languages: one string table per language (Strings\*.restext),
''' read by key.
''' </summary>
Public Class Localizations

    ''' <summary>
    ''' The values are the ones the update modules use for their own texts.
    ''' </summary>
    Public Enum languages
        en = 0
        it = 1
        de = 2
        fr = 3
    End Enum

    Public Shared Function GetLanguage(ByVal language As languages) As Global.System.Resources.ResourceManager
        Return New Global.System.Resources.ResourceManager("myControls." & language.ToString(), GetType(Localizations).Assembly)
    End Function
End Class
