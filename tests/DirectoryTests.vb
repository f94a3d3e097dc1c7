' Lookups in the stand-in directory of stubs/directory, which must be running on 127.0.0.1:3890.
Public Class DirectoryTests
    <Fact>
    Public Sub HostLinesDomainGivesTheUsersMail()
        ' The host line's domain, localhost:3890, names the directory queried for User1, whose
        ' mail comes back from the directory.
        Assert.Equal("user1@corp.example", Run("/o=Org1/ou=Site/cn=Recipients/cn=User1" & vbCrLf & "pc1.localhost:3890"))
    End Sub

    <Fact>
    Public Sub OrgGivesTheUsersMailWithoutHostLine()
        Assert.Equal("second.user@corp.example", Run("/o=localhost:3890/ou=Site/cn=Recipients/cn=user2"))
    End Sub

    <Fact>
    Public Sub DirectoryMailWithoutAtRemovesTheFile()
        ' The directory's mail for User3 holds no @, so the program deletes the input file and Run
        ' returns Nothing.
        Assert.Null(Run("/o=localhost:3890/ou=Site/cn=Recipients/cn=User3"))
    End Sub

    <Fact>
    Public Sub UserTheDirectoryLacksGetsTheFallback()
        Assert.Equal("nobody@Org1.unknown", Run("/o=Org1/ou=Site/cn=Recipients/cn=Nobody" & vbCrLf & "pc1.localhost:3890"))
    End Sub
End Class
