Imports SyveLor

''' <summary>
''' clsServer as the program joins it: connected through clsSocket to a server end on this
''' machine, handling what that server sends.
''' </summary>
Public Class ServerTests

    <Fact>
    Public Sub SiteListFromTheServerBuildsSitesAndAsksForEachSitesDetails()
        Using Fake As New LoopbackChatServer
            Dim Server As New clsServer
            Try
                Assert.True(Server.Connect(Fake.Address, "auth1", "ann", "secret", "Ann Lee"), Server.LastErrorText)
                Assert.StartsWith("@LOGIN:auth1" & vbLf & "kind=operator" & vbLf & "user=ann" & vbLf & "password=secret", Fake.Receive())
                Fake.Send("@LOGINOK" & vbLf & "connection=12" & vbLf & "build=400")
                Fake.Send("@SITES:3;7;")

                ' The list holds the keys only: each site's details are asked for next.
                Fake.ReceiveUntil(Function(Sent) Sent.Contains("@GETSD:3") AndAlso Sent.Contains("@GETSD:7"))
                Dim Keys As New List(Of String)
                For Each Site As clsSite In Server.Sites
                    Keys.Add(Site.SiteKey)
                Next
                Assert.Equal({"3", "7"}, Keys.OrderBy(Function(k) k))
                Assert.Equal(12, Server.MyConnectedUser.MyConnection)
            Finally
                Server.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RightsFlagsDecideWhatTheClientAsksFor()
        Using Fake As New LoopbackChatServer
            Dim Server As New clsServer
            Try
                Assert.True(Server.Connect(Fake.Address, "auth1", "ann", "secret", "Ann Lee"), Server.LastErrorText)
                Fake.Receive()
                Fake.Send("@LOGINOK" & vbLf & "connection=12" & vbLf & "capabilities=Version18,Version19")
                ' Y at CanChat (2nd) and CanViewReports (10th); SuperAdmin (1st) and the rest N.
                Fake.Send("@RIGHTS:NYNNNNNNNYNN")

                Fake.ReceiveUntil(Function(Sent) Sent.Contains("@GETREPORTS"))
                With Server.MyConnectedUser.Rights
                    Assert.True(.CanChat AndAlso .CanViewReports)
                    Assert.False(.SuperAdmin OrElse .CanSaveSettings OrElse .Invisible)
                    Assert.Equal("NYNNNNNNNYNN", .Flags)
                End With
            Finally
                Server.Disconnect()
            End Try
        End Using
    End Sub

End Class
