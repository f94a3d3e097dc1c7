' The addresses the program writes when the directory gives no answer.
Public Class FallbackTests
    <Fact>
    Public Sub MappingFileGivesTheOrgsMailDomain()
        Assert.Equal("user9@org1.example", Run("/o=Org1/ou=Site/cn=Recipients/cn=User9", True))
        ' Org2 has no mapping in LDAPAddresses.xml, so without a host line the .unknown fallback
        ' applies.
        Assert.Equal("user9@Org2.unknown", Run("/o=Org2/ou=Site/cn=Recipients/cn=User9", True))
        ' The host line's domain org2.example holds Org2, so it serves as the mail domain.
        Assert.Equal("user9@org2.example", Run("/o=Org2/ou=Site/cn=Recipients/cn=User9" & vbCrLf & "pc1.org2.example", True))
    End Sub

    <Fact>
    Public Sub WithoutMappingFileTheHostsDomainServesWhenItHoldsTheOrg()
        Assert.Equal("user9@org1.example", Run("/o=Org1/ou=Site/cn=Recipients/cn=User9" & vbCrLf & "pc1.org1.example"))
        ' other.example does not hold Org1, so the .unknown fallback applies.
        Assert.Equal("user9@Org1.unknown", Run("/o=Org1/ou=Site/cn=Recipients/cn=User9" & vbCrLf & "pc1.other.example"))
    End Sub

    <Fact>
    Public Sub MailAddressStaysAsItIs()
        Assert.Equal("user9@org1.example", Run("user9@org1.example"))
    End Sub

    <Fact>
    Public Sub NoInputFileEndsAndLeavesNoFile()
        ' With Nothing, Run writes no input file, and the program must still exit within a minute
        ' without creating one.
        Assert.Null(Run(Nothing))
    End Sub
End Class
