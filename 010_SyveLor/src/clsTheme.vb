Namespace SyveLor
Public Class clsTheme
    ''' <summary>
    ''' The initial values are the same as the dark palette in SetTheme, so a new instance starts
    ''' dark until SetTheme is called. Each value is either a hex color or a named color.
    ''' </summary>
    Public XAMLWindow As String = "#252526"
    Public XAMLText As String = "WhiteSmoke"
    Public XAMLBorder As String = "#3f3f46"
    Public XAMLBackground As String = "#333337"
    Public XAMLBackgroundHelp As String = "#c4c4c4"
    Public XAMLBackgroundGroup As String = "#2d2d30"
    Public XAMLBorderSelected As String = "#68217a"
    Public XAMLTextDisabled As String = "#727272"
    Public XAMLBackgroundInError As String = "#f07d88"
    Public XAMLBackgroundAccount As String = "#1e1e1e"
    Public XAMLTextSlow As String = "Crimson"
    ''' <summary>
    ''' SetTheme does not assign XAMLFont, so both palettes keep this font.
    ''' </summary>
    Public XAMLFont As String = "Segoe UI"

    ''' <summary>
    ''' Dark defaults to False, so calling SetTheme with no argument switches to the light palette
    ''' rather than the dark one the fields start with.
    ''' </summary>
    Public Sub SetTheme(Optional Dark As Boolean = False)

        If Dark = False Then
            XAMLWindow = "#f1f1f1"
            XAMLText = "#333333"
            XAMLBorder = "#d3d3d3"
            XAMLBackground = "#f9f9f9"
            XAMLBackgroundHelp = "#f5f5f5"
            XAMLBackgroundGroup = "#f7f7f7"
            XAMLBorderSelected = "#0072c6"
            ' XAMLTextDisabled, XAMLBackgroundInError and XAMLTextSlow get the same values in both
            ' branches.
            XAMLTextDisabled = "#727272"
            XAMLBackgroundInError = "#f07d88"
            XAMLBackgroundAccount = "#e5e5e5"
            XAMLTextSlow = "Crimson"
        Else
            XAMLWindow = "#252526"
            XAMLText = "WhiteSmoke"
            XAMLBorder = "#3f3f46"
            XAMLBackground = "#333337"
            XAMLBackgroundHelp = "#c4c4c4"
            XAMLBackgroundGroup = "#2d2d30"
            XAMLBorderSelected = "#68217a"
            XAMLTextDisabled = "#727272"
            XAMLBackgroundInError = "#f07d88"
            XAMLBackgroundAccount = "#1e1e1e"
            XAMLTextSlow = "Crimson"
        End If


    End Sub
End Class
End Namespace
