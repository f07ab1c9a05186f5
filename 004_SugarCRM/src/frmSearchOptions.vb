''' <summary>
''' Lets the user edit, per entity type, which fields are searched, which columns are shown with
''' their headings, an optional FetchXML query and a field to update. It works on LocalSettings, a
''' copy of the shared mappings in frmCRM2011.GetSettings. Choosing another list entry first saves
''' the text boxes into LocalSettings under CurrentlyEditing and then loads the new entry. OK or
''' Reset clears the shared mappings, writes LocalSettings back into them and sends the type list
''' through frmCRM2011.SettingsChange.
''' </summary>
Public Class frmSearchOptions
    Private LocalSettings As New Hashtable
    Private CurrentlyEditing As String = ""

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Hides the form without writing LocalSettings back, so the shared settings keep their
        ' earlier mappings.
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Stores the open entity's text boxes first, or its last edits would be missing when
        ' SaveSettings copies LocalSettings.
        SaveCurrentColumns()
        SaveSettings()
    End Sub

    Private Sub SaveCurrentColumns()
        ' A new mapping replaces the stored one for this key, so a box left blank clears that part
        ' of the mapping.
        Dim mapping As New SearchMapping
        If CurrentlyEditing <> "" Then
            mapping.EntityType = CurrentlyEditing
            ' Search fields and FetchXML exclude each other: when FetchXML is given, the search
            ' list stays empty. Splitting does no trimming, and blank text gives one empty entry.
            If txtFetchXML.Text = "" Then
                mapping.SearchFields.AddRange(txtSearch.Text.Split(","c))
            Else
                mapping.FetchXML = txtFetchXML.Text
            End If
            mapping.ColumnFields.AddRange(txtFields.Text.Split(","c))
            mapping.ColumnHeaders.AddRange(txtHeadings.Text.Split(","c))
            mapping.SaveToField = txtFieldToUpdate.Text
            LocalSettings(mapping.EntityType) = mapping
        End If
        ' Cleared so a later call with nothing selected cannot overwrite a stored mapping.
        CurrentlyEditing = ""
    End Sub
    Private Sub SaveSettings()
        ' The shared mappings are rebuilt from scratch, so anything deleted here is deleted there
        ' too. The order follows Hashtable enumeration, which is not guaranteed.
        frmCRM2011.GetSettings.ClearMappings()
        For Each key As String In LocalSettings.Keys
            frmCRM2011.GetSettings.AddMapping(DirectCast(LocalSettings.Item(key), SearchMapping))
        Next
        If frmCRM2011.GetSettings.GetSearchMappings.Count > 0 Then
            ' For example, with lead and account the message is "@SEARCHLISTTYPES:lead,account".
            ' With no mappings it is only the prefix.
            frmCRM2011.SettingsChange("@SEARCHLISTTYPES:" & Join(frmCRM2011.GetSettings.SearchTypeList.ToArray, ","))
        Else
            frmCRM2011.SettingsChange("@SEARCHLISTTYPES:")
        End If
        Me.Close()
    End Sub
    Public Sub FillData()
        ' Hashtable.Clone copies the table but not the mappings in it. This is harmless here
        ' because saving stores new SearchMapping objects and does not change the old ones.
        LocalSettings = DirectCast(frmCRM2011.GetSettings.GetSearchMappings.Clone, [Hashtable])

        If frmCRM2011.GetSettings.SearchTypeList.Count > 0 Then
            ListOptions.Items.Clear()

            For Each mapping As String In frmCRM2011.GetSettings.SearchTypeList
                ListOptions.Items.Add(mapping)
            Next

        Else
            ' With no saved types, four default mappings go into LocalSettings but not into the
            ' list box. Headers pair with column fields by position, so lead's five headers match
            ' its five fields.
            Dim mapping As New SearchMapping
            mapping.EntityType = "lead"
            mapping.SearchFields.AddRange("firstname,lastname,companyname,emailaddress1".Split(","c))
            mapping.ColumnHeaders.AddRange("Name,Company,Email,Country,City".Split(","c))
            mapping.ColumnFields.AddRange("lastname,companyname,emailaddress1,address1_country,address1_city".Split(","c))
            LocalSettings.Add(mapping.EntityType, mapping)

            mapping = New SearchMapping
            mapping.EntityType = "account"
            mapping.SearchFields.AddRange("name,emailaddress1".Split(","c))
            mapping.ColumnHeaders.AddRange("Name,Email,Country,City".Split(","c))
            mapping.ColumnFields.AddRange("name,emailaddress1,address1_country,address1_city".Split(","c))
            LocalSettings.Add(mapping.EntityType, mapping)

            mapping = New SearchMapping
            mapping.EntityType = "contact"
            mapping.SearchFields.AddRange("firstname,lastname,emailaddress1".Split(","c))
            mapping.ColumnHeaders.AddRange("Name,Email,Country,City".Split(","c))
            mapping.ColumnFields.AddRange("lastname,emailaddress1,address1_country,address1_city".Split(","c))
            LocalSettings.Add(mapping.EntityType, mapping)

            mapping = New SearchMapping
            mapping.EntityType = "incident"
            mapping.SearchFields.AddRange("ticketnumber,title".Split(","c))
            mapping.ColumnHeaders.AddRange("Ticket Number,Title".Split(","c))
            mapping.ColumnFields.AddRange("ticketnumber,title".Split(","c))
            LocalSettings.Add(mapping.EntityType, mapping)

        End If

    End Sub

    Private Sub frmSearchOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FillData()
    End Sub

    Private Sub ListOptions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListOptions.SelectedIndexChanged
        ' CurrentlyEditing still holds the previous entry here, so its edits are saved before the
        ' boxes are refilled.
        SaveCurrentColumns()

        If ListOptions.SelectedItem IsNot Nothing Then
            ' Keys are lowercase, so "Lead" in the list finds the "lead" mapping.
            If LocalSettings.ContainsKey(ListOptions.SelectedItem.ToString.ToLower) Then
                Dim mapping As SearchMapping = DirectCast(LocalSettings.Item(ListOptions.SelectedItem.ToString.ToLower), SearchMapping)
                txtFields.Text = Join(mapping.ColumnFields.ToArray, ",")
                txtHeadings.Text = Join(mapping.ColumnHeaders.ToArray, ",")
                txtSearch.Text = Join(mapping.SearchFields.ToArray, ",")
                txtFetchXML.Text = mapping.FetchXML
                ' Opens the FetchXML tab when a query exists. Otherwise it opens the columns tab
                ' only if there are search fields. An empty list joins to "", which gives length
                ' 0.
                If Len(mapping.FetchXML) > 0 Then
                    tabFetchXML.Select()
                ElseIf txtSearch.Text.Length > 0 Then
                    tabColumns.Select()
                End If
                txtFieldToUpdate.Text = mapping.SaveToField
            Else
                txtFields.Text = ""
                txtHeadings.Text = ""
                txtSearch.Text = ""
                txtFetchXML.Text = ""
                txtFieldToUpdate.Text = ""
            End If

            txtFields.Enabled = True
            txtHeadings.Enabled = True
            txtSearch.Enabled = True
            txtFetchXML.Enabled = True
            txtFieldToUpdate.Enabled = True
            CurrentlyEditing = ListOptions.SelectedItem.ToString.ToLower
        Else
            txtFields.Enabled = False
            txtHeadings.Enabled = False
            txtSearch.Enabled = False
            txtFetchXML.Enabled = False
            txtFieldToUpdate.Enabled = False
            txtFields.Text = ""
            txtHeadings.Text = ""
            txtSearch.Text = ""
            txtFetchXML.Text = ""
            txtFieldToUpdate.Text = ""
            CurrentlyEditing = ""
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        If txtNew.Text.Length > 0 Then
            ' Only the list gets the name. Its mapping is created when it is selected and then
            ' saved, and duplicate names are not checked.
            ListOptions.Items.Add(txtNew.Text)
            txtNew.Text = ""
        End If
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If ListOptions.SelectedItem IsNot Nothing Then
            Dim iszEnteryName As String = CStr(ListOptions.SelectedItem)
            ListOptions.Items.Remove(iszEnteryName)
            ' Removing the key after the list item keeps it gone even if the selection change
            ' saves that entity again.
            LocalSettings.Remove(iszEnteryName.ToLower)
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ListOptions.Items.Clear()
        LocalSettings.Clear()
        ' Clearing both and then saving sends empty mappings with the bare prefix, and closes the
        ' form.
        SaveSettings()
    End Sub
End Class
