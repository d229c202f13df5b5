''' <summary>
''' The dark theme of every window, in the colors of the page that the browser sign-in shows.
''' </summary>
Public NotInheritable Class ThemeColors
    Public Shared ReadOnly WindowBackground As Color = ColorTranslator.FromHtml("#101419")
    Public Shared ReadOnly CardBackground As Color = ColorTranslator.FromHtml("#1b222a")
    Public Shared ReadOnly InputBackground As Color = ColorTranslator.FromHtml("#151b22")
    Public Shared ReadOnly InputBorder As Color = ColorTranslator.FromHtml("#33404b")
    ''' <summary>
    ''' Has the same value as InputBorder.
    ''' </summary>
    Public Shared ReadOnly Border As Color = ColorTranslator.FromHtml("#33404b")
    Public Shared ReadOnly ButtonBackground As Color = ColorTranslator.FromHtml("#1b222a")
    ''' <summary>
    ''' Hover reuses the border color and pressed reuses the window background, so the button states
    ''' add no new colors.
    ''' </summary>
    Public Shared ReadOnly ButtonHover As Color = ColorTranslator.FromHtml("#33404b")
    Public Shared ReadOnly ButtonPressed As Color = ColorTranslator.FromHtml("#101419")
    Public Shared ReadOnly Accent As Color = ColorTranslator.FromHtml("#36c5e9")
    Public Shared ReadOnly TextPrimary As Color = ColorTranslator.FromHtml("#edf3f7")
    Public Shared ReadOnly TextSecondary As Color = ColorTranslator.FromHtml("#c7d2dc")
    Public Shared ReadOnly TextDisabled As Color = ColorTranslator.FromHtml("#94a5b4")

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; the colors are read only
    ''' through the shared fields.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
