' Holds the result of one address lookup: location, network, proxy and cache fields, plus
' read-only properties that build display strings from them. clsImportRecord parses one
' comma-separated line into positional fields. Organization and ISP are kept apart, and
' Organization is preferred whenever it is non-empty.
Option Explicit On
Imports System.Net

Public Class clsLookupResult

	Public IPAddress As String = ""
	Public GeoNameID As Integer
	Public StartIPNumber As Long
	Public EndIPNumber As Long
	Public IsProxy As Boolean
	Public IsSatellite As Boolean
	Public PostCode As String = ""
	Public Lattitude As Single
	Public Longitude As Single
	Public Radius As Integer
	Public ISP As String = ""
	Public CountryISO As String = ""
	Public CountryName As String = ""
	Public SubDivision1ISO As String = ""
	Public SubDivision1Name As String = ""
	Public SubDivision2ISO As String = ""
	Public SubDivision2Name As String = ""
	Public City As String = ""
	Public MetroCode As String = ""
	Public Cached As Boolean
	Public CachedDate As Date
	Public CachedNumber As Integer

	Private strOrganization As String = ""
	''' <summary>
	''' Set only by the Organization setter, so it stays False until Organization is assigned.
	''' </summary>
	Private blnIsISP As Boolean

	Public Property Organization As String
		Get
			Return strOrganization
		End Get
		Set(value As String)
			' Assigning an empty string clears the organization and marks the result as an ISP;
			' any non-empty value marks it as not an ISP.
			If value.Length > 0 Then
				strOrganization = value
				blnIsISP = False
			Else
				strOrganization = ""
				blnIsISP = True
			End If
		End Set
	End Property

	Public ReadOnly Property LocationDetail As String
		Get
			Try
				Dim strDetail As String = CountryName
				Dim strReg As String = RegionName
				If City.Length > 0 Then strDetail &= " - " & City
				If strReg.Length > 0 Then strDetail &= " (" & strReg & ")"
				' With CountryName "France", City "Paris", region "Ile-de-France", no organization
				' and ISP "X", this yields "France - Paris (Ile-de-France) - X".
				If strOrganization.Length > 0 Or ISP.Length > 0 Then strDetail = strDetail & " - " & IIf(strOrganization.Length > 0, strOrganization, ISP)
				Return strDetail
			Catch
				Return CountryName
			End Try
		End Get
	End Property

	Public ReadOnly Property LocationDetailWithCoords As String
		Get
			' Always has six pipe-separated slots, with empty slots kept in place, a comma between
			' latitude and longitude, and a trailing pipe.
			Return CountryName & "|" & City & "|" & RegionName & "|" & OrganizationOrISP & "|" & Lattitude.ToString & "," & Longitude.ToString & "|"
		End Get
	End Property

	Public ReadOnly Property OrganizationOrISP As String
		Get
			Try
				Return IIf(strOrganization.Length > 0, strOrganization, ISP)
			Catch
				Return ""
			End Try
		End Get
	End Property

	Public ReadOnly Property IsISP As Boolean
		Get
			Return blnIsISP
		End Get
	End Property

	Public ReadOnly Property RegionName As String
		Get
			Try
				Dim strReg As String = ""
				' A subdivision that equals the city is dropped, and the second is also dropped if
				' it repeats the first. For example, "Bavaria" and "Upper Bavaria" with city
				' "Munich" give "Bavaria, Upper Bavaria".
				If SubDivision1Name.Length > 0 AndAlso SubDivision1Name <> City Then strReg = SubDivision1Name
				If SubDivision2Name.Length > 0 AndAlso (SubDivision2Name <> City And SubDivision2Name <> SubDivision1Name) Then
					If strReg.Length > 0 Then
						strReg &= ", " & SubDivision2Name
					Else
						strReg = SubDivision2Name
					End If
				End If
				Return strReg
			Catch
				Return ""
			End Try
		End Get
	End Property

	Public ReadOnly Property RegionISO As String
		Get
			Try
				Dim strReg As String = ""
				If SubDivision1ISO.Length > 0 AndAlso SubDivision1Name <> City Then strReg = SubDivision1ISO
				' Unlike RegionName, this returns one code, and the second subdivision's code
				' replaces the first. Both conditions compare names, not codes.
				If SubDivision2ISO.Length > 0 AndAlso (SubDivision2Name <> City And SubDivision2Name <> SubDivision1Name) Then strReg = SubDivision2ISO
				Return strReg
			Catch
				Return ""
			End Try
		End Get
	End Property

End Class

Public Class clsImportRecord

	Public CIDR As String
	Public LocationID As Integer
	Public RegisteredLocationID As Integer
	Public RepresentedLocationID As Integer
	Public IsProxy As Boolean
	Public IsSatellite As Boolean
	Public PostCode As String = ""
	Public Lattitude As String = ""
	Public Longitude As String = ""
	Public Radius As Integer
	Public Organization As String = ""
	Public ISP As String = ""

	Public Sub New(ByVal Data As String)
		' If the line has too few columns, the failing assignments are skipped and those fields
		' keep their defaults.
		On Error Resume Next
		Dim strParts() As String = Data.Split(",")
		CIDR = strParts(0)
		LocationID = Val(strParts(1))
		RegisteredLocationID = Val(strParts(2))
		RepresentedLocationID = Val(strParts(3))
		' Only the exact text "1" counts as true.
		IsProxy = IIf(strParts(4) = "1", True, False)
		IsSatellite = IIf(strParts(5) = "1", True, False)
		PostCode = strParts(6)
		Lattitude = strParts(7)
		Longitude = strParts(8)
		Radius = Val(strParts(9))
		' Val gives 0 for an empty or non-numeric column, so the registered location is used
		' instead.
		If LocationID = 0 Then LocationID = RegisteredLocationID
	End Sub

End Class
