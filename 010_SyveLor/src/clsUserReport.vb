' Holds one user report or chart definition, with the parameters and results of running it. The
' SiteKeys setter splits a comma list into SiteKeysList, which HasAccessToSitekey checks, and an
' empty string grants every key. ExecuteXML packs the Execute* fields into a request, and each
' returned result set sits in ResultsList, where the default property finds it by site. The chart
' column and chart type properties read CurrentResults, so they only resolve column names once
' CurrentResults holds data.
Imports Newtonsoft.Json

Namespace SyveLor
Public Class clsUserReport
	Public ID As Integer
	Public GroupName As String = ""
	Public Name As String = ""
	Public ChartType As Integer
	Public Report As Boolean
	Public ChartField As String = ""
	Public ChartLabel As String = ""
	Public ChartLabelIsDate As Boolean
	Public AllowFromToDate As Boolean
	Public Color As Integer
	Public InputFields As String = ""
	Public SiteKeysList As List(Of String)
	Public Key As String = ""
	Public HasAlertsSelector As Boolean
	Public HasForDate As Boolean
	Public RequestingData As Boolean
	Public ExecuteSiteKey As String = ""
	Public ExecuteFromDate As Date
	Public ExecuteToDate As Date
	Public ExecuteAlertNo As Integer
	Public ExecuteContains As String = ""
	Public CurrentResults As clsUserReportResultSet
	Public ResultsList As List(Of clsUserReportResultSet)
	''' <summary>
	''' Returns the first result set whose SiteKey matches exactly, or Nothing when none matches or
	''' the lookup throws.
	''' </summary>
	Default Public ReadOnly Property ResultsForSiteKey(SiteKey As String) As clsUserReportResultSet
		Get
			Try
				For Each item In ResultsList
					If item.SiteKey = SiteKey Then Return item
				Next
				Return Nothing
			Catch
				Return Nothing
			End Try
		End Get
	End Property
	Sub New()
		ResultsList = New List(Of clsUserReportResultSet)
		SiteKeysList = New List(Of String)
	End Sub
	''' <summary>
	''' Packs the five booleans into one string in a fixed order: Report, ChartLabelIsDate,
	''' AllowFromToDate, HasForDate, HasAlertsSelector. The setter reads the same positions with Mid
	''' and leaves all five unchanged for an empty string. On Error Resume Next lets a failure at
	''' one position carry on to the next.
	''' </summary>
	Property Flags() As String
		Get
			Return YorNFromBool(Report) & yornfrombool(ChartLabelIsDate) & YorNFromBool(AllowFromToDate) & YorNFromBool(HasForDate) & YorNFromBool(HasAlertsSelector)
		End Get
		Set(ByVal Value As String)
			On Error Resume Next
			If Value.Length > 0 Then
				Report = BoolFromString(Mid(Value, 1, 1))
				ChartLabelIsDate = BoolFromString(Mid(Value, 2, 1))
				AllowFromToDate = BoolFromString(Mid(Value, 3, 1))
				HasForDate = BoolFromString(Mid(Value, 4, 1))
				HasAlertsSelector = BoolFromString(Mid(Value, 5, 1))
			End If
		End Set
	End Property
	ReadOnly Property ExportFileName As String
		Get
			Return RemoveInvalidFileNameChars(Name)
		End Get
	End Property
	Private strSiteKeys As String = ""
	ReadOnly Property ChartTypeName As String
		Get
			Select Case ChartType
				Case ChartTypes.Line
					Return "Line"
				Case ChartTypes.Bar
					' A bar chart with more than 100 result lines is drawn as a line instead, so
					' 150 lines gives "Line" while exactly 100 still gives "Bar".
					If CurrentResults IsNot Nothing AndAlso CurrentResults.HasData AndAlso CurrentResults.LinesCount > 100 Then
						Return "Line"
					Else
						Return "Bar"
					End If
				Case ChartTypes.BarVertical
					Return "BarVertical"
				Case ChartTypes.Area
					Return "Area"
				Case ChartTypes.Points
					Return "Point"
				Case ChartTypes.Pie
					Return "Pie"
				Case Else
					Return "Line"
			End Select
		End Get
	End Property
	Property SiteKeys As String
		Get
			Return strSiteKeys
		End Get
		Set(value As String)
			Try
				strSiteKeys = value
				SiteKeysList = New List(Of String)
				' Empty pieces and repeats are dropped, so "a,,b,a" yields the list a, b, while
				' SiteKeys keeps the raw string.
				Dim TempList As List(Of String) = value.Split(",").ToList
				For Each item In TempList
					If item.Length > 0 And item <> "," AndAlso Not SiteKeysList.Contains(item) Then SiteKeysList.Add(item)
				Next
			Catch ex As Exception
				SystemError("clsUserReport.SiteKeys.Set", "")
			End Try
		End Set
	End Property
	ReadOnly Property HasAccessToSitekey(SiteKey As String) As Boolean
		Get
			If strSiteKeys.Length > 0 Then
				If SiteKeysList.Contains(SiteKey) Then Return True
				Return False
			Else
				' Empty string mean all keys
				Return True
			End If
		End Get
	End Property
	ReadOnly Property ExecuteXML() As String
		Get
			Try
				Dim x As New clsXML
				x.EmitSmall = True
				x.Append(ID, "ID")
				x.Append(ExecuteSiteKey, "SiteKey")
				x.Append(ExecuteFromDate, "FromDate")
				x.Append(ExecuteToDate, "ToDate")
				' AlertNo is emitted only for reports that offer an alert selector.
				If HasAlertsSelector Then x.Append(ExecuteAlertNo, "AlertNo")
				x.Append(ExecuteContains, "Contains")
				Return x.GetXML
			Catch
				Return ""
			End Try
		End Get
	End Property
	ReadOnly Property ChartFieldColumnNumber() As Integer
		Get
			' A numeric ChartField is taken as the column index as it stands. Otherwise it is
			' matched case-insensitively against the current column names to get a zero-based
			' index, so "count" against Date, Count gives 1. No match, no data or an empty field
			' all fall back to column 0.
			If ChartField.Length = 0 Then Return 0
			' Check for column number
			If IsNumeric(ChartField) Then Return IntFromString(ChartField)
			' Check for column name
			If CurrentResults IsNot Nothing AndAlso CurrentResults.HasData Then
				Dim i As Integer
				For Each n In CurrentResults.ColumnNames
					If n.ToLower = ChartField.ToLower Then Return i
					i += 1
				Next
				Return 0
			End If
			Return 0
		End Get
	End Property
	ReadOnly Property ChartFieldColumnName() As String
		Get
			If CurrentResults IsNot Nothing AndAlso CurrentResults.HasData Then
				' Indexes ColumnNames with whatever ChartFieldColumnNumber resolved, including its
				' fallback of 0.
				Return CurrentResults.ColumnNames(ChartFieldColumnNumber)
			End If
			Return ""
		End Get
	End Property
	ReadOnly Property ChartLabelColumnNumber() As Integer
		Get
			' Resolves ChartLabel the same way ChartFieldColumnNumber resolves ChartField.
			If ChartLabel.Length = 0 Then Return 0
			' Check for column number
			If IsNumeric(ChartLabel) Then Return IntFromString(ChartLabel)
			' Check for column name
			If CurrentResults IsNot Nothing AndAlso CurrentResults.HasData Then
				Dim i As Integer
				For Each n In CurrentResults.ColumnNames
					If n.ToLower = ChartLabel.ToLower Then Return i
					i += 1
				Next
				Return 0
			End If
			Return 0
		End Get
	End Property
	ReadOnly Property ChartLabelColumnName() As String
		Get
			If CurrentResults IsNot Nothing AndAlso CurrentResults.HasData Then
				Return CurrentResults.ColumnNames(ChartLabelColumnNumber)
			End If
			Return ""
		End Get
	End Property
End Class

End Namespace
