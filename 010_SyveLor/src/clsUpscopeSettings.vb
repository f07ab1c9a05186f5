Namespace SyveLor

    Public Class clsUpscopeSettings
        Public Enabled As Boolean
        Public PrivateApiKey As String
        Public PublicApiKey As String
        Public Endpoint As String
        Public UserCap As Integer

        ''' <summary>
        ''' The explicit numbers fix each option's value independently of declaration order.
        ''' </summary>
        Public Enum UserCapHandlingOption
            Prevent = 0
            Warn = 1
            Ignore = 2
        End Enum

        Public UserCapHandling As UserCapHandlingOption

        ' Note: Where parent xml is ommitted, this will strip this object from the XML passed
        Public WriteOnly Property XML() As String
            Set(value As String)
                ' Items are extracted in sequence. If one throws, the items before it keep their
                ' new values and the ones after keep their previous values.
                Try
                    Dim objXML As New clsXML()
                    objXML.XML = value

                    ' Build data source by extracting all expected items
                    objXML.Extract(Enabled, "Enabled")
                    objXML.Extract(PrivateApiKey, "PrivateApiKey", False, False)
                    objXML.Extract(PublicApiKey, "PublicApiKey", False, False)
                    objXML.Extract(Endpoint, "Endpoint", False, False)
                    objXML.Extract(UserCap, "UserCap")
                    objXML.Extract(UserCapHandling, "UserCapHandling", False, False)
                Catch
                    '' Malformed XML recieved, skip load
                End Try
            End Set
        End Property

    End Class
End Namespace
