Option Explicit On

''' <summary>
''' Represents one line of data from the Organizations file
''' </summary>
Public Class clsImportOrganizationRecord

	Public CIDR As String
	Public Organization As String = ""
	Public ISP As String = ""
	''' <summary>
	''' CIDR and the autonomous fields have no default and stay Nothing until set.
	''' </summary>
	Public AutonomousID As String
	Public AutonomousName As String
	Public Sub New()
	End Sub

End Class
