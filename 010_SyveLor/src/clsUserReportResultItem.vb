' Holds one chart point: a date, group name or free text label, with either a whole or a
' fractional value. Label and LabelFullDate pick the text to show in a fixed order of priority.
Namespace SyveLor
Public Class clsUserReportResultItem
    Public Dated As Date
    Public Group As String = ""
    Public TextLabel As String = ""
    Public Value As Long
    Public ValueDouble As Double

    Public ReadOnly Property Label As String
        Get
            ' TextLabel wins over Group, and Group wins over Dated, so an item holding both a
            ' group name and a date shows only the group name.
            If TextLabel.Length > 0 Then
                Return TextLabel
            ElseIf Group.Length > 0 Then
                Return Group
            ElseIf Dated <> Nothing Then
                ' A Dated left at the Date default counts as unset, so an item with no text, group
                ' or date shows an empty string.
                Return Dated.ToString("ddd d/M")
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property LabelFullDate As String
        Get
            If TextLabel.Length > 0 Then
                Return TextLabel
            ElseIf Group.Length > 0 Then
                Return Group
            ElseIf Dated <> Nothing Then
                Return Dated.ToShortDateString & " - " & Dated.ToString("ddd")
            Else
                Return ""
            End If
        End Get
    End Property

End Class
End Namespace
