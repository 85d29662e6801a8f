Imports System.Globalization

Public Interface ILanguage
    Property CurrentCulture As CultureInfo
    Property PreviousCulture As CultureInfo

    ''' <summary>
    ''' Language IDs are plain integers, kept apart from the CultureInfo properties.
    ''' </summary>
    Property CurrentLanguageID As Integer
    Property DefaultLanguageID As Integer

    Property RTL As Boolean
End Interface
