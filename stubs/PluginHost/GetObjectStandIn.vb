' Stand-in for one member of the VB run-time, Microsoft.VisualBasic.Interaction.GetObject, for
' GetObject(, ProgId): without COM it always throws here. Each plug-in project links this file;
' having no Namespace line, the module lands in the plug-in's root namespace and so shadows the
' run-time's GetObject for the plug-in's unchanged call.
Module GetObjectStandIn
    ''' <summary>
    ''' Returns the object the host has running under this ProgId, as COM's running objects give
    ''' it; anything else goes to the run-time's GetObject.
    ''' </summary>
    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        ' The host (stubs/PluginHost) registers its running factory in the AppDomain's data under the ProgId.
        Dim Running As Object = Nothing
        If PathName Is Nothing AndAlso [Class] IsNot Nothing Then Running = Global.System.AppDomain.CurrentDomain.GetData([Class])
        If Running IsNot Nothing Then Return Running
        Return Global.Microsoft.VisualBasic.Interaction.GetObject(PathName, [Class])
    End Function
End Module
