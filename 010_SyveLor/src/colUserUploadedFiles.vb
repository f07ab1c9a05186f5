' Keeps a list of uploaded file records, which UpdateFromServer refills in one go by clearing the
' list, parsing each delimited record and sorting the result. Lookups by file name, hashed name or
' URL scan the list and return the first match or Nothing. Delete takes a comma list of hashed
' names. For each file it finds, it blanks the attachments of the canned response tied to that
' name, then removes the record.
Namespace SyveLor
Public Class colUserUploadedFiles
	Public List As Generic.List(Of clsUserUploadedFile)
	Sub New()
		List = New Generic.List(Of clsUserUploadedFile)
	End Sub
	''' <summary>
	''' Returns the item when it was added, or Nothing when List.Contains already finds it or the
	''' add throws.
	''' </summary>
	Function Add(ByRef ThisItem As clsUserUploadedFile) As clsUserUploadedFile
		Try
			If Not List.Contains(ThisItem) Then
				List.Add(ThisItem)
				Return ThisItem
			Else
				Return Nothing
			End If
		Catch ex As Exception
			SystemError("colUserUploadedFiles.Add", "")
		End Try
		Return Nothing
	End Function
	Sub Delete(ByVal HashedFileNames As String)
		Dim HashedFileNamesList As List(Of String)
		Dim Item As clsUserUploadedFile
		Try
			HashedFileNamesList = HashedFileNames.Split(",").ToList
			For Each HashedFileName In HashedFileNamesList
				If HashedFileName.Length > 0 Then
					Item = Me.DocumentFromHashedFileName(HashedFileName)
					If Item IsNot Nothing Then
						Dim r As clsCannedResponse = ThisServer.CannedResponses.ResponseForFileName(HashedFileName)
						If r IsNot Nothing Then r.Attachments = ""
						List.Remove(Item)
					End If
				End If
			Next
		Catch ex As Exception
			SystemError("colUserUploadedFiles.Delete", ex.ToString)
		End Try
	End Sub
	Sub UpdateFromServer(ByVal Data As String)
		Try
			' Records are separated by Chr(27) and fields by Chr(9), in a fixed order: name, hash,
			' URL, dated, last accessed, size, user, visitor name, by-visitor flag, pinned, site
			' key. Empty records are skipped.
			Dim ItemsArray As List(Of String) = Data.Split(vbEsc).ToList
			Dim NextFile As clsUserUploadedFile
			Dim s() As String
			' The list is cleared before parsing, so a record with fewer than eleven fields throws
			' and is logged by the catch. The list then holds only the records parsed before it,
			' unsorted.
			List.Clear()
			For Each Item In ItemsArray
				If Item.Length > 0 Then
					s = Item.Split(Chr(9))
					NextFile = New clsUserUploadedFile
					NextFile.FileName = s(0)
					NextFile.HashedFileName = s(1)
					NextFile.URL = s(2)
					NextFile.Dated = DateFromString(s(3))
					NextFile.LastAccessed = DateFromString(s(4))
					NextFile.Size = IntFromString(s(5))
					NextFile.UploadedByUser = s(6)
					NextFile.UploadedByVisitorName = s(7)
					NextFile.UploadedByVisitor = BoolFromString(s(8))
					NextFile.Pinned = BoolFromString(s(9))
					NextFile.SiteKey = IntFromString(s(10))
					List.Add(NextFile)
				End If
			Next
			' Order comes from the default comparison of clsUserUploadedFile.
			List.Sort()
		Catch ex As Exception
			SystemError("colUserUploadedFiles.UpdateFromServer", "")
		End Try
	End Sub
	Public ReadOnly Property Count() As Integer
		Get
			Return List.Count
		End Get
	End Property
	Sub Clear()
		List.Clear()
	End Sub
	Sub Sort()
		List.Sort()
	End Sub
	''' <summary>
	''' Any error while removing is swallowed without logging, unlike Add and Delete.
	''' </summary>
	Sub Remove(ByVal ThisItem As clsUserUploadedFile)
		Try
			If List.Contains(ThisItem) Then
				List.Remove(ThisItem)
			End If
		Catch
		End Try
	End Sub
	Default Public ReadOnly Property DocumentFromFileName(ByVal FileName As String) As clsUserUploadedFile
		Get
			Try
				For Each item In List
					If item.FileName = FileName Then Return item
				Next
				Return Nothing
			Catch
				Return Nothing
			End Try
		End Get
	End Property
	Public ReadOnly Property DocumentFromHashedFileName(ByVal FileName As String) As clsUserUploadedFile
		Get
			Try
				' The flag is removed case-insensitively wherever it appears, so
				' "abc^.eml&ISOP=true" becomes "abc^.eml". The result is then compared exactly,
				' case included, with each HashedFileName.
				If FileName.IndexOf("&isop=true", StringComparison.OrdinalIgnoreCase) >= 0 Then
					FileName = Replace(FileName, "&isop=true", "", 1, -1, CompareMethod.Text)
				End If
				' Called from the CR responses view to attachments will have HashedFileName as md5^.eml because
				' &isop=true has been stripped from the URL param.
				For Each item In List
					If item.HashedFileName = FileName Then Return item
				Next
				Return Nothing
			Catch
				Return Nothing
			End Try
		End Get
	End Property
	Public ReadOnly Property DocumentFromURL(ByVal URL As String) As clsUserUploadedFile
		Get
			Try
				For Each item In List
					If item.URL = URL Then Return item
				Next
				Return Nothing
			Catch
				Return Nothing
			End Try
		End Get
	End Property
End Class
End Namespace
