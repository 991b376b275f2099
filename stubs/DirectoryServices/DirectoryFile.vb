' Stand-in for a domain controller: the directory held by the plain text file that the variable
' AD_DIRECTORY_FILE names, read anew at each call. One object a line, fields split by ";"
' (see sample-directory.txt). Without the variable or the file there is no domain.
Imports System.DirectoryServices
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Principal

Friend Class DirectoryFile
    Friend DnsName As String
    Friend NetBiosName As String
    Friend RootDN As String
    Friend ReadOnly Entries As New List(Of DirectoryEntry)

    ''' <summary>
    ''' The directory of the file, or Nothing when no file is named or found.
    ''' </summary>
    Friend Shared Function Load() As DirectoryFile
        Dim path = Environment.GetEnvironmentVariable("AD_DIRECTORY_FILE")
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return Nothing
        Dim dir As New DirectoryFile
        Dim byKey As New Dictionary(Of String, DirectoryEntry)(StringComparer.OrdinalIgnoreCase)
        For Each line In File.ReadAllLines(path)
            If line.Trim = "" OrElse line.StartsWith("#") Then Continue For
            Dim f = line.Split(";"c).Select(Function(s) s.Trim).ToArray
            Select Case f(0)
                Case "domain"
                    dir.DnsName = f(1)
                    dir.NetBiosName = f(2)
                    dir.RootDN = String.Join(",", f(1).Split("."c).Select(Function(dc) "DC=" & dc))
                Case "ou"
                    dir.Add("organizationalUnit", f(1), "OU=" & f(1) & "," & dir.RootDN)
                Case "user", "group", "computer"
                    Dim given = If(f.Length > 4, f(4), "")
                    Dim name = If(given = "", f(1), given & " " & f(5))
                    Dim e = dir.Add(f(0), name, "CN=" & name & ",OU=" & f(2) & "," & dir.RootDN)
                    Dim sid As New SecurityIdentifier(f(3))
                    Dim sidBytes(sid.BinaryLength - 1) As Byte
                    sid.GetBinaryForm(sidBytes, 0)
                    e.Properties("objectSid").Add(sidBytes)
                    e.Properties("samAccountName").Add(If(f(0) = "computer", f(1) & "$", f(1)))
                    If f(0) = "user" Then e.Properties("userPrincipalName").Add(f(1) & "@" & dir.DnsName)
                    If given <> "" Then
                        e.Properties("givenName").Add(given)
                        e.Properties("sn").Add(f(5))
                    End If
                    byKey(f(1)) = e
                Case "member"
                    byKey(f(1)).Properties("member").Add(byKey(f(2)).Properties("distinguishedName").Value)
            End Select
        Next
        Return dir
    End Function

    ''' <summary>
    ''' The directory of the domain that name (DNS or NetBIOS) gives, Nothing for the current one.
    ''' </summary>
    Friend Shared Function Open(Optional name As String = Nothing) As DirectoryFile
        Dim dir = Load()
        If dir Is Nothing OrElse Not (name Is Nothing OrElse name.Equals(dir.DnsName, StringComparison.OrdinalIgnoreCase) OrElse name.Equals(dir.NetBiosName, StringComparison.OrdinalIgnoreCase)) Then
            Throw New InvalidOperationException("The domain " & If(name, "of this computer") & " could not be contacted.")
        End If
        Return dir
    End Function

    ''' <summary>
    ''' A new entry; its GUID is derived from its distinguished name, so it stays the same.
    ''' </summary>
    Private Function Add(objectClass As String, name As String, distinguishedName As String) As DirectoryEntry
        Dim e As New DirectoryEntry("LDAP://" & DnsName & "/" & distinguishedName, Nothing, Nothing, AuthenticationTypes.Secure)
        e.Properties("objectClass").Add(objectClass)
        e.Properties("name").Add(name)
        e.Properties("distinguishedName").Add(distinguishedName)
        Using md5 = System.Security.Cryptography.MD5.Create()
            e.Properties("objectGUID").Add(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(distinguishedName.ToLowerInvariant)))
        End Using
        Entries.Add(e)
        Return e
    End Function
End Class
