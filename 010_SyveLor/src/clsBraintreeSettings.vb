Namespace SyveLor
    Public Class clsBraintreeSettings
        Public Enabled As Boolean
        Public MerchantId As String
        Public PublicKey As String
        Public PrivateKey As String
        ''' <summary>
        ''' This starts as GBP before any XML load. A Currency extracted from XML replaces it.
        ''' </summary>
        Public Currency As String = "GBP"
        Public EnableCustomerTracking As Boolean
        Public CustomEmailMappingField As String

        ' Note: Where parent xml is ommitted, this will strip this object from the XML passed
        Public WriteOnly Property XML() As String
            Set(value As String)
                ' An exception partway through stops the remaining extractions. Earlier fields
                ' stay updated, so the object can hold a mix of new and previous values.
                Try
                    Dim objXML As New clsXML() With {
                        .XML = value
                    }
                    ' Build data source by extracting all expected items
                    objXML.Extract(Enabled, "Enabled")
                    objXML.Extract(MerchantId, "MerchantId", False, False)
                    objXML.Extract(PublicKey, "PublicKey", False, False)
                    objXML.Extract(PrivateKey, "PrivateKey", False, False)
                    objXML.Extract(Currency, "Currency", False, False)
                    objXML.Extract(EnableCustomerTracking, "EnableCustomerTracking")
                    objXML.Extract(CustomEmailMappingField, "CustomEmailMappingField", False, False)
                Catch ex As Exception
                    '' Malformed XML recieved, skip load
                End Try
            End Set
        End Property
    End Class
End Namespace
