''' <summary>
''' Calls each public call of the libraries once, on the directory file that AD_DIRECTORY_FILE
''' names, and runs the portal's context on Effort; prints what came back.
''' </summary>
Module Example

    Sub Main()
        Console.WriteLine("isDomainFound: " & ActiveDirectory_CLS.isDomainFound)
        ' isDomainFound is printed on each side of SignalADError to show what that call changes.
        ActiveDirectory_CLS.SignalADError()
        Console.WriteLine("isDomainFound after SignalADError: " & ActiveDirectory_CLS.isDomainFound)
        Console.WriteLine("GetAllOUs: " & String.Join(", ", ActiveDirectory_CLS.GetAllOUs()))
        Console.WriteLine("GetADUsers: " & String.Join(", ", ActiveDirectory_CLS.UsersADLib.GetADUsers()))

        ' First throws when the last group has no users, so the directory file must give that
        ' group at least one user.
        Dim group = ActiveDirectory_CLS.UsersADLib.GetAllADGroups().Last()
        Dim member = New BL().GetADGroupUsers(New List(Of UserDataUptimeLimitter) From {group}).First()
        Dim sid = member.SID
        Console.WriteLine("GetFullNameBySID(" & sid & "): " & ActiveDirectory_CLS.UsersADLib.GetFullNameBySID(sid))
        Console.Write("GetGroupsNamesOfUser:" & vbNewLine & ActiveDirectory_CLS.UsersADLib.GetGroupsNamesOfUser(sid))
        Console.WriteLine("IsInGroup(" & sid & ", " & group.FullName & "): " & ActiveDirectory_CLS.UsersADLib.IsInGroup(sid, group.SID).ToString())
        ' The UserPrincipal overload of IsInGroup needs a principal from a context on the current
        ' domain; FindByIdentity gives Nothing for an unknown SID, and user.Name would then throw.
        Using context As New PrincipalContext(ContextType.Domain, System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain().Name)
            Dim user = UserPrincipal.FindByIdentity(context, IdentityType.Sid, sid)
            Console.WriteLine("IsInGroup(" & user.Name & ", " & group.FullName & "): " & ActiveDirectory_CLS.UsersADLib.IsInGroup(user, group.SID))
        End Using
        Console.WriteLine("GetNewUserDataBySID: " & ActiveDirectory_CLS.UsersADLib.GetNewUserDataBySID(sid).ToString())
        Console.WriteLine("GetCurrentUserSID: " & ActiveDirectory_CLS.GetCurrentUserSID())

        ' Effort's transient connection is an in-memory database that lives only as long as this
        ' connection, which the context owns and disposes.
        Using db As New PortalContext(Effort.DbConnectionFactory.CreateTransient())
            Dim login As New UserPoco With {.LoginName = member.FullName}
            login.PCs.Add(New PcPoco)
            login.PCs.Add(New PcPoco)
            db.Users.Add(login)
            db.SaveChanges()
            Console.WriteLine("Portal: " & db.Users.Count() & " user with " & db.PCs.Count() & " PCs")
            ' Whether the two PCs go with the removed login depends on how PCMap maps the
            ' relationship; the second line shows the outcome.
            db.Users.Remove(login)
            db.SaveChanges()
            Console.WriteLine("Portal, user deleted: " & db.Users.Count() & " users, " & db.PCs.Count() & " PCs")
        End Using
    End Sub

End Module
