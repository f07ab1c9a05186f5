''' <summary>
''' Holds one folder's ID, its parent's ID and display name, with child folders nested in SubFolders
''' to form a tree.
''' </summary>
Public Class clsFolder
    Public ID As String = ""
    Public ParentID As String = ""
    Public DisplayName As String = ""
    Public SubFolders As New List(Of clsFolder)
End Class
