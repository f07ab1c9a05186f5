'****************************************************************
'* Stand-in for Chilkat.Csv (outside component, not served here).
'* Only the members 006_WhosOnDotNetLibrary calls: load a CSV file
'* (quoted fields included) and read its cells by row and column.
'****************************************************************
Imports Microsoft.VisualBasic.FileIO

Public Class Csv

    Private lstRows As New List(Of String())

    Public Function LoadFile2(Path As String, Charset As String) As Boolean
        Try
            lstRows.Clear()
            Using prs As New TextFieldParser(Path, System.Text.Encoding.GetEncoding(Charset))
                prs.TextFieldType = FieldType.Delimited
                prs.SetDelimiters(",")
                prs.HasFieldsEnclosedInQuotes = True
                prs.TrimWhiteSpace = False
                While Not prs.EndOfData
                    lstRows.Add(prs.ReadFields())
                End While
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Public ReadOnly Property NumRows As Integer
        Get
            Return lstRows.Count
        End Get
    End Property

    ' An empty string for a cell past the end of the data
    Public Function GetCell(Row As Integer, Col As Integer) As String
        If Row < 0 OrElse Row >= lstRows.Count Then Return ""
        If Col < 0 OrElse Col >= lstRows(Row).Length Then Return ""
        Return lstRows(Row)(Col)
    End Function

End Class
