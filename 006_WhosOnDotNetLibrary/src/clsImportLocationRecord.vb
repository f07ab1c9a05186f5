Option Explicit On

''' <summary>
''' Represents one line of data from the Location file
''' </summary>
Public Class clsImportLocationRecord

	''' <summary>
	''' Fields are filled by the caller, and strings start empty so unfilled columns read as blank.
	''' </summary>
	Public LocationID As Long
	Public CountryISO As String = ""
	Public CountryName As String = ""
	Public SubDivision1ISO As String = ""
	Public SubDivision1Name As String = ""
	Public SubDivision2ISO As String = ""
	Public SubDivision2Name As String = ""
	Public City As String = ""
	Public MetroCode As String = ""
	Public Sub New()
	End Sub

End Class
