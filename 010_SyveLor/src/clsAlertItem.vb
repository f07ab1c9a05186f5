' Holds one alert's settings and its running totals for the day. The write-only XML property fills
' the number, name, colour and icon from an XML string through clsXML, and reports any failure
' through SystemError instead of throwing. ClearTotals resets the daily figures.
Namespace SyveLor

    Public Class clsAlertItem

        Public SiteKey As String = ""

        Public AlertNo As Integer
        Public Colour As Integer
        Public Enabled As Boolean
        Public Icon As Integer
        Public Name As String = ""
        Public NoAlertsToday As Integer
        Public TodayCost As Decimal
        Public TodayCustomers As Integer
        Public TodayNew As Integer
        Public TodayNumber As Integer
        Public TodayPropects As Integer
        Public TodayRevenue As Decimal
        Public TodayViews As Integer

        ''' <summary>
        ''' Zeroes the seven daily counters and amounts; NoAlertsToday is not reset.
        ''' </summary>
        Public Sub ClearTotals()

            TodayNumber = 0
            TodayNew = 0
            TodayPropects = 0
            TodayCustomers = 0
            TodayViews = 0
            TodayCost = 0
            TodayRevenue = 0

        End Sub

        Public WriteOnly Property XML As String

            Set(value As String)

                Try

                    Dim XMLIn As New clsXML
                    XMLIn.XML = value

                    XMLIn.Extract(AlertNo, "No")
                    XMLIn.Extract(Name, "Name")
                    ' The colour comes from the tag spelt "Color".
                    XMLIn.Extract(Colour, "Color")
                    XMLIn.Extract(Icon, "Icon")

                Catch
                    SystemError("clsSiteAlert.XML")
                End Try

            End Set

        End Property

    End Class

End Namespace
