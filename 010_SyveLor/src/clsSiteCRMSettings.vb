' Loads a site's CRM integration flags from XML through clsXML. The property can only be written,
' so this class fills the object but never turns it back into XML.
Namespace SyveLor
Public Class clsSiteCRMSettings
    Public Enabled As Boolean
    Public ChatAutoPosting As Boolean
    Public ChatShowClientForm As Boolean
    Public ChatShowClientButton As Boolean
    Public ChatPostOnFormSubmit As Boolean
    Public ChatIncludeMissedChats As Boolean
    Public ServerUID As String = ""

    Public WriteOnly Property XML() As String
        Set(ByVal Value As String)
            Try
                Dim objXML As New clsXML
                Dim objChatXML As New clsXML
                Dim strChatXML As String = ""

                objXML.XML = Value

                objXML.Extract(Enabled, "Enabled")

                ' Chat options sit in a nested section that is parsed again with its own reader.
                ' When that section is absent, every Chat field keeps its previous value.
                objXML.Extract(strChatXML, "Chat", True, False)
                If strChatXML.Length > 0 Then
                    objChatXML.XML = strChatXML
                    objChatXML.Extract(ChatAutoPosting, "AutoPosting")
                    objChatXML.Extract(ChatShowClientForm, "ShowClientForm")
                    objChatXML.Extract(ChatShowClientButton, "ShowClientButton")
                    objChatXML.Extract(ChatPostOnFormSubmit, "PostOnFormSubmit")

                    objChatXML.Extract(ChatIncludeMissedChats, "IncludeMissedChats")
                End If

                objXML.Extract(ServerUID, "ServerUID", False, False)
            Catch
                ' Fields read before the failure keep the values they were given.
                Call SystemError("clsSiteCRMSettings.XML.Set", "")
            End Try
        End Set
    End Property
End Class
End Namespace
