' Reads a directory name from a temp file, turns it into a mail address and writes the address
' back to the same file. Main parses the file's first line for its last "/o=" and "/cn=" values
' and takes a domain from the text after the first line break. It then asks LDAP directories in
' turn, using findEmail's recursive search by account name. If no address with "@" is found, it
' builds one from a local XML mapping or from the domain and org. GetForest writes directory trees
' to per-organisation temp files and does not use the shared file.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.DirectoryServices
Imports System.Environment
Imports System.Threading
Imports System.Windows.Forms

Module LDAPAddress

    Sub Main()

        ' Character positions used while cutting the /o= and /cn= values out of userInfo.
        Dim iPos As Short
        Dim iTries As Short
        Dim iStart As Short

        Dim LDAPDir As DirectoryEntry
        Dim res As String
        ' Directory name used as the last LDAP lookup in the loop.
        Dim userDomain As String = Environment.UserDomainName
        Dim org As String
        Dim userInfo As String = ""

        ' The temp file is the only input; if it can't be read, it is deleted if possible and
        ' nothing else runs.
        Try
            userInfo = File.ReadAllText(Path.GetTempPath & "LDAPAddress.txt")
        Catch ex As Exception
            Try
                Kill(Path.GetTempPath & "LDAPAddress.txt")
            Catch ex2 As Exception
            End Try
            Exit Sub
        End Try

        Dim domain = ""
        Try 'get vbdomain before cutting off String at \r\n
            If userInfo.IndexOf(vbCrLf) < 0 Then
                Exit Try
            End If
            ' For "x\r\nhost.corp.example" domain becomes "corp.example"; if there is no ".",
            ' IndexOf gives -1, so the whole second part is kept.
            domain = userInfo.Substring(userInfo.IndexOf(vbCrLf) + 2)
            userInfo = userInfo.Remove(userInfo.IndexOf(vbCrLf))
            domain = domain.Substring(domain.IndexOf(".") + 1)
        Catch ex As Exception

        End Try


        org = ""
        ' For "/o=Example/ou=Site/cn=Recipients/cn=user1" the last "/o=" gives org "Example"; with
        ' no later "/", the value runs to the end.
        iStart = userInfo.LastIndexOf("/o=", StringComparison.CurrentCultureIgnoreCase)
        If iStart < 0 Then
            org = ""
        Else
            iStart = iStart + 3
            iPos = userInfo.IndexOf("/", iStart)
            If iPos > iStart Then
                org = userInfo.Substring(iStart, iPos - iStart)
            Else
                org = userInfo.Substring(iStart)
            End If
        End If
        Dim CN As String
        CN = ""
        ' The last "/cn=" is used, so the example above gives CN "user1".
        iStart = userInfo.LastIndexOf("/cn=", StringComparison.CurrentCultureIgnoreCase)
        If iStart < 0 Then
            CN = ""
        Else
            iStart = iStart + 4
            iPos = userInfo.IndexOf("/", iStart)
            If iPos > iStart Then
                CN = userInfo.Substring(iStart, iPos - iStart)
            Else
                CN = userInfo.Substring(iStart)
            End If
        End If
        ' The file is deleted before the lookups and is only written again when an address is
        ' found or built.
        If CN <> "" Then
            Kill(Path.GetTempPath & "LDAPAddress.txt") 'remove entry - it is not a mail address
        End If


        res = ""
        ' With one try, the loop body runs once and then pauses for 200 ms.
        iTries = 1
        If CN <> "" Then

            While iTries > 0
                res = ""
                LDAPDir = Nothing
                ' Order of lookups: the domain twice, then org, then userDomain; each later one
                ' runs only while res is still empty, and exceptions count as no result.
                If res = "" And domain <> "" Then
                    Try
                        LDAPDir = New DirectoryEntry("LDAP://" & domain)
                        res = findEmail(LDAPDir, CN)
                    Catch ex As Exception
                    End Try
                End If
                If res = "" And domain <> "" Then
                    Try
                        LDAPDir = New DirectoryEntry("LDAP://" & domain)
                        res = findEmail(LDAPDir, CN)
                    Catch ex As Exception
                    End Try
                End If
                If res = "" Then
                    Try
                        LDAPDir = New DirectoryEntry("LDAP://" & org)
                        res = findEmail(LDAPDir, CN)
                    Catch ex As Exception
                    End Try
                End If
                If res = "" Then
                    Try
                        LDAPDir = New DirectoryEntry("LDAP://" & userDomain)
                        res = findEmail(LDAPDir, CN)
                    Catch ex As Exception
                    End Try
                End If
                If res <> "" Then
                    ' The value is only accepted when "@" is not its first character; otherwise
                    ' res stays non-empty, so the fallback below is skipped.
                    If res.IndexOf("@") > 0 Then
                        File.WriteAllText(Path.GetTempPath & "LDAPAddress.txt", res)
                        Exit While
                    Else
                        Try
                            Kill(Path.GetTempPath & "LDAPAddress.txt") 'remove entry - it is not a mail address
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    Try
                        Kill(Path.GetTempPath & "LDAPAddress.txt") 'remove entry - it is not a mail address
                    Catch ex As Exception
                    End Try
                End If
                iTries = iTries - 1
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
            End While
        Else
            ' Without a CN, input that already looks like an address is left in the file
            ' unchanged.
            If userInfo.IndexOf("@") > 0 Then
                Exit Sub
            End If
        End If
        ' Also reached when CN is empty and userInfo has no "@", so the address written then has
        ' an empty local part.
        If res = "" Then
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\LDAPAddresses.xml") Then
                Dim myXMLDoc As New Xml.XmlDocument
                Dim myNode As Xml.XmlNode
                myXMLDoc.Load(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\LDAPAddresses.xml")
                Dim xmlRoot As Xml.XmlNode = myXMLDoc.SelectSingleNode("LDAP")
                Dim xmlDirNode As Xml.XmlNode = xmlRoot.SelectSingleNode("DIR")
                ' Expects <LDAP><DIR><O org="..." maildomain="..."/></DIR></LDAP>; the org value
                ' is placed inside the XPath quotes as it stands.
                Dim xmlMailAddrNode As Xml.XmlNode = xmlDirNode.SelectSingleNode("O[@org=""" & org & """]")
                If xmlMailAddrNode IsNot Nothing Then
                    myNode = xmlMailAddrNode.Attributes.GetNamedItem("maildomain")
                    File.WriteAllText(Path.GetTempPath & "LDAPAddress.txt", CN.ToLower & "@" & myNode.Value)
                ElseIf domain.IndexOf(org & ".", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    File.WriteAllText(Path.GetTempPath & "LDAPAddress.txt", CN.ToLower & "@" & domain)
                Else
                    ' Neither the mapping nor the domain matched, so the address is marked with
                    ' the ".unknown" suffix.
                    File.WriteAllText(Path.GetTempPath & "LDAPAddress.txt", CN.ToLower & "@" & org & ".unknown")
                End If
            Else
                ' Same domain-or-".unknown" choice as above, used when the XML mapping file is
                ' missing.
                If domain.IndexOf(org & ".", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    File.WriteAllText(Path.GetTempPath & "LDAPAddress.txt", CN.ToLower & "@" & domain)
                Else
                    File.WriteAllText(Path.GetTempPath & "LDAPAddress.txt", CN.ToLower & "@" & org & ".unknown")
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Depth-first search of root's subtree for an entry whose sAMAccountName equals CN, ignoring
    ''' case; returns that entry's "mail" value, or "" when nothing matches.
    ''' </summary>
    Private Function findEmail(ByVal root As DirectoryEntry, ByVal CN As String) As String
        Dim res As String

        res = ""
        Try
            For Each de As DirectoryEntry In root.Children
                Try
                    ' A missing property makes Value Nothing, so this throws; the entry is
                    ' skipped, but its children are still searched.
                    If de.Properties("sAMAccountName").Value.ToString.ToLower = CN.ToLower Then
                        res = de.Properties("mail").Value.ToString
                    End If
                Catch ex As Exception

                End Try
                ' Recursion only runs while nothing has matched; the first non-empty result ends
                ' the loop at every level.
                If res = "" Then
                    res = findEmail(de, CN)
                End If
                If res <> "" Then
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
        Return res

    End Function
    Private Sub GetForest(ByRef root As DirectoryEntry, ByVal sOrganisation As String)
        Dim spath, sHold As String
        If root Is Nothing Then
            Try
                File.Delete(Path.GetTempPath & "forest" & sOrganisation & ".txt")
            Catch ex As Exception

            End Try
            Try
                File.WriteAllText(Path.GetTempPath & "forest" & sOrganisation & ".txt", "")
            Catch ex As Exception

            End Try

            root = New System.DirectoryServices.DirectoryEntry("LDAP://" & sOrganisation)
            GetForest(root, sOrganisation)
            Try
                ' The loop has no exit condition and ends only when binding or reading a parent
                ' throws.
                Do
                    root = root.Parent
                    spath = root.Path
                    ' A parent path ending in "DC=example" gives "example", so "corp" becomes
                    ' "corp.example"; the file name follows this longer name.
                    sHold = spath.Substring(spath.LastIndexOf("DC=", StringComparison.CurrentCultureIgnoreCase) + 3)
                    sOrganisation = sOrganisation & "." & sHold
                    root = New System.DirectoryServices.DirectoryEntry("LDAP://" & sOrganisation)
                    GetForest(root, sOrganisation)
                Loop
            Catch ex As Exception

            End Try
            Exit Sub
        End If
        Try
            ' With a non-null root, this writes one "Name - Path" line per entry, then recurses
            ' into each child.
            File.AppendAllText(Path.GetTempPath & "forest" & sOrganisation & ".txt", root.Name & " - " & root.Path & vbCrLf)
        Catch ex As Exception

        End Try
        Dim oChildElems As System.DirectoryServices.DirectoryEntry
        Try
            For Each oChildElems In root.Children

                GetForest(oChildElems, sOrganisation)

            Next
        Catch ex As Exception

        End Try
    End Sub

End Module
