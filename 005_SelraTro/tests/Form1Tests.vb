Imports System.Reflection
Imports WhosOnDotNetLibrary

''' <summary>
''' Form1 under Xvfb, driven through its own buttons as the program runs it. The folders come from
''' My.Settings, where the folder dialogs leave them. Dialogs are Mono's own forms: a timer answers
''' each folder dialog and reads and closes each message box.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly DataPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Private ReadOnly OutPath As String = Path.Combine(Path.GetTempPath(), "SelraTro-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Messages As New List(Of String)
    Private WithEvents DialogTimer As New Timer With {.Interval = 200}
    Private Form As SelraTro.Form1
    Private ChosenFolder As String = ""

    Public Sub New()
        Directory.CreateDirectory(OutPath)
    End Sub

    Private Function OpenForm(CSVPath As String, OutputPath As String) As SelraTro.Form1
        Global.SelraTro.My.MySettings.Default.CSVPath = CSVPath
        Global.SelraTro.My.MySettings.Default.OutputPath = OutputPath
        Form = New SelraTro.Form1
        Form.Show()
        Application.DoEvents()
        DialogTimer.Start()
        Return Form
    End Function

    Private Sub DialogTimer_Tick(sender As Object, e As EventArgs) Handles DialogTimer.Tick
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToArray
            If Dialog Is Form Then Continue For
            ' Mono's message box keeps its text in this field
            Dim MessageText = Dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If MessageText IsNot Nothing Then
                Messages.Add(MessageText.GetValue(Dialog))
                Dialog.Close()
            Else
                ' A folder dialog: the user picks ChosenFolder and presses OK
                Dim Folder = CType(GetType(SelraTro.Form1).GetField("Folder", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), FolderBrowserDialog)
                Folder.SelectedPath = ChosenFolder
                CType(Dialog.AcceptButton, Button).PerformClick()
            End If
        Next
    End Sub

    <Fact>
    Public Sub ChosenFoldersAreKeptInTheSettings()
        Dim frm = OpenForm("", "")
        ChosenFolder = DataPath
        frm.btnMaxMindFolder.PerformClick()
        ChosenFolder = OutPath
        frm.btnSaveTo.PerformClick()

        ' The CSV folder gets its trailing backslash, the save-to folder none
        Assert.Equal(DataPath & "\", Global.SelraTro.My.MySettings.Default.CSVPath)
        Assert.Equal(OutPath, Global.SelraTro.My.MySettings.Default.OutputPath)
        Assert.Equal(DataPath & "\", frm.txtBlocks.Text)
        Assert.Equal(OutPath, frm.txtSaveTo.Text)
    End Sub

    <Fact>
    Public Sub ImportBuildsTheDatabase()
        Dim frm = OpenForm(DataPath, OutPath)
        frm.btnGo.PerformClick()

        Assert.Equal("Import Complete", frm.lblProgress.Text)
        Assert.True(File.Exists(Path.Combine(OutPath, "MetaGeoIP.db3")))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub TestTabLooksUpAnAddressInTheImportedDatabase()
        Dim frm = OpenForm(DataPath, OutPath)
        frm.txtRegisteredTo.Text = "Example Ltd"
        ' The unchecked "Standard Level" box gives the Full edition
        frm.chkStandard.Checked = False
        frm.btnGo.PerformClick()

        frm.TabControl1.SelectedTab = frm.TabPage2
        frm.txtTest.Text = "198.51.100.7"
        frm.btnTest.PerformClick()
        Assert.Equal("United States - New York - Acme Widgets, Inc.", frm.lblResult.Text)
        ' An address whose organization only restates its ISP is marked (ISP)
        frm.txtTest.Text = "192.0.2.33"
        frm.btnTest.PerformClick()
        Assert.Equal("United Kingdom - London (England) - Example Broadband (ISP)", frm.lblResult.Text)
        ' An address above a block but in none is not found, and adds no row
        frm.txtTest.Text = "198.51.101.1"
        frm.btnTest.PerformClick()
        Assert.Equal(3, frm.ListResults.Items.Count)

        Assert.StartsWith("Database Registered To Example Ltd (Full) Created On 20", frm.ListResults.Items(0).ToString)
        Assert.Equal("198.51.100.7 United States - New York - Acme Widgets, Inc.", frm.ListResults.Items(1))
    End Sub

    <Fact>
    Public Sub LanguageOptionBuildsADatabaseForEachLocationsFile()
        Dim frm = OpenForm(DataPath, OutPath)
        frm.chkLang.Checked = True
        frm.btnGo.PerformClick()

        Assert.True(File.Exists(Path.Combine(OutPath, "MetaGeoIP.db3")))
        ' Only the German locations file is there; the languages without one are not built
        Assert.True(File.Exists(Path.Combine(OutPath, "MetaGeoIP_de.db3")))
        Assert.False(File.Exists(Path.Combine(OutPath, "MetaGeoIP_fr.db3")))
        Assert.StartsWith("Import Failed: ", frm.lblProgress.Text)

        Dim GeoIP As New clsWhosOnGeoIP
        GeoIP.Init("QUAROVIO_GEOIP2018")
        GeoIP.DatabasePath = OutPath
        GeoIP.DatabaseFileName = "MetaGeoIP_de.db3"
        Assert.True(GeoIP.LookupIP("192.0.2.33"))
        Assert.Equal("Vereinigtes Königreich", GeoIP.LastResult.CountryName)
        GeoIP.CloseDatabase()
    End Sub

    <Fact>
    Public Sub MissingCsvFileIsReportedAndNothingIsImported()
        Dim CSVPath = Path.Combine(OutPath, "csv")
        Directory.CreateDirectory(CSVPath)
        File.Copy(Path.Combine(DataPath, "GeoLite2-City-Blocks-IPv4.csv"), Path.Combine(CSVPath, "GeoLite2-City-Blocks-IPv4.csv"))
        File.Copy(Path.Combine(DataPath, "GeoLite2-City-Locations-en.csv"), Path.Combine(CSVPath, "GeoLite2-City-Locations-en.csv"))

        Dim frm = OpenForm(CSVPath, OutPath)
        frm.btnGo.PerformClick()

        Assert.Equal({"GeoIP2-ISP-Blocks-IPv4.csv does not exist in " & CSVPath & "\"}, Messages)
        Assert.False(File.Exists(Path.Combine(OutPath, "MetaGeoIP.db3")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DialogTimer.Dispose()
        If Form IsNot Nothing Then Form.Dispose()
        Global.SelraTro.My.MySettings.Default.CSVPath = ""
        Global.SelraTro.My.MySettings.Default.OutputPath = ""
        Try
            Directory.Delete(OutPath, True)
        Catch
        End Try
    End Sub

End Class
