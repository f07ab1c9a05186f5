' Turns an IP address into a host name without blocking: Resolve only starts a DNS lookup, and
' DNSResults, run later as its callback, fills in the name and passes the request to its parent's
' Resolved.
Imports System.Net

Public Class clsRequest
    Public IP As String = ""
    Public ID As Integer
    Public MyParent As clsWhosOnNetLibrary
    Public DNSName As String = ""
    Public Resolved As Boolean
    Public DateAdded As Date

    Public Event Completed()

    Private CallBack As New System.AsyncCallback(AddressOf DNSResults)

    Public Sub New()
        DateAdded = Now()
    End Sub

    Public Function Resolve() As Boolean

        Try
            ' True means only that the lookup started; the name arrives later in DNSResults.
            Dns.BeginGetHostEntry(IP, CallBack, Nothing)
            Resolve = True
        Catch
            Resolve = False
        End Try

    End Function

    Public Sub DNSResults(ByVal ar As IAsyncResult)
        Try
            Dim Result As System.Net.IPHostEntry
            Result = Dns.EndGetHostEntry(ar)
            DNSName = Result.HostName.ToString
            Resolved = True
            If MyParent IsNot Nothing Then
                MyParent.Resolved(Me)
            End If
        Catch
            DNSName = ""
            Resolved = True
            If MyParent IsNot Nothing Then
                MyParent.Resolved(Me)
            End If
        End Try
    End Sub

    Public ReadOnly Property key As String
        Get
            key = ID.ToString
        End Get
    End Property
End Class
