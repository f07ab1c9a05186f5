' Holds one configurable chat survey field and converts it to and from an XML fragment through the
' clsXML helper. AddSelectOption adds options one at a time and turns the field into a validated
' select; loading from XML rebuilds the same option list from nested String elements. Reading and
' writing the XML property both apply the same rule to text fields with ValidateType 2. Custom
' properties travel as a JSON string inside the XML.
Imports Newtonsoft.Json

Namespace SyveLor
Public Class clsChatSurveyField
    Public FieldName As String = ""
    Public FieldType As String = ""
    Public Enabled As Boolean
    Public Prompt As String = ""
    Public BuiltIn As Boolean
    Public BuiltInField As String = ""
    Public DefaultValue As String = ""
    Public DefaultDateToday, DefaultTimeToday As Boolean
    Public Length As Integer
    Public MultiLine As Boolean
    Public Lines As Integer
    Public Mask As String = ""
    Public Password As Boolean
    Public ChangeCase As Integer
    Public Validate As Boolean
    Public ValidateType As Integer
    Public ValidateLow As Single
    Public ValidateHigh As Single
    Public ValidateList As String = ""
    Public SelectIndex As Integer
    Public SelectOptions As String = ""
    Public SelectType As String = ""
    Public Property CustomProperties As New Dictionary(Of String, String)
    ''' <summary>
    ''' Private option list, filled only by AddSelectOption or the XML setter; when it has items, it
    ''' is written to XML in place of the raw SelectOptions string.
    ''' </summary>
    Private ReadOnly strSelectOptions As New List(Of String)

    Public Sub New()
        ' New fields start enabled, while every other Boolean field starts False.
        Enabled = True
    End Sub

    Public Sub AddSelectOption(ByVal Value As String)
        Try
            ' Empty and duplicate values are ignored, and a Nothing value throws inside the Try
            ' and is reported through SystemError. Each accepted value makes the field a validated
            ' select and is appended to the pipe-separated ValidateList, so adding Red then Blue
            ' leaves ValidateList as Red|Blue.
            If Value.Length > 0 AndAlso strSelectOptions.Contains(Value) = False Then
                strSelectOptions.Add(Value)
                FieldType = "select"
                Validate = True
                If ValidateList.Length > 0 Then ValidateList &= "|"
                ValidateList &= Value
            End If
        Catch
            Call SystemError("clsChatSurveyField.AddSelectOption", "")
        End Try
    End Sub

    Public Overridable Property XML() As String
        Get
            Try
                Dim objXML As New clsXML

                objXML.EmitSmall = True

                ' Reading this property changes the object: a text field with ValidateType 2
                ' becomes a select when ValidateList has entries, and otherwise its ValidateType
                ' drops to 0. The type is lowercased only for this test, so FieldType keeps its
                ' stored case here, unlike in the setter.
                If FieldType.ToLower = "text" And ValidateType = 2 Then
                    If ValidateList.Length > 0 Then
                        FieldType = "select"
                    Else
                        ValidateType = 0
                    End If
                End If

                objXML.XMLSectionStart("Field")
                objXML.Append(FieldName, "Name")
                objXML.Append(Enabled, "Enabled")
                objXML.Append(Prompt, "Prompt")
                objXML.Append(BuiltIn, "BuiltIn")
                objXML.Append(BuiltInField, "BuiltInField")
                objXML.Append(FieldType, "Type")
                objXML.Append(Length, "Len")
                objXML.Append(Password, "Password")
                objXML.Append(MultiLine, "MultiLine")
                objXML.Append(Lines, "Lines")
                objXML.Append(Mask, "Mask")
                objXML.Append(DefaultValue, "Default")
                objXML.Append(ChangeCase, "Case")
                objXML.Append(Validate, "Validate")
                objXML.Append(ValidateType, "ValidateType")
                objXML.Append(ValidateLow, "Low")
                objXML.Append(ValidateHigh, "High")
                objXML.Append(ValidateList, "List")

                objXML.Append(DefaultDateToday, "DefaultDateToday")
                objXML.Append(DefaultTimeToday, "DefaultTimeToday")

                ' The options are written as a nested section of String elements, which the setter
                ' reads back as the SelectOptions text and parses again.
                If strSelectOptions.Count > 0 Then
                    objXML.XMLSectionStart("SelectOptions")
                    For Each strLine As String In strSelectOptions
                        objXML.Append(strLine, "String")
                    Next
                    objXML.XMLSectionEnd("SelectOptions")
                Else
                    objXML.Append(SelectOptions, "SelectOptions")
                End If

                objXML.Append(SelectIndex, "SelectIndex")
                objXML.Append(SelectType, "SelectType")

                objXML.Append(JsonConvert.SerializeObject(CustomProperties, Formatting.None), "CustomProperties")

                objXML.XMLSectionEnd("Field")

                XML = objXML.GetXML()
            Catch
                Call SystemError("clsChatSurveyField.XML.Get", "")
                ' On any failure the getter reports the error and returns an empty string.
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                'Populate the object from the specified XML document
                Dim objXML As New clsXML

                objXML.XML = Value

                objXML.Extract(FieldName, "Name", False, False)
                objXML.Extract(Enabled, "Enabled")
                objXML.Extract(Prompt, "Prompt", False, False)
                objXML.Extract(BuiltIn, "BuiltIn")
                objXML.Extract(BuiltInField, "BuiltInField", False, False)
                objXML.Extract(FieldType, "Type", False, False)
                objXML.Extract(Length, "Len")
                objXML.Extract(Password, "Password")
                objXML.Extract(MultiLine, "MultiLine")
                objXML.Extract(Lines, "Lines")
                objXML.Extract(Mask, "Mask", False, False)
                objXML.Extract(DefaultValue, "Default", False, False)
                objXML.Extract(ChangeCase, "Case")
                objXML.Extract(Validate, "Validate")
                objXML.Extract(ValidateType, "ValidateType")
                objXML.Extract(ValidateLow, "Low")
                objXML.Extract(ValidateHigh, "High")
                objXML.Extract(ValidateList, "List", False, False)

                objXML.Extract(DefaultDateToday, "DefaultDateToday")
                objXML.Extract(DefaultTimeToday, "DefaultTimeToday")

                ' Unlike the other Extract calls, this one passes True as the third argument, and
                ' its value is then parsed again as XML to get the String elements.
                objXML.Extract(SelectOptions, "SelectOptions", True, False)
                objXML.Extract(SelectIndex, "SelectIndex")
                objXML.Extract(SelectType, "SelectType", False, False)

                ' FieldType is stored lowercased, so the check below and later comparisons with
                ' "text" or "select" need no case handling.
                FieldType = FieldType.ToLower
                If FieldType = "text" And ValidateType = 2 Then
                    If ValidateList.Length > 0 Then
                        FieldType = "select"
                    Else
                        ValidateType = 0
                    End If
                End If

                ' The list is cleared first, so a new assignment replaces the options instead of
                ' adding to them.
                strSelectOptions.Clear()
                If SelectOptions.Length > 0 Then
                    Dim objFieldXML As New clsXML
                    Dim strOption As String = ""
                    objFieldXML.XML = SelectOptions
                    objFieldXML.Extract(strOption, "String", False, False)
                    If strOption.Length > 0 Then
                        ' Extract is called again on the same reader until it yields an empty
                        ' string, so an empty option value ends the list at that point.
                        Do
                            strSelectOptions.Add(strOption)
                            objFieldXML.Extract(strOption, "String", False, False)
                        Loop Until strOption.Length = 0
                    End If
                End If

                Dim strCustomProperties As String = ""
                objXML.Extract(strCustomProperties, "CustomProperties", False, False)
                ' JSON of two characters or fewer, such as {}, leaves the existing
                ' CustomProperties in place instead of clearing it.
                If Not String.IsNullOrEmpty(strCustomProperties) AndAlso strCustomProperties.Length > 2 Then
                    CustomProperties = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(strCustomProperties)
                End If
            Catch
                ' Fields assigned before the failure keep their new values, and the rest keep
                ' their previous ones.
                Call SystemError("clsChatSurveyField.XML.Set", "")
            End Try
        End Set
    End Property
End Class
End Namespace
