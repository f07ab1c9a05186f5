' Imports the CSV block, location and ISP files into one or more database files through
' clsWhosOnGeoIP, then lets the user look up test addresses against the result. On load, the
' source and output folders are restored from My.Settings, and the folder buttons change them and
' save them back. The Go button checks that all three source files exist, then calls DoImport once
' per language. Each DoImport run builds its own GEOIP object and clears it in Finally. DoTest
' creates and opens an instance only when GEOIP is Nothing and keeps it for later lookups.
' ImportProgress events drive the progress bar.
Imports WhosOnDotNetLibrary

Public Class Form1
    ''' <summary>
    ''' One dialog serves both folder pickers, so each picker sets its own description and start
    ''' folder before showing it.
    ''' </summary>
    Private Folder As New FolderBrowserDialog
    Private Result As DialogResult
    Private CSVPath As String = ""
    ''' <summary>
    ''' These names are appended directly to CSVPath, which is why CSVPath must end in a backslash.
    ''' </summary>
    Private BlocksName As String = "GeoLite2-City-Blocks-IPv4.csv"
    Private LocationsName As String = "GeoLite2-City-Locations-en.csv"
    Private ISPName As String = "GeoIP2-ISP-Blocks-IPv4.csv"
    Private BlocksPath As String = ""
    Private LocationsPath As String = ""
    Private ISPsPath As String = ""
    Private SaveToPath As String = ""
    ''' <summary>
    ''' WithEvents lets GEOIP_ImportProgress receive progress from whichever instance is currently
    ''' assigned here.
    ''' </summary>
    Private WithEvents GEOIP As clsWhosOnGeoIP
    Private WhosOnInfo As New clsWhosOnNetLibrary

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If a setting cannot be read, execution carries on with the next line and leaves the
        ' default empty string in place.
        On Error Resume Next
        CSVPath = My.Settings.CSVPath
        SaveToPath = My.Settings.OutputPath
        ProgressBar1.Maximum = 100
        ' With no saved output folder, the library's local GeoIP path becomes the default.
        If SaveToPath.Length = 0 Then
            SaveToPath = WhosOnInfo.WhosOnLocalSettings.GeoIPPath
        End If
        txtBlocks.Text = CSVPath
        txtSaveTo.Text = SaveToPath
    End Sub

    Private Sub btnMaxMindFolder_Click(sender As Object, e As EventArgs) Handles btnMaxMindFolder.Click
        SelectMaxMindPath()
    End Sub

    Private Sub btnSaveTo_Click(sender As Object, e As EventArgs) Handles btnSaveTo.Click
        SelectSaveToFolder()
    End Sub

    Private Sub SelectMaxMindPath()
        Folder.Description = "Select MaxMind CSV Files Folder"
        Folder.SelectedPath = CSVPath
        Result = Folder.ShowDialog
        If Result = Windows.Forms.DialogResult.OK Then
            CSVPath = Folder.SelectedPath
            ' A trailing backslash is added so names can be joined directly; for example, C:\Data
            ' becomes C:\Data\ and the blocks file becomes C:\Data\GeoLite2-City-Blocks-IPv4.csv.
            If Not CSVPath.EndsWith("\") Then
                CSVPath = CSVPath & "\"
            End If
            txtBlocks.Text = CSVPath
            My.Settings.CSVPath = CSVPath
        End If
    End Sub

    Private Sub SelectSaveToFolder()
        Folder.Description = "Select Save To Folder"
        Folder.SelectedPath = SaveToPath
        Result = Folder.ShowDialog
        If Result = DialogResult.OK Then
            SaveToPath = Folder.SelectedPath
            txtSaveTo.Text = SaveToPath
            My.Settings.OutputPath = SaveToPath
        End If
    End Sub

    Private Sub btnGo_Click(sender As Object, e As EventArgs) Handles btnGo.Click
        StartImport()
    End Sub

    Private Sub StartImport()
        Try
            Dim RequiredFiles As String = ""

            If CSVPath.Length = 0 Then
                MsgBox("Please select MaxMind Files Location", MsgBoxStyle.Information)
                Exit Sub
            End If

            ' The path restored at load is used exactly as stored, so the trailing backslash is
            ' checked again here.
            If Mid(CSVPath, CSVPath.Length, 1) <> "\" Then
                CSVPath = CSVPath & "\"
            End If

            BlocksPath = CSVPath & BlocksName
            LocationsPath = CSVPath & LocationsName
            ISPsPath = CSVPath & ISPName

            ' Every missing file is collected, one per line, so a single message lists all of them
            ' instead of stopping at the first.
            If My.Computer.FileSystem.FileExists(CSVPath & BlocksName) = False Then
                RequiredFiles = BlocksName & " does not exist in " & CSVPath
            End If
            If My.Computer.FileSystem.FileExists(CSVPath & LocationsName) = False Then
                If RequiredFiles.Length > 0 Then RequiredFiles &= vbCrLf
                RequiredFiles &= LocationsName & " does not exist in " & CSVPath
            End If
            If My.Computer.FileSystem.FileExists(CSVPath & ISPName) = False Then
                If RequiredFiles.Length > 0 Then RequiredFiles &= vbCrLf
                RequiredFiles &= ISPName & " does not exist in " & CSVPath
            End If
            If RequiredFiles.Length > 0 Then
                MsgBox(RequiredFiles, MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If SaveToPath.Length = 0 Then
                MsgBox("Please select the folder to save the database in.", MsgBoxStyle.Information)
                Exit Sub
            End If

            ' When checked, this runs eight imports in turn: MetaGeoIP.db3 first, then one file
            ' per code, such as MetaGeoIP_pt-BR.db3. A failure in one run is reported inside
            ' DoImport and the next language still runs.
            If chkLang.Checked = True Then
                DoImport("")
                DoImport("de")
                DoImport("fr")
                DoImport("es")
                DoImport("ja")
                DoImport("pt-BR")
                DoImport("ru")
                DoImport("zh-CN")
            Else
                DoImport()
            End If

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub DoImport(Optional Language As String = "")
        Try
            lblProgress.Visible = True
            ProgressBar1.Visible = True
            ' The maximum was set to 100 at load, so progress values must stay between 0 and 100.
            ProgressBar1.Value = 1
            btnGo.Enabled = False
            ' Lets the label and bar repaint before the import ties up the UI thread.
            Application.DoEvents()

            ' A fresh object per run keeps the language and file name of the previous run from
            ' carrying over.
            GEOIP = New clsWhosOnGeoIP
            GEOIP.Init("QUAROVIO_GEOIP2018")
            GEOIP.DatabasePath = SaveToPath
            GEOIP.DatabaseRegisteredTo = txtRegisteredTo.Text
            ' The checked box, captioned Standard Level, gives the "Standard" edition and the
            ' unchecked box gives "Full".
            If chkStandard.Checked = True Then
                GEOIP.DatabaseEdition = "Standard"
            Else
                GEOIP.DatabaseEdition = "Full"
            End If

            GEOIP.ImportPath = CSVPath
            If Language.Length > 0 Then
                GEOIP.ImportLocationsLanguage = Language
                GEOIP.DatabaseFileName = "MetaGeoIP_" & Language & ".db3"
            Else
                GEOIP.ImportLocationsLanguage = ""
                GEOIP.DatabaseFileName = "MetaGeoIP.db3"
            End If

            ' The total is read only after ImportPath is set, just before Import runs.
            lblProgress.Text = "Importing " & GEOIP.ImportTotalRecords.ToString & " Records" & IIf(Language.Length > 0, " Locations Language " & Language, "")
            If GEOIP.Import Then
                lblProgress.Text = "Import Complete"
            Else
                lblProgress.Text = "Import Failed: " & GEOIP.LastError
            End If
        Catch
            MsgBox("Could not import: " & Err.Description, MsgBoxStyle.Exclamation)
        Finally
            ' This runs after success or failure, closing the database and re-enabling Go. The
            ' label stays visible so the final status remains on screen.
            If GEOIP IsNot Nothing Then GEOIP.CloseDatabase()
            GEOIP = Nothing
            ProgressBar1.Visible = False
            btnGo.Enabled = True
        End Try
    End Sub

    Private Sub GEOIP_ImportProgress(PercentageDone As Integer) Handles GEOIP.ImportProgress
        ProgressBar1.Value = PercentageDone
        ' Lets the bar redraw while the import runs on the same thread.
        Application.DoEvents()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        On Error Resume Next
        GEOIP = Nothing
        WhosOnInfo = Nothing
        Close()
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        DoTest()
    End Sub

    Private Sub DoTest()
        Try
            ' The opened instance is kept, so a later change of SaveToPath is only picked up after
            ' an import has cleared GEOIP.
            If GEOIP Is Nothing Then
                GEOIP = New clsWhosOnGeoIP
                GEOIP.Init("QUAROVIO_GEOIP2018")
                GEOIP.DatabasePath = SaveToPath
                ' Opening reads the name and edition stored in the database, which the line below shows
                GEOIP.OpenDatabase()
                AddList("Database Registered To " & GEOIP.DatabaseRegisteredTo & " (" & GEOIP.DatabaseEdition & ") Created On " & GEOIP.DatabaseCreatedDate)
            End If
            If GEOIP.LookupIP(txtTest.Text) Then
                lblResult.Text = GEOIP.LastResult.LocationDetail & IIf(GEOIP.LastResult.IsISP, " (ISP)", "")
                Dim Msg As String = GEOIP.LastResult.IPAddress & " " & lblResult.Text
                AddList(Msg)
            Else
                lblResult.Text = GEOIP.LastError
                ' An empty error text is shown in the label but not added to the list.
                If lblResult.Text.Length > 0 Then AddList(lblResult.Text)
            End If
        Catch
            AddList(Err.Description)
        End Try
    End Sub

    Private Sub AddList(Msg As String)
        On Error Resume Next
        ListResults.Items.Add(Msg)
        ' Selecting the last item scrolls the newest entry into view.
        ListResults.SelectedIndex = ListResults.Items.Count - 1
    End Sub
End Class
