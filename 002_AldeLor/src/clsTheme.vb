' Keeps the colour palette and fonts for a WPF user interface and publishes the palette as
' application-wide resources. Each of the four Set…Theme methods first records SelectedTheme, then
' replaces the private brush fields with new SolidColorBrush objects, and finally calls
' SetThemeResources. SetThemeResources writes every brush under a string key into
' Application.Current.Resources through the default Resource property, where a non-empty
' CustomThemeXML can override single keys. Most read-only accessors read those keys back, so they
' reflect the last publish, while the Notification accessors return fields directly. The status
' functions pick one of these brushes for a chatting visitor or an operator from chat state, wait
' time and status value.
Imports System.Windows
Imports System.Windows.Media
Imports SyveLor

''' <summary>
''' The brush fields start with colours close to SetLightTheme, though some differ, such as
''' TextGrayBrush, ToolbarTextBrush and SideViewBackgroundBrush. Nothing reaches the application
''' resources until a setter or SetThemeResources runs, so the resource-backed accessors return
''' whatever those keys already hold until then.
''' </summary>
Public Class clsTheme
    ''' <summary>
    ''' The values are explicit. SelectedTheme starts at 0, which is Light, until a setter changes
    ''' it, so CornerRadius reads 2 on a fresh instance.
    ''' </summary>
    Public Enum ThemeStyle
        Light = 0
        Dark = 1
        Blue = 2
        QUAROVIO = 3
    End Enum

    ''' <summary>
    ''' The theme setters can replace these public brushes with new objects, as Dark and QUAROVIO do
    ''' with RedBrush. A caller holding an earlier reference keeps the earlier colour.
    ''' </summary>
    Public PurpleBrush As New SolidColorBrush(Colors.Purple)
    ''' <summary>
    ''' SetThemeResources publishes this one object under ThemeChattingVisitorBorderWaiting,
    ''' ThemeMyStatusBusy and ThemeMyStatusAway. Replacing it changes all three keys at the next
    ''' publish.
    ''' </summary>
    Public RedBrush As New SolidColorBrush(Color.FromArgb(255, 233, 0, 27))
    ''' <summary>
    ''' Published as ThemeMyStatusOnline. No setter reassigns it, so the online colour is the same
    ''' in every theme.
    ''' </summary>
    Public GreenBrush As New SolidColorBrush(Color.FromArgb(255, 125, 188, 0))
    ''' <summary>
    ''' Published as ThemeMyStatusBeRightBack. Like GreenBrush, it is fixed across themes.
    ''' </summary>
    Public YellowBrush As New SolidColorBrush(Color.FromArgb(255, 249, 206, 21))
    Public BlackBrush As New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
    ''' <summary>
    ''' Published as ThemeChattingVisitorBorderTyping, which ChattingVisitorBorderStatusColor
    ''' returns while the visitor is typing.
    ''' </summary>
    Public BlueBrush As New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    ''' <summary>
    ''' Published as ThemeChattingVisitorBorderClosed. OperatorStatusColor also returns it directly
    ''' for a missing operator or an unmatched status.
    ''' </summary>
    Public GrayBrush As New SolidColorBrush(Colors.Gray)
    ''' <summary>
    ''' These two feed ThemeNewsColor and ThemeNewsColorHover and are never reassigned by a setter.
    ''' </summary>
    Public DarkYellowBrush As New SolidColorBrush(Color.FromArgb(255, 255, 204, 0))
    Public LightYellowBrush As New SolidColorBrush(Color.FromArgb(255, 255, 223, 102))

    ''' <summary>
    ''' In SetThemeResources these three go to ThemeChatViewSeparator, ThemeSeparatorLight and
    ''' ThemeListViewSeparator respectively.
    ''' </summary>
    Private SeparatorBrush As New SolidColorBrush(Color.FromArgb(255, 192, 220, 230))
    Private SeparatorBrushLight As New SolidColorBrush(Color.FromArgb(255, 237, 239, 244))
    Private SeparatorBrushGrey As New SolidColorBrush(Color.FromArgb(255, 225, 225, 225))

    Private TitleBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Private TitleButtonHoverBrush As New SolidColorBrush(Color.FromArgb(255, 56, 64, 112))

    Private ToolbarTextBrush As New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
    Private ToolbarBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
    Private ToolbarHoverBrush As New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
    Private ToolbarSelectedBrush As New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))

    Private ToolbarLighterBackGroundBrush As New SolidColorBrush(Color.FromArgb(255, 245, 250, 252))
    Private ToolbarLighterHoverBrush As New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))

    Private ToolbarSelectedBorderBrush As New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))

    Private TextBrush As New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
    Private TextGrayBrush As New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
    ''' <summary>
    ''' SetLightTheme makes ChatTextBrush point at this same object, so in the light theme chat text
    ''' and lighter text share one brush.
    ''' </summary>
    Private TextLighterBrush As New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
    Private TextKeywordBrush As New SolidColorBrush(Color.FromArgb(255, 143, 162, 133))
    Private TextTranslatedBrush As New SolidColorBrush(Color.FromArgb(255, 181, 206, 168))
    Private TextSelectedBrush As New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
    Private TextColorInitials As New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

    Private OperatorChatHeaderBrush As New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))

    Private ChatTextBrush As New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))

    Private ChatTabTextBrush As New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
    Private ChatTabSelectedBrush As New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
    Private ChatTabHoverBrush As New SolidColorBrush(Color.FromArgb(255, 146, 149, 203))
    Private ChatTabBorderBrush As New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

    Private ChatToolButtonHoverBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 220, 225, 226))
    Private ChatToolButtonBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
    Private ChatToolButtonBorderBrush As New SolidColorBrush(Color.FromArgb(255, 177, 214, 240))

    Private ChatBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 238, 241, 245))

    Private ChatLineOperatorBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 221, 222, 239))
    Private ChatLineVisitorBackgroundBrush As New SolidColorBrush(Colors.White)
    Private ChatLineWhisperedBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 248, 241, 248))
    Private ChatSurveyBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 245, 245, 245))

    Private MessageBarBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 209, 212, 219))
    Private ListViewBackgroundBrush As New SolidColorBrush(Colors.White)
    ''' <summary>
    ''' &amp;H80 is 128, the same alpha every setter uses, so the waiting red is drawn at about half
    ''' opacity over what lies behind it.
    ''' </summary>
    Private ListViewWaitingBackgroundBrush As New SolidColorBrush(Color.FromArgb(&H80, 233, 0, 27))
    Private ListViewHighlightBrush As New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
    Private ListViewSelectedBrush As New SolidColorBrush(Color.FromArgb(255, 229, 230, 243))
    Private ListViewTextHoverBrush As New SolidColorBrush(Colors.White)

    Private ListItemBackgroundBrush As New SolidColorBrush(Colors.White)
    Private ListItemHoverBrush As New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
    Private ListItemBorderBrush As New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))
    Private ListItemSelectedBrush As New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Private ListItemTextHoverBrush As New SolidColorBrush(Colors.White)
    Private ListItemTextBrush As New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

    Private SideViewBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 248, 249, 251))

    ''' <summary>
    ''' The setters reassign NotificationChatBackgroundBrush and NotificationMonitorBackgroundBrush
    ''' to the title and toolbar-selected brushes. NotificationBackgroundBrush and the 30 and 60
    ''' brushes are never reassigned, so those keep these starting colours in every theme.
    ''' </summary>
    Private NotificationChatBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Private NotificationMonitorBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 221, 222, 239))
    Private NotificationBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Private NotificationChatBackground30Brush As New SolidColorBrush(Color.FromArgb(255, 87, 166, 74))
    Private NotificationChatBackground60Brush As New SolidColorBrush(Color.FromArgb(255, 140, 47, 47))
    ''' <summary>
    ''' Field initializers run in declaration order, so NotificationChatBackground60Brush already
    ''' exists when this line runs. Moving this line above it would pass Nothing to LighterColorOf
    ''' and fail while the object is being built. No setter recomputes it, so the missed-chat colour
    ''' is the same in every theme.
    ''' </summary>
    Private MissedChatBackgroundBrush As SolidColorBrush = LighterColorOf(NotificationChatBackground60Brush)


    Private RoundButtonBorderBrush As New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
    ''' <summary>
    ''' Only SetBlueTheme assigns this brush, setting it to White. The other themes keep whichever
    ''' value came before.
    ''' </summary>
    Private RoundButtonTextBrush As New SolidColorBrush(Colors.WhiteSmoke)
    Private RoundButtonFillBrush As New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
    Private RoundButtonHoverBrush As New SolidColorBrush(Color.FromArgb(255, 105, 108, 185))
    Private RoundButtonPressedBrush As New SolidColorBrush(Color.FromArgb(255, 225, 225, 225))
    Private RoundButtonHoverTextBrush As New SolidColorBrush(Colors.White)

    Private ButtonFillBrush As New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
    Private ButtonTextBrush As New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
    Private ButtonHoverBrush As New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
    Private ButtonTextHoverBrush As New SolidColorBrush(Colors.White)

    ''' <summary>
    ''' These public brushes are also reused by reference: SetLightTheme points TextColorInitials
    ''' and ListViewTextHoverBrush at WhiteSmokeBrush, and WhiteBrush is published as
    ''' ThemeTextColorWhite.
    ''' </summary>
    Public TransparentBrush As New SolidColorBrush(Colors.Transparent)
    Public WhiteSmokeBrush As New SolidColorBrush(Colors.WhiteSmoke)
    Public WhiteBrush As New SolidColorBrush(Colors.White)
    ''' <summary>
    ''' Published under the key ThemeTextColorWhiteSmoke, so that key holds this grey (197, 197,
    ''' 199) rather than WhiteSmoke.
    ''' </summary>
    Public LighterTextBrush As New SolidColorBrush(Color.FromArgb(255, 197, 197, 199))

    ' Fonts
    Public TextFontFamily As New FontFamily("Segoe UI")
    ''' <summary>
    ''' Reads the resource on every access. A WPF ResourceDictionary returns Nothing for a key it
    ''' does not hold, so if FontAwesome is not registered this returns Nothing.
    ''' </summary>
    Public ReadOnly Property SymbolFontFamily As FontFamily ' No setter
        Get
            Return Application.Current.Resources("FontAwesome")
        End Get
    End Property
    Public ChatFontSize As Integer = 13
    Public ChatFontWeight As FontWeight



    ''' <summary>
    ''' Returns the family built once from CurrentChatFontName when the instance is created. Nothing
    ''' in this class rebuilds it.
    ''' </summary>
    Public ReadOnly Property ChatFontFamily As FontFamily ' No setter
        Get
            Return CurrentChatFontFamiliy
        End Get
    End Property

    ''' <summary>
    ''' Must agree with CornerRadiusThickness. For example, Light gives 2 and Dark gives 3, and both
    ''' switch on the same SelectedTheme.
    ''' </summary>
    Public ReadOnly Property CornerRadius As Integer
        Get
            Select Case SelectedTheme
                Case ThemeStyle.Dark, ThemeStyle.Blue, ThemeStyle.QUAROVIO
                    Return 3
                Case Else
                    Return 2
            End Select
        End Get
    End Property

    ''' <summary>
    ''' SetThemeResources publishes this as ThemeCornerRadius. The setters assign SelectedTheme
    ''' before they publish, so the thickness matches the theme being applied.
    ''' </summary>
    Public ReadOnly Property CornerRadiusThickness As Thickness
        Get
            Select Case SelectedTheme
                Case ThemeStyle.Dark, ThemeStyle.Blue, ThemeStyle.QUAROVIO
                    Return New Thickness(3)
                Case Else
                    Return New Thickness(2)
            End Select
        End Get
    End Property

    Public Sub SetDarkTheme()
        ' With On Error Resume Next, a failing assignment is skipped and the rest still run, so a
        ' partial failure leaves a mix of old and new brushes that is still published.
        On Error Resume Next

        ' Assigned first so that the CornerRadiusThickness read during SetThemeResources already
        ' sees the dark theme.
        SelectedTheme = ThemeStyle.Dark

        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 34, 34, 38))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))
        SeparatorBrushLight = New SolidColorBrush(Color.FromArgb(255, 48, 48, 53))

        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 56, 64, 112))
        TitleBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))

        ToolbarTextBrush = New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 34, 34, 38))
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 75, 77, 148))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 59, 61, 106))

        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))

        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 164, 164, 166))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 203, 202, 204))
        TextTranslatedBrush = New SolidColorBrush(Color.FromArgb(255, 181, 206, 168))
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 147, 170, 130))
        ' TextSelectedBrush is assigned again near the end of this method. That later White is the
        ' value that gets published.
        TextSelectedBrush = New SolidColorBrush(Colors.WhiteSmoke)

        OperatorChatHeaderBrush = New SolidColorBrush(Color.FromArgb(255, 30, 30, 30))

        ChatTextBrush = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))

        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))
        ChatTabHoverBrush = New SolidColorBrush(Color.FromArgb(255, 112, 115, 171))
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 41))

        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 105, 108, 185))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))

        ChatBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 43, 43, 48))
        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 42, 42, 46))

        ChatLineOperatorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 60, 61, 99))
        ChatLineVisitorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 73, 73, 73))

        MessageBarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 53, 53, 58))
        ListViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 43, 43, 48))
        ListViewTextHoverBrush = New SolidColorBrush(Colors.White)

        ListItemBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 41))
        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 59, 61, 106))
        ListItemTextHoverBrush = New SolidColorBrush(Colors.White)
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 203, 202, 204))


        ' RoundButtonTextBrush is not assigned in this method. After SetBlueTheme the round button
        ' text stays White, and otherwise it keeps its WhiteSmoke start value.
        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 38))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 75, 77, 148))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        TextSelectedBrush = New SolidColorBrush(Colors.White)
        TextColorInitials = New SolidColorBrush(Colors.White)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 38))
        ' Replacing RedBrush also changes ThemeMyStatusBusy, ThemeMyStatusAway and the waiting
        ' border at the publish below, and ChattingVisitorStatusColor returns this new object
        ' directly.
        RedBrush = New SolidColorBrush(Color.FromArgb(255, 241, 60, 52))

        ' These two take the very objects assigned above rather than copies, so they must stay
        ' after the title and toolbar-selected lines. NotificationChatBackgroundBrush is then
        ' published as ThemeChattingVisitorBorderNotChatting.
        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush

        ' Runs last, so every brush replaced above is written to the application resources in one
        ' pass.
        SetThemeResources()
    End Sub


    ''' <summary>
    ''' This method applies the QUAROVIO palette. MessageBarBackgroundBrush and RoundButtonTextBrush
    ''' are not assigned here, so they keep the previous theme's values.
    ''' </summary>
    Public Sub SetQUAROVIOTheme()
        On Error Resume Next

        ' Set first so that the corner radius published at the end is 3 for this theme.
        SelectedTheme = ThemeStyle.QUAROVIO

        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 34, 34, 38))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))

        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 113, 112, 110))
        TitleBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 103, 105, 107))

        ToolbarTextBrush = New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 28, 31, 34))
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 129, 0))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 44, 49, 54))

        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))

        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 164, 164, 166))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 240, 240, 240))
        TextTranslatedBrush = New SolidColorBrush(Colors.Magenta)
        TextSelectedBrush = New SolidColorBrush(Colors.WhiteSmoke)
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 210, 155, 102))

        OperatorChatHeaderBrush = New SolidColorBrush(Color.FromArgb(255, 43, 57, 66))

        ChatTextBrush = New SolidColorBrush(Colors.White)

        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 237, 182, 107))
        ChatTabHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 129, 0))
        ' This value is overwritten later in the method by a lightened copy of
        ' ChatBackgroundBrush, and that copy is the one published.
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 255, 169, 21))

        ' Must come before the ChatTabBorderBrush line near the end. That line lightens this
        ' brush, so moving it would lighten the previous theme's chat background instead.
        ChatBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 28, 38, 44))

        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 105, 108, 185))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))

        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 103, 109, 116))

        ChatLineOperatorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 133, 53, 1))
        ChatLineVisitorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 44, 49, 54))
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 73, 73, 73))

        ListViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 53, 67, 75))
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))
        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 133, 109, 67))
        ListViewTextHoverBrush = New SolidColorBrush(Colors.White)

        ListItemBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 44, 49, 54))
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 41))
        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 133, 109, 67))
        ListItemTextHoverBrush = New SolidColorBrush(Colors.White)
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 240, 240, 240))

        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 237, 182, 107))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 28, 31, 34))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 129, 0))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        ' This second assignment wins over the WhiteSmoke set earlier in the method, so selected
        ' text is White.
        TextSelectedBrush = New SolidColorBrush(Colors.White)
        TextColorInitials = New SolidColorBrush(Colors.Black)

        ' SeparatorBrushLight is assigned here, away from the other separators, but still before
        ' the publish, which is the only order that matters.
        SeparatorBrushLight = New SolidColorBrush(Color.FromArgb(255, 73, 91, 101))
        ChatTabBorderBrush = LighterColorOf(ChatBackgroundBrush)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 53, 69, 78))
        RedBrush = New SolidColorBrush(Color.FromArgb(255, 241, 60, 52))

        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush

        SetThemeResources()
    End Sub

    ''' <summary>
    ''' This method applies the light palette. RedBrush and RoundButtonTextBrush are not assigned
    ''' here. After Dark or QUAROVIO, RedBrush stays (241, 60, 52); after Blue, the round button text
    ''' stays white.
    ''' </summary>
    Public Sub SetLightTheme()
        On Error Resume Next

        ' Setting Light makes CornerRadius and CornerRadiusThickness fall to the Case Else value
        ' of 2.
        SelectedTheme = ThemeStyle.Light

        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 228, 232, 237))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))
        SeparatorBrushLight = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 56, 64, 112))
        TitleBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))

        ToolbarTextBrush = New SolidColorBrush(Colors.White)
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))

        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 250, 252))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))

        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 92, 92, 109))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 81, 142, 180))
        ' TextColorInitials now shares the public WhiteSmokeBrush object, so changing that
        ' object's colour would also change the initials colour.
        TextColorInitials = WhiteSmokeBrush
        TextTranslatedBrush = New SolidColorBrush(Color.FromArgb(255, 181, 206, 168))
        TextSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

        OperatorChatHeaderBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))

        ' Shares the object assigned to TextLighterBrush a few lines up. That assignment must stay
        ' above this line, or chat text would keep the previous theme's lighter brush.
        ChatTextBrush = TextLighterBrush
        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        ChatTabHoverBrush = New SolidColorBrush(Color.FromArgb(255, 146, 149, 203))
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 220, 225, 226))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 177, 214, 240))

        ChatBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 238, 241, 245))
        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 243, 245, 248))

        ChatLineOperatorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 221, 222, 239))
        ChatLineVisitorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 248, 249, 251))
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 248, 241, 248))

        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 225, 225, 225))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 209, 212, 219))
        MessageBarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 209, 212, 219))
        ListViewBackgroundBrush = New SolidColorBrush(Colors.White)
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 229, 230, 243))
        ' Like TextColorInitials, this shares the public WhiteSmokeBrush object.
        ListViewTextHoverBrush = WhiteSmokeBrush

        ListItemBackgroundBrush = New SolidColorBrush(Colors.White)
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))
        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
        ListItemTextHoverBrush = New SolidColorBrush(Colors.White)
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush

        SetThemeResources()
    End Sub

    ''' <summary>
    ''' Leaves RedBrush and MessageBarBackgroundBrush untouched. After SetDarkTheme, for example,
    ''' the message bar keeps (53, 53, 58) and the red stays (241, 60, 52).
    ''' </summary>
    Public Sub SetBlueTheme()
        On Error Resume Next

        SelectedTheme = ThemeStyle.Blue

        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 212, 212, 212))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 165, 172, 181))
        ' FromHex returns Nothing if the string does not convert. On Error Resume Next does not
        ' catch that, so Nothing would be published under the key.
        SeparatorBrushLight = FromHex("#FFF0F1F3")

        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))
        TitleBackgroundBrush = FromHex("#FF6AA9DC")

        ToolbarTextBrush = New SolidColorBrush(Colors.White)
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 16, 110, 190))
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 0, 103, 176))


        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 250, 252))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))

        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 166, 209, 245))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 92, 92, 109))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextTranslatedBrush = New SolidColorBrush(Colors.Magenta)
        TextSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 81, 142, 180))

        OperatorChatHeaderBrush = FromHex("#FF6AA9DC")

        ' Shares the object assigned to TextBrush above, so that line must come first.
        ChatTextBrush = TextBrush
        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 74, 125, 177))
        ChatTabHoverBrush = FromHex("#FFA7C4E2")
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 0, 103, 176))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 0, 114, 198))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 0, 114, 198))

        ChatBackgroundBrush = New SolidColorBrush(Colors.White)
        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 245, 245))

        ChatLineOperatorBackgroundBrush = FromHex("#FFB7E3F3")
        ChatLineVisitorBackgroundBrush = FromHex("#FFEBEDEE")
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 248, 241, 248))

        ListViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 249, 249, 249))
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 230, 242, 250))
        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 184, 211, 236))
        ListViewTextHoverBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))

        ListItemBackgroundBrush = New SolidColorBrush(Colors.White)
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 230, 242, 250))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))
        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 220, 242, 250))
        ListItemTextHoverBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 106, 169, 220))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 106, 169, 220))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 184, 211, 236))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 166, 209, 245))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)
        ' This is the only setter that assigns RoundButtonTextBrush, so the White set here carries
        ' over into later Dark, QUAROVIO or Light themes.
        RoundButtonTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 1, 115, 199))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 245, 245))

        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush

        TextColorInitials = New SolidColorBrush(Colors.White)

        SetThemeResources()
    End Sub


    ''' <summary>
    ''' While this is empty, the Resource setter stores each brush unchanged. Once it holds text,
    ''' every key written through Me(...) is first looked up in it by CustomThemeColor.
    ''' </summary>
    Private CustomThemeXML As String = ""

    ''' <summary>
    ''' Initializers run in order, so this name must be declared before CurrentChatFontFamiliy,
    ''' which is built from it.
    ''' </summary>
    Private CurrentChatFontName As String = "Segoe UI"
    Private CurrentChatFontFamiliy As FontFamily = New FontFamily(CurrentChatFontName)

    ''' <summary>
    ''' A public field. Assigning it directly changes CornerRadius at once but republishes nothing
    ''' until SetThemeResources runs.
    ''' </summary>
    Public SelectedTheme As ThemeStyle

    ''' <summary>
    ''' Reads only the current fields, so calling it without a setter republishes the same palette
    ''' and reapplies any CustomThemeXML overrides. Several keys deliberately receive the same
    ''' object, so an override applies per key, not per brush.
    ''' </summary>
    Public Sub SetThemeResources()
        ' TextColor and ThemeTextColor, like the other TextColor and ThemeTextColor pairs below,
        ' receive the same brush under two names.
        Me("TextColor") = TextBrush
        Me("TextColorLighter") = TextLighterBrush
        Me("TextColorGray") = TextGrayBrush

        Me("ListSelectedColor") = ListViewSelectedBrush
        Me("ListTextSelectedColor") = TextSelectedBrush
        Me("ListTextHoverColor") = ListViewTextHoverBrush
        Me("ListHoverColor") = ListViewHighlightBrush
        Me("ChatListBackground") = ListViewBackgroundBrush
        ' ChatTabBorderBrush also feeds ThemeChatTabBorder and the ComboBox border keys, so in
        ' QUAROVIO all of them get the lightened chat background.
        Me("ChatListBorder") = ChatTabBorderBrush

        Me("ThemeTitleBackground") = TitleBackgroundBrush
        Me("ThemeTitleButtonHover") = TitleButtonHoverBrush

        Me("ThemeTextColor") = TextBrush
        Me("ThemeTextColorSelected") = TextSelectedBrush
        Me("ThemeTextColorLighter") = TextLighterBrush
        Me("ThemeTextColorGray") = TextGrayBrush
        Me("ThemeTextColorWhite") = WhiteBrush
        Me("ThemeTextColorWhiteSmoke") = LighterTextBrush
        Me("ThemeTextColorTranslated") = TextTranslatedBrush
        Me("ThemeTextColorInitials") = TextColorInitials
        Me("ThemeTextColorKeyword") = TextKeywordBrush

        Me("ThemeToolbarText") = ToolbarTextBrush
        Me("ThemeToolbarBackGround") = ToolbarBackgroundBrush
        Me("ThemeToolbarSelected") = ToolbarSelectedBrush
        Me("ThemeToolbarSelectedBorder") = ToolbarSelectedBorderBrush
        Me("ThemeToolbarHover") = ToolbarHoverBrush
        Me("ThemeToolbarChatBackground") = ToolbarLighterBackGroundBrush
        Me("ThemeToolbarChatHover") = ToolbarLighterHoverBrush

        Me("ThemeSideViewBackground") = SideViewBackgroundBrush
        Me("ThemeListViewBackground") = ListViewBackgroundBrush
        Me("ThemeListViewSeparator") = SeparatorBrushGrey
        Me("ThemeChatViewSeparator") = SeparatorBrush
        Me("ThemeListViewHighlight") = ListViewHighlightBrush
        Me("ThemeListViewSelected") = ListViewSelectedBrush
        Me("ThemeListViewTextHover") = ListViewTextHoverBrush

        Me("ThemeListViewWaiting") = ListViewWaitingBackgroundBrush

        ' A new brush with a fixed colour is created on each call, so this key is the same in
        ' every theme unless CustomThemeXML overrides it.
        Me("ThemeSideToolbarHover") = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))

        ' These go through the Notification properties, which return the fields directly, so the
        ' 30 and 60 colours are the fixed starting brushes.
        Me("ThemeChattingVisitorBorderNotChatting") = NotificationChatBackground
        Me("ThemeChattingVisitorBorderClosed") = GrayBrush
        Me("ThemeChattingVisitorBorderNotChatting30") = NotificationChat30Background
        Me("ThemeChattingVisitorBorderNotChatting60") = NotificationChat60Background
        Me("ThemeChattingVisitorBorderChatting") = ToolbarBackgroundBrush
        Me("ThemeChattingVisitorBorderWaiting") = RedBrush
        Me("ThemeChattingVisitorBorderTyping") = BlueBrush


        ' Busy and Away both receive RedBrush, so they look the same unless CustomThemeXML gives
        ' one of the keys its own colour.
        Me("ThemeMyStatusOnline") = GreenBrush
        Me("ThemeMyStatusBusy") = RedBrush
        Me("ThemeMyStatusBeRightBack") = YellowBrush
        Me("ThemeMyStatusAway") = RedBrush

        Me("ThemeChatTabSelected") = ChatTabSelectedBrush
        Me("ThemeChatTabHover") = ChatTabHoverBrush
        Me("ThemeChatTabText") = ChatTabTextBrush
        Me("ThemeChatTabBorder") = ChatTabBorderBrush

        Me("ThemeChatLineBackgroundOperator") = ChatLineOperatorBackgroundBrush
        Me("ThemeChatLineBackgroundVisitor") = ChatLineVisitorBackgroundBrush
        Me("ThemeChatLineBackgroundWhispered") = ChatLineWhisperedBackgroundBrush

        Me("ThemeChatBackground") = ChatBackgroundBrush
        Me("ThemeChatToolButtonBackground") = ChatToolButtonBackgroundBrush
        Me("ThemeChatToolButtonHover") = ChatToolButtonHoverBackgroundBrush
        Me("ThemeChatToolButtonBorder") = ChatToolButtonBorderBrush
        Me("ThemeChatSurveyBackground") = ChatSurveyBackgroundBrush

        Me("ThemeChatText") = ChatTextBrush

        Me("ThemeOperatorChatHeaderBackground") = OperatorChatHeaderBrush

        Me("ThemeMessageBarBackground") = MessageBarBackgroundBrush

        Me("ThemeSeparatorLight") = SeparatorBrushLight
        Me("ThemeRoundButtonBorder") = RoundButtonBorderBrush
        Me("ThemeRoundButtonFill") = RoundButtonFillBrush
        Me("ThemeRoundButtonText") = RoundButtonTextBrush
        Me("ThemeRoundButtonHover") = RoundButtonHoverBrush
        Me("ThemeRoundButtonHoverText") = RoundButtonHoverTextBrush
        Me("ThemeRoundButtonPressed") = RoundButtonPressedBrush

        Me("ThemeListItemBackground") = ListItemBackgroundBrush
        Me("ThemeListItemHover") = ListItemHoverBrush
        Me("ThemeListItemBorder") = ListItemBorderBrush
        Me("ThemeListItemSelected") = ListItemSelectedBrush
        Me("ThemeListItemTextHover") = ListItemTextHoverBrush
        Me("ThemeListItemText") = ListItemTextBrush

        Me("ThemeButtonFill") = ButtonFillBrush
        Me("ThemeButtonHover") = ButtonHoverBrush
        Me("ThemeButtonText") = ButtonTextBrush
        Me("ThemeButtonTextHover") = ButtonTextHoverBrush

        ' MissedChatBackgroundBrush was computed once at construction, so this key does not change
        ' between themes.
        Me("ThemeMissedChatBackground") = MissedChatBackgroundBrush

        Me("ThemeNewsColor") = DarkYellowBrush
        Me("ThemeNewsColorHover") = LightYellowBrush

        ' The ComboBox keys reuse the chat tab border, list background and grey text brushes, so
        ' they follow whichever theme set those.
        Me("ComboBoxNormalBorderBrush") = ChatTabBorderBrush
        Me("ComboBoxNormalBackgroundBrush") = ListViewBackgroundBrush
        Me("ComboBoxDisabledForegroundBrush") = TextGrayBrush
        Me("ComboBoxDisabledBackgroundBrush") = ListViewBackgroundBrush
        Me("ComboBoxDisabledBorderBrush") = ChatTabBorderBrush

        ' Written straight into the application resources rather than through the Resource setter,
        ' because the value is a Thickness, not a brush. CustomThemeXML cannot override it, and no
        ' Try here catches a failure.
        Application.Current.Resources("ThemeCornerRadius") = CornerRadiusThickness
    End Sub

    ''' <summary>
    ''' As the class's default property, it lets Me("Key") inside the class, and theme("Key")
    ''' outside it, read and write application resources.
    ''' </summary>
    Default Public Property Resource(ResourceName As String) As SolidColorBrush
        Get
            Try
                ' The stored object is converted to SolidColorBrush on return. A missing key gives
                ' Nothing, and a resource of another type throws, which the Catch turns into
                ' Nothing.
                Return Application.Current.Resources(ResourceName)
            Catch
                Return Nothing
            End Try
        End Get
        Set(value As SolidColorBrush)
            ' Any failure, including one from CustomThemeColor or a missing Application.Current,
            ' is swallowed, so the key keeps its previous value.
            Try
                If CustomThemeXML.Length > 0 Then
                    ' A matching entry in CustomThemeXML replaces the theme's brush, so the custom
                    ' colour wins over every theme setter.
                    value = CustomThemeColor(ResourceName, value)
                End If

                Application.Current.Resources(ResourceName) = value
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Finds the first occurrence of the exact text &lt;SolidColorBrush x:Key="Name" and reads the
    ''' colour after the next Color= that follows it. If the key is missing, no Color= follows, or
    ''' anything throws, the theme's DefaultColor is returned.
    ''' </summary>
    Private Function CustomThemeColor(ResourceName As String, DefaultColor As SolidColorBrush) As SolidColorBrush
        Try
            Dim KeyString = "<SolidColorBrush x:Key=""" + ResourceName + """"
            Dim i = CustomThemeXML.IndexOf(KeyString)

            If i <> -1 Then
                ' The search starts at the key's position but is not limited to that element. If
                ' the element has no Color=, the next element's colour is read.
                Dim ColorPointer = CustomThemeXML.IndexOf("Color=", i)

                If ColorPointer > 0 Then
                    ' IndexOf is zero-based and Mid is one-based, so ColorPointer + 8 skips
                    ' C-o-l-o-r-= and the opening quote. For Color="#FF112233" with C at index 50,
                    ' Mid starts at index 57 and takes 9 characters, giving #FF112233. Only an
                    ' eight-digit #AARRGGBB value fits exactly. A shorter one pulls in the closing
                    ' quote, FromHex fails, and the result is Nothing rather than the default.
                    Dim HexColor = Mid(CustomThemeXML, ColorPointer + 8, 9)
                    ' Mid returns an empty string when the start lies past the end of the text,
                    ' and in that case the default is kept.
                    If HexColor.Length > 0 Then
                        Return FromHex(HexColor)
                    End If
                End If
            End If

            Return DefaultColor
        Catch
            Return DefaultColor
        End Try
    End Function

    ''' <summary>
    ''' Uses WPF's BrushConverter, so any string it accepts, such as #AARRGGBB or #RRGGBB, is
    ''' converted. The converted object replaces the placeholder brush, and an unconvertible string
    ''' makes this return Nothing.
    ''' </summary>
    Private Function FromHex(Hex As String) As SolidColorBrush
        Try
            Dim BrushColor As New SolidColorBrush

            Dim Converter As New BrushConverter
            BrushColor = Converter.ConvertFrom(Hex)

            Return BrushColor
        Catch

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the TextFontFamily field itself, so it always matches that public field.
    ''' </summary>
    Public ReadOnly Property TextFont() As FontFamily
        Get
            Return TextFontFamily
        End Get
    End Property
    ' Easier to read the desired resources that is used in xaml
    Public ReadOnly Property TextColorLighter() As SolidColorBrush
        Get
            ' This accessor and the similar ones below return the published resource, not the
            ' private field. They therefore include any CustomThemeXML override and return Nothing
            ' before the first publish.
            Return Me("ThemeTextColorLighter")
        End Get
    End Property
    Public ReadOnly Property TextColorGray() As SolidColorBrush
        Get
            Return Me("ThemeTextColorGray")
        End Get
    End Property
    Public ReadOnly Property TextColorWhite() As SolidColorBrush
        Get
            Return Me("ThemeTextColorWhite")
        End Get
    End Property
    Public ReadOnly Property TextColorTranslated() As SolidColorBrush
        Get
            Return Me("ThemeTextColorTranslated")
        End Get
    End Property
    Public ReadOnly Property ToolbarBackGround() As SolidColorBrush
        Get
            Return Me("ThemeToolbarBackGround")
        End Get
    End Property
    Public ReadOnly Property SideViewBackground() As SolidColorBrush
        Get
            Return Me("ThemeSideViewBackground")
        End Get
    End Property
    Public ReadOnly Property ListViewBackground() As SolidColorBrush
        Get
            Return Me("ThemeListViewBackground")
        End Get
    End Property
    Public ReadOnly Property ListViewSeparator() As SolidColorBrush
        Get
            Return Me("ThemeListViewSeparator")
        End Get
    End Property
    Public ReadOnly Property ChatViewSeparator() As SolidColorBrush
        Get
            Return Me("ThemeChatViewSeparator")
        End Get
    End Property
    Public ReadOnly Property SeparatorLight() As SolidColorBrush
        Get
            Return Me("ThemeSeparatorLight")
        End Get
    End Property
    Public ReadOnly Property ListViewSelected() As SolidColorBrush
        Get
            Return Me("ThemeListViewSelected")
        End Get
    End Property
    Public ReadOnly Property ChattingVisitorBorderNotChatting() As SolidColorBrush
        Get
            Return Me("ThemeChattingVisitorBorderNotChatting")
        End Get
    End Property
    Public ReadOnly Property ChattingVisitorBorderClosed() As SolidColorBrush
        Get
            Return Me("ThemeChattingVisitorBorderClosed")
        End Get
    End Property
    Public ReadOnly Property ChattingVisitorBorderNotChatting30() As SolidColorBrush
        Get
            Return Me("ThemeChattingVisitorBorderNotChatting30")
        End Get
    End Property
    Public ReadOnly Property ChattingVisitorBorderNotChatting60() As SolidColorBrush
        Get
            Return Me("ThemeChattingVisitorBorderNotChatting60")
        End Get
    End Property
    Public ReadOnly Property ChattingVisitorBorderChatting() As SolidColorBrush
        Get
            Return Me("ThemeChattingVisitorBorderChatting")
        End Get
    End Property
    Public ReadOnly Property ChattingVisitorBorderWaiting() As SolidColorBrush
        Get
            Return Me("ThemeChattingVisitorBorderWaiting")
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderTyping() As SolidColorBrush
        Get
            Return Me("ThemeChattingVisitorBorderTyping")
        End Get
    End Property

    Public ReadOnly Property MyStatusOnline() As SolidColorBrush
        Get
            Return Me("ThemeMyStatusOnline")
        End Get
    End Property

    Public ReadOnly Property MyStatusBusy() As SolidColorBrush
        Get
            Return Me("ThemeMyStatusBusy")
        End Get
    End Property
    Public ReadOnly Property MyStatusBeRightBack() As SolidColorBrush
        Get
            Return Me("ThemeMyStatusBeRightBack")
        End Get
    End Property
    Public ReadOnly Property MyStatusAway() As SolidColorBrush
        Get
            Return Me("ThemeMyStatusAway")
        End Get
    End Property
    Public ReadOnly Property ChatTabSelected() As SolidColorBrush
        Get
            Return Me("ThemeChatTabSelected")
        End Get
    End Property
    Public ReadOnly Property ChatTabHover() As SolidColorBrush
        Get
            Return Me("ThemeChatTabHover")
        End Get
    End Property
    Public ReadOnly Property ChatText() As SolidColorBrush
        Get
            Return Me("ThemeChatText")
        End Get
    End Property
    Public ReadOnly Property ChatTabBorder() As SolidColorBrush
        Get
            Return Me("ThemeChatTabBorder")
        End Get
    End Property
    Public ReadOnly Property ChatLineBackgroundOperator() As SolidColorBrush
        Get
            Return Me("ThemeChatLineBackgroundOperator")
        End Get
    End Property
    Public ReadOnly Property ChatLineBackgroundVisitor() As SolidColorBrush
        Get
            Return Me("ThemeChatLineBackgroundVisitor")
        End Get
    End Property
    Public ReadOnly Property ChatLineBackgroundWhispered() As SolidColorBrush
        Get
            Return Me("ThemeChatLineBackgroundWhispered")
        End Get
    End Property
    Public ReadOnly Property ChatBackground() As SolidColorBrush
        Get
            Return Me("ThemeChatBackground")
        End Get
    End Property
    Public ReadOnly Property OperatorChatHeaderBackground() As SolidColorBrush
        Get
            Return Me("ThemeOperatorChatHeaderBackground")
        End Get
    End Property
    ''' <summary>
    ''' Reads the field, not the resource, so a CustomThemeXML override of
    ''' ThemeChattingVisitorBorderNotChatting does not affect this value.
    ''' </summary>
    Public ReadOnly Property NotificationChatBackground() As SolidColorBrush
        Get
            Return NotificationChatBackgroundBrush
        End Get
    End Property
    ''' <summary>
    ''' Returns the fixed 30 brush, (87, 166, 74), which no setter replaces.
    ''' </summary>
    Public ReadOnly Property NotificationChat30Background() As SolidColorBrush
        Get
            Return NotificationChatBackground30Brush
        End Get
    End Property
    Public ReadOnly Property NotificationChat60Background() As SolidColorBrush
        Get
            Return NotificationChatBackground60Brush
        End Get
    End Property

    ''' <summary>
    ''' This is the toolbar-selected brush of the last theme applied, captured by reference when
    ''' that theme was set.
    ''' </summary>
    Public ReadOnly Property NotificationChatMonitorOrTransferBackground() As SolidColorBrush
        Get
            Return NotificationMonitorBackgroundBrush
        End Get
    End Property
    Public ReadOnly Property NotificationBackground() As SolidColorBrush
        Get
            Return NotificationBackgroundBrush
        End Get
    End Property

    ''' <summary>
    ''' Resource-backed, so it returns the lightened 60 colour or its custom override.
    ''' </summary>
    Public ReadOnly Property MissedChatBackground() As SolidColorBrush
        Get
            Return Me("ThemeMissedChatBackground")
        End Get
    End Property

    Public ReadOnly Property ListItemBorder() As SolidColorBrush
        Get
            Return Me("ThemeListItemBorder")
        End Get
    End Property

    ''' <summary>
    ''' Returns the public field. Reassigning TransparentBrush changes what this returns.
    ''' </summary>
    Public ReadOnly Property Transparent() As SolidColorBrush
        Get
            Return TransparentBrush
        End Get
    End Property

    ''' <summary>
    ''' A parameterised property that works like a function. It converts the WPF colour to a
    ''' System.Drawing colour, lightens it with Windows Forms' ControlPaint.Light, and converts it
    ''' back into a new brush, leaving the argument unchanged. A Nothing argument throws.
    ''' </summary>
    Public ReadOnly Property LighterColorOf(ForColor As SolidColorBrush) As SolidColorBrush
        Get
            Dim NewColor = System.Drawing.Color.FromArgb(ForColor.Color.A, ForColor.Color.R, ForColor.Color.G, ForColor.Color.B)
            NewColor = System.Windows.Forms.ControlPaint.Light(NewColor)
            Return New SolidColorBrush(Color.FromArgb(NewColor.A, NewColor.R, NewColor.G, NewColor.B))
        End Get
    End Property

    ''' <summary>
    ''' The counterpart of LighterColorOf, using ControlPaint.Dark on the same round trip between
    ''' colour types.
    ''' </summary>
    Public ReadOnly Property DarkerColorOf(ForColor As SolidColorBrush) As SolidColorBrush
        Get
            Dim NewColor = System.Drawing.Color.FromArgb(ForColor.Color.A, ForColor.Color.R, ForColor.Color.G, ForColor.Color.B)
            NewColor = System.Windows.Forms.ControlPaint.Dark(NewColor)
            Return New SolidColorBrush(Color.FromArgb(NewColor.A, NewColor.R, NewColor.G, NewColor.B))
        End Get
    End Property

    ''' <summary>
    ''' Chooses a colour, used on visitor text, from chat state. The order of the tests decides
    ''' ties, and any exception, such as a visitor without a Chat, gives the closed colour.
    ''' </summary>
    Public Function ChattingVisitorStatusColor(ThisChattingVisitor As clsChattingVisitor) As SolidColorBrush
        Try
            If ThisChattingVisitor Is Nothing Then
                Return ChattingVisitorBorderClosed
            Else
                ' A closed chat returns the lighter text colour, not the closed colour, and is
                ' tested before the connection, so it wins over every other state.
                If ThisChattingVisitor.Chat.IsClosed Then
                    Return TextColorLighter
                ElseIf ThisChattingVisitor.TalkingToConnection > 0 Then
                    If ThisChattingVisitor.Chat.IsFinishedByVisitor Then
                        Return ChattingVisitorBorderClosed
                    ElseIf (ThisChattingVisitor.TalkingToMe Or ThisChattingVisitor.Chat.IsMonitoredByMe) AndAlso ThisChattingVisitor.Chat.IsWaitingForResponse Then
                        Return ChattingVisitorBorderWaiting
                    Else
                        Return TextColorLighter
                    End If
                ElseIf ThisChattingVisitor.Chat.IsFinishedByVisitor Then
                    Return ChattingVisitorBorderClosed
                Else
                    ' Without a Site there are no SLA limits to compare against, so the plain
                    ' not-chatting colour is used.
                    If ThisChattingVisitor.Site Is Nothing Then
                        Return ChattingVisitorBorderNotChatting
                    Else
                        ' Error is tested before warning, and a limit of 0 turns its test off.
                        ' With ChatSLAWarning 60 and ChatSLAError 120, a visitor waiting 150
                        ' seconds gets RedBrush and one waiting 90 the warning colour. And does not
                        ' short-circuit, so both comparisons always run.
                        If ThisChattingVisitor.WaitedForSeconds > ThisChattingVisitor.Site.ChatSLAError And ThisChattingVisitor.Site.ChatSLAError > 0 Then
                            ' Returns the RedBrush field directly, not the published
                            ' ThemeChattingVisitorBorderWaiting resource, so a CustomThemeXML
                            ' override of that key does not apply here.
                            Return RedBrush
                        ElseIf ThisChattingVisitor.WaitedForSeconds > ThisChattingVisitor.Site.ChatSLAWarning And ThisChattingVisitor.Site.ChatSLAWarning > 0 Then
                            Return ChattingVisitorBorderNotChatting30
                        Else
                            Return ChattingVisitorBorderNotChatting
                        End If
                    End If
                End If
            End If
        Catch
            Return ChattingVisitorBorderClosed
        End Try
    End Function

    ''' <summary>
    ''' Chooses the border colour. Every path that returns no specific colour, including a Nothing
    ''' visitor or any exception, falls through to the not-chatting colour.
    ''' </summary>
    Public Function ChattingVisitorBorderStatusColor(ThisChattingVisitor As clsChattingVisitor) As SolidColorBrush
        Try
            If ThisChattingVisitor IsNot Nothing Then
                ' Chat is read here before the Nothing test further down, so a visitor without a
                ' Chat throws at this point and the Catch returns the not-chatting colour.
                If ThisChattingVisitor.Chat.IsClosed Then
                    Return ChattingVisitorBorderClosed
                ElseIf ThisChattingVisitor.TalkingToConnection = 0 Then
                    ' Notified60 is checked before Notified30, so a visitor flagged with both
                    ' shows the 60 colour, which is (140, 47, 47). A visitor flagged with neither
                    ' falls through to the not-chatting colour.
                    If ThisChattingVisitor.Notified60 Then
                        Return ChattingVisitorBorderNotChatting60
                    ElseIf ThisChattingVisitor.Notified30 Then
                        Return ChattingVisitorBorderNotChatting30
                    End If
                Else
                    If ThisChattingVisitor.Chat IsNot Nothing Then
                        If ThisChattingVisitor.Chat.IsFinishedByVisitor Then
                            Return ChattingVisitorBorderClosed
                        ElseIf ThisChattingVisitor.Chat.IsVisitorTyping Then
                            Return ChattingVisitorBorderTyping
                        ElseIf ThisChattingVisitor.Chat.IsWaitingForResponse Then
                            Return ChattingVisitorBorderWaiting
                        ElseIf Not ThisChattingVisitor.Chat.IsFinishedByVisitor Then
                            Return ChattingVisitorBorderChatting
                        End If
                    End If
                End If
            End If
            Return ChattingVisitorBorderNotChatting
        Catch ex As Exception
            Return ChattingVisitorBorderNotChatting
        End Try
    End Function

    ''' <summary>
    ''' Maps the operator's Status through the published status keys, so a custom theme can recolour
    ''' them.
    ''' </summary>
    Public Function OperatorStatusColor(ThisOperator As clsConnectedUser) As SolidColorBrush
        If ThisOperator IsNot Nothing Then
            Select Case ThisOperator.Status
                Case clsServer.opStatus.OnLine
                    Return MyStatusOnline
                Case clsServer.opStatus.Busy
                    Return MyStatusBusy
                Case clsServer.opStatus.BeRightBack
                    Return MyStatusBeRightBack
                Case clsServer.opStatus.Away
                    Return MyStatusAway
                ' The raw value 4 has no named member in this Select, and it maps to the lighter
                ' text colour.
                Case 4
                    Return TextColorLighter
            End Select
        End If

        ' Reached for a Nothing operator or any status that no Case matches. It returns the
        ' GrayBrush field, not a resource.
        Return GrayBrush
    End Function
End Class
