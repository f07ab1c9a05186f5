''' <summary>
''' Lets the user edit per-entity search mappings on a working copy and commits them to frmCRM2011's
''' settings only when OK is pressed. On load, the settings' mapping table is cloned into
''' LocalSettings and the list box is filled from SearchTypeList. Selecting an entry shows its
''' stored mapping or a built-in default, and Store Fields writes the edited boxes back into the
''' copy under the lowercased entry name. OK clears the shared mappings, re-adds every stored copy
''' and reports the type list through SettingsChange, while Cancel only hides the form.
''' </summary>
Public Class frmSearchOptions

  ''' <summary>
  ''' Working copy of the mappings, keyed by lowercased entity name with SearchMapping values.
  ''' </summary>
  Dim LocalSettings As New Hashtable

  Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
    Me.Hide()
  End Sub

  Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
    ' Clearing first means entries removed on this form also disappear from the shared settings.
    frmCRM2011.GetSettings.GetSearchMappings().Clear()
    For Each myKey As String In LocalSettings.Keys
      frmCRM2011.GetSettings.AddMapping(LocalSettings(myKey))
    Next
    ' The list is sent comma-joined, so types lead and account give
    ' "@SEARCHLISTTYPES:lead,account".
    If frmCRM2011.GetSettings.GetSearchMappings().Count > 0 Then
      frmCRM2011.SettingsChange("@SEARCHLISTTYPES:" & Join(frmCRM2011.GetSettings.SearchTypeList.ToArray, ","))
    End If
    Me.Hide()
  End Sub

  Private Sub frmSearchOptions_Load(sender As Object, e As EventArgs) Handles Me.Load
    ' Edits land in this copy, so the shared mappings change only when OK rebuilds them.
    LocalSettings = frmCRM2011.GetSettings.GetSearchMappings().Clone()
    ' With an empty settings list, the list box keeps the items it already has.
    If frmCRM2011.GetSettings.SearchTypeList.Count > 0 Then
      ListOptions.Items.Clear()
      For Each mySearchType As String In frmCRM2011.GetSettings.SearchTypeList
        ListOptions.Items.Add(mySearchType)
      Next
    End If
  End Sub

  Private Sub ListOptions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListOptions.SelectedIndexChanged
    If Not ListOptions.SelectedItem Is Nothing Then
      ' Lookup lowercases the item, matching how Store Fields keys it, so "Lead" and "lead" share
      ' one mapping.
      If LocalSettings.ContainsKey(ListOptions.SelectedItem.ToString().ToLower()) Then
        Dim k As SearchMapping = LocalSettings(ListOptions.SelectedItem.ToString().ToLower())
        txtFields.Text = Join(k.ColumnFields.ToArray(), ",")
        txtHeadings.Text = Join(k.ColumnHeaders.ToArray(), ",")
        txtSearch.Text = Join(k.SearchFields.ToArray(), ",")
        txtFetchXML.Text = k.FetchXML
        If Len(k.FetchXML) > 0 Then
          tabFetchXML.Select()
        End If
        txtFieldToUpdate.Text = k.SaveToField
        txtFields.Enabled = True
        txtHeadings.Enabled = True
        txtSearch.Enabled = True
        txtFetchXML.Enabled = True
        txtFieldToUpdate.Enabled = True
        btnStoreFields.Enabled = True
        Exit Sub
      End If
      ' With no stored mapping, defaults are filled for four known types; any other name keeps
      ' whatever the field, heading and search boxes last showed.
      txtFetchXML.Text = ""
      txtFieldToUpdate.Text = ""
      Select Case ListOptions.SelectedItem.ToString().ToLower()
        Case "lead"
          txtSearch.Text = "firstname,lastname,companyname,emailaddress1"
          txtHeadings.Text = "Name,Company,Email,Country,City"
          txtFields.Text = "lastname,companyname,emailaddress1,address1_country,address1_city"
        Case "account"
          txtSearch.Text = "name,emailaddress1"
          txtHeadings.Text = "Name,Email,Country,City"
          txtFields.Text = "name,emailaddress1,address1_country,address1_city"
        Case "contact"
          txtSearch.Text = "firstname,lastname,emailaddress1"
          txtHeadings.Text = "Name,Email,Country,City"
          txtFields.Text = "lastname,emailaddress1,address1_country,address1_city"
        Case "incident"
          txtSearch.Text = "ticketnumber,title"
          txtHeadings.Text = "Ticket Number,Title"
          ' Incidents get no default column fields.
          txtFields.Text = ""
      End Select
      txtFields.Enabled = True
      txtHeadings.Enabled = True
      txtSearch.Enabled = True
      txtFetchXML.Enabled = True
      txtFieldToUpdate.Enabled = True
      btnStoreFields.Enabled = True
    Else
      ' With nothing selected, editing is disabled and three boxes are cleared, while FetchXML and
      ' target field keep their text.
      txtFields.Enabled = False
      txtHeadings.Enabled = False
      txtSearch.Enabled = False
      txtFetchXML.Enabled = False
      txtFieldToUpdate.Enabled = False
      btnStoreFields.Enabled = False
      txtFields.Text = ""
      txtHeadings.Text = ""
      txtSearch.Text = ""
    End If
  End Sub

  Private Sub btnStoreFields_Click(sender As Object, e As EventArgs) Handles btnStoreFields.Click
    Dim NewItem As New SearchMapping
    If Not ListOptions.SelectedItem Is Nothing Then
      NewItem.EntityType = ListOptions.SelectedItem.ToString().ToLower()
      ' FetchXML takes the place of search fields, leaving SearchFields empty. Splitting a blank
      ' box yields one empty string, not an empty list.
      If txtFetchXML.Text = "" Then
        NewItem.SearchFields.AddRange(txtSearch.Text.Split(","c))
      Else
        NewItem.FetchXML = txtFetchXML.Text
      End If
      NewItem.ColumnFields.AddRange(txtFields.Text.Split(","c))
      NewItem.ColumnHeaders.AddRange(txtHeadings.Text.Split(","c))
      NewItem.SaveToField = txtFieldToUpdate.Text
      ' Assigning by key replaces any earlier mapping for the same entity.
      LocalSettings(NewItem.EntityType) = NewItem
    End If
  End Sub

  Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
    If Me.txtNew.Text.Length > 0 Then
      ' New names have no mapping until Store Fields is pressed, and duplicates are not checked.
      ListOptions.Items.Add(Me.txtNew.Text)
      Me.txtNew.Text = ""
    End If
  End Sub

  Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
    If Not ListOptions.SelectedItem Is Nothing Then
      Dim myItem As String = ListOptions.SelectedItem
      ListOptions.Items.Remove(myItem)
      ' The key is the lowercased item text, matching how Store Fields stored it.
      LocalSettings.Remove(myItem.ToLower())
    End If
  End Sub

  Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnReset.Click
    ' Only the list is emptied; LocalSettings keeps its entries, and OK still commits them.
    ListOptions.Items.Clear()
  End Sub
End Class
