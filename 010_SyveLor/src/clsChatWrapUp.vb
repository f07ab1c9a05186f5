' Holds a chat wrap-up definition read from XML: flags, a message, a type and an options payload
' that may itself be nested XML or encoded text. Everything is set through the write-only XML
' property. It extracts the top-level tags and decides IsXML, may take Type and MenuName from
' nested options, and applies the Enabled defaults last. Fields, Done, Sent, Value and
' ReceivedFromServer are not touched by it.
Namespace SyveLor

    Public Class clsChatWrapUp

        Public ReceivedFromServer As Boolean
        Public Required As Boolean

        Public Show As String = ""
        Public Options As String = ""
        Public Enabled As Boolean
        Public Done As Boolean
        Public Message As String = ""
        Public Value As String = ""
        Public Type As String = ""
        Public Sent As Boolean
        Public IsXML As Boolean

        Public Fields As List(Of clsSurveyResult)
        Public MenuName As String = "Select"

        Public Sub New()
            On Error Resume Next
            Fields = New List(Of clsSurveyResult)
        End Sub

        Public WriteOnly Property XML As String

            Set(value As String)

                Try

                    Dim strOptions As String = ""

                    Dim XMLIn As New clsXML

                    XMLIn.XML = value

                    XMLIn.Extract(Enabled, "Enabled")
                    XMLIn.Extract(Message, "Message")
                    XMLIn.Extract(Type, "Type")
                    XMLIn.Extract(strOptions, "Options", True)

                    XMLIn.Extract(Required, "Required")
                    XMLIn.Extract(Show, "Show")

                    ' A missing <Enabled> tag on the raw input means enabled, though an empty Show
                    ' further down still turns it off.
                    If value.Contains("<Enabled>") = False Then
                        Enabled = True
                    End If

                    If strOptions.Length > 0 Then

                        ' If the extracted options still contain escaped XML markers, they are
                        ' taken again from the raw input with ExtractTag.
                        If strOptions.IndexOf("&lt;?xml version=") <> -1 _
                            Or strOptions.IndexOf("&lt;WrapUp&gt;") <> -1 _
                            Or strOptions.IndexOf("&amp;lt;WrapUp&amp;gt;") <> -1 Then
                            strOptions = value.ExtractTag("Options")
                        End If

                        If strOptions.IndexOf("<WrapUp>") <> -1 Or strOptions.IndexOf("<?xml") <> -1 Then

                            IsXML = True

                            Dim strType As String = strOptions.ExtractTag("Type")

                            If strType.Length > 0 Then
                                Me.Type = strType
                            End If

                            ' An empty menu label, or the literal "name" in any case, falls back
                            ' to "Select".
                            Me.MenuName = strOptions.ExtractTag("Name")

                            If MenuName.Length = 0 Or MenuName.ToLower = "name" Then
                                MenuName = "Select"
                            End If

                        Else

                            ' Plain options are XML-decoded before being stored.
                            strOptions = strOptions.XMLDecode
                            IsXML = False

                        End If

                    Else
                        IsXML = False
                    End If

                    Me.Options = strOptions

                    ' Runs last, so an empty Show disables the wrap-up whatever the Enabled tag
                    ' said.
                    If Show.Length = 0 Then
                        Enabled = False
                    End If

                Catch
                    SystemError("clsChatWrapUp.XML")
                End Try

            End Set

        End Property

    End Class

End Namespace
