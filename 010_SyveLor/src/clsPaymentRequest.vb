' Describes a payment as a built-in chat survey field. Its typed properties keep their values in
' the base class's CustomProperties under keys that match the property names, so these values live
' wherever the base field's data goes. The constructor fixes the field name and the built-in
' markers. CreateBraintree then stamps the provider type.
Namespace SyveLor

    Public Class clsPaymentRequest
        Inherits clsChatSurveyField

        Public Property Amount() As Decimal
            Get
                ' Amount, Description, Reference and AccountId all follow the same pattern: the
                ' getter and the setter must use the same key.
                Return MyBase.CustomProperties.Item("Amount")
            End Get
            Set(ByVal value As Decimal)
                MyBase.CustomProperties("Amount") = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return MyBase.CustomProperties.Item("Description")
            End Get
            Set(ByVal value As String)
                MyBase.CustomProperties("Description") = value
            End Set
        End Property

        Public Property Reference() As String
            Get
                Return MyBase.CustomProperties.Item("Reference")
            End Get
            Set(ByVal value As String)
                MyBase.CustomProperties("Reference") = value
            End Set
        End Property

        Public Property AccountId() As String
            Get
                Return MyBase.CustomProperties.Item("AccountId")
            End Get
            Set(ByVal value As String)
                MyBase.CustomProperties("AccountId") = value
            End Set
        End Property

        Public Sub New()
            MyBase.FieldName = "Payment"
            MyBase.BuiltIn = True ' Stops rename, resize and delete in forms
            MyBase.BuiltInField = "payment"
        End Sub

        ''' <summary>
        ''' Apart from the constructor defaults, the only thing set here is FieldType, which is
        ''' fixed to "Braintree".
        ''' </summary>
        Public Shared Function CreateBraintree() As clsPaymentRequest
            Dim objRet As New clsPaymentRequest()
            objRet.FieldType = "Braintree"
            Return objRet
        End Function

    End Class

End Namespace
