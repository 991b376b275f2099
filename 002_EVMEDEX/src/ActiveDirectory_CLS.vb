Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Cryptography
Imports System.Security.Principal

Public Class ActiveDirectory_CLS


    ''' <summary>
    ''' Holds the background thread that runs AD_GetRootDomainName_job. The property getter replaces
    ''' it only when it is Nothing, not yet started, or stopped.
    ''' </summary>
    Private Shared GetRootDomainName_thread As Threading.Thread

    ''' <summary>
    ''' Returns the names of the organizational units found one level below the root domain's LDAP
    ''' root. On any failure it returns the names collected so far, possibly none.
    ''' </summary>
    Public Shared Function GetAllOUs() As List(Of String)
        Dim return_value As New List(Of String)

        Try
            ' Reading AD_GetRootDomainName here starts the lookup thread as a side effect while
            ' the cached name is still unset.
            If _GetRootDomainName.Equals(CONST_GetRootDomainName) Then
                If (AD_GetRootDomainName IsNot Nothing) Then
                End If
            End If
            ' Polls every 1.5 seconds, for at most about 15 seconds, while the resolved name is
            ' empty. Each poll re-reads the property, which can restart a stopped lookup thread.
            Dim start_watch As DateTime = DateTime.UtcNow
            Do While String.IsNullOrEmpty(AD_GetRootDomainName) = True And DateTime.UtcNow.Subtract(start_watch).TotalSeconds < 15
                Threading.Thread.Sleep(1500)
            Loop

            Dim de As New DirectoryEntry("LDAP://" & AD_GetRootDomainName, Nothing, Nothing, AuthenticationTypes.Secure)
            ' OneLevel limits the search to direct children of the domain root, so nested OUs are
            ' not returned.
            Dim ds As New DirectorySearcher(de, "objectClass=organizationalUnit", Nothing, System.DirectoryServices.SearchScope.OneLevel)
            Dim s As SearchResultCollection = Nothing
            Try
                s = ds.FindAll()
                For Each r As SearchResult In s
                    ' Only the first value of the "name" attribute is taken. A result without it
                    ' throws, which ends the loop with the names gathered so far.
                    Dim u As String = r.Properties("name")(0).ToString
                    return_value.Add(u)
                Next
            Catch ex As Exception
            Finally
                ' The result collection, searcher and entry are disposed in the Finally block so
                ' they are released even when the search or the loop throws.
                If s IsNot Nothing Then
                    s.Dispose()
                End If
                ds.Dispose()
                de.Dispose()
            End Try
        Catch ex As Exception
        End Try
        Return return_value
    End Function
    ''' <summary>
    ''' Lock object that guards writes to, and the final read of, _GetRootDomainName.
    ''' </summary>
    Shared _GetRootDomainName_sync As New Object
    ''' <summary>
    ''' Starts equal to CONST_GetRootDomainName. The getter waits until the job overwrites it with
    ''' either the domain name or String.Empty.
    ''' </summary>
    Shared _GetRootDomainName As String = CONST_GetRootDomainName
    ''' <summary>
    ''' Fixed marker value that no real domain name would equal. It is compared only to tell whether
    ''' the job has written yet.
    ''' </summary>
    Const CONST_GetRootDomainName As String = "E325EBCA-3410-49F1-9064-7645235F27EF"

    ''' <summary>
    ''' Auto-reset event the job waits on between refreshes. Setting it wakes the job once for an
    ''' early re-query.
    ''' </summary>
    Private Shared AD_GetRootDomainName_are As New Threading.AutoResetEvent(False)

    ''' <summary>
    ''' True when the resolved root domain name is non-empty. Like any read of AD_GetRootDomainName,
    ''' it blocks until the first lookup completes.
    ''' </summary>
    Public Shared ReadOnly Property isDomainFound As Boolean
        Get
            Return Not String.IsNullOrEmpty(ActiveDirectory_CLS.AD_GetRootDomainName)
        End Get
    End Property
    ''' <summary>
    ''' Returns the forest root domain name, String.Empty when there is no domain, or String.Empty
    ''' on an exception.
    ''' </summary>
    Friend Shared ReadOnly Property AD_GetRootDomainName As String
        Get
            Try
                ' ThreadState is a flag set, so the mask tests only the Unstarted and Stopped
                ' bits. A running, sleeping or waiting background thread counts as alive and is
                ' left alone.
                If Not GetRootDomainName_thread Is Nothing AndAlso (GetRootDomainName_thread.ThreadState And (Threading.ThreadState.Unstarted Or Threading.ThreadState.Stopped)) = 0 Then
                Else
                    GetRootDomainName_thread = New Threading.Thread(AddressOf AD_GetRootDomainName_job) With {.IsBackground = True}
                    GetRootDomainName_thread.Start()
                End If
                ' Busy-waits in 500 ms steps until the job's first write. It has no timeout, so
                ' callers block for as long as the first Domain lookup takes.
                Do While _GetRootDomainName.Equals(CONST_GetRootDomainName)
                    Threading.Thread.Sleep(500)
                Loop
                SyncLock _GetRootDomainName_sync
                    Return _GetRootDomainName
                End SyncLock
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Wakes the refresh job early, so the root domain is re-queried about one second later instead
    ''' of after its timed wait.
    ''' </summary>
    Public Shared Sub SignalADError()
        AD_GetRootDomainName_are.Set()
    End Sub

    ''' <summary>
    ''' Endless refresh loop. It retries after 60 seconds when the forest has no root domain, after
    ''' 15 minutes when the name was found, and after 15 seconds when the lookup throws.
    ''' </summary>
    Private Shared Sub AD_GetRootDomainName_job()
        Do
            Dim sleepTimeInMilliseconds As Integer

            Try
                ' GetCurrentDomain throws when the process is not in a domain context. That is
                ' handled by the Catch, which stores an empty name.
                Dim curr As Domain = Domain.GetCurrentDomain()
                Dim ff As Forest = curr.Forest
                Dim r As Domain = ff.RootDomain

                sleepTimeInMilliseconds = 60000
                If r IsNot Nothing Then
                    SyncLock _GetRootDomainName_sync
                        ' The name is read again through a fresh GetCurrentDomain call, while r is
                        ' only used for the null check.
                        _GetRootDomainName = Domain.GetCurrentDomain().Forest.RootDomain.Name
                        sleepTimeInMilliseconds = 900000
                    End SyncLock
                Else
                    SyncLock _GetRootDomainName_sync
                        _GetRootDomainName = String.Empty
                    End SyncLock
                End If
            Catch ex As Exception
                sleepTimeInMilliseconds = 15000
                SyncLock _GetRootDomainName_sync
                    _GetRootDomainName = String.Empty
                End SyncLock
            End Try
            ' The fixed one-second pause runs before every wait. It also spaces out back-to-back
            ' SignalADError wakeups.
            Threading.Thread.Sleep(1000)

            ' WaitOne returns either when SignalADError sets the event or when the timeout
            ' elapses. In both cases the loop queries again.
            AD_GetRootDomainName_are.WaitOne(sleepTimeInMilliseconds)
        Loop
    End Sub

    ''' <summary>
    ''' Converts the user members of the group with grp's SID into new entries carrying SID,
    ''' distinguished name and a DOMAIN\name style FullName. Non-user members are not included.
    ''' </summary>
    Friend Shared Function GetAllGroupMembers(grp As UserDataUptimeLimitter) As List(Of UserDataUptimeLimitter)
        Dim result As New List(Of UserDataUptimeLimitter)
        Dim userprincipals As List(Of UserPrincipal) = ActiveDirectory_CLS.UsersADLib.GetGroupMembers(grp.SID.ToString)
        For Each p As UserPrincipal In userprincipals
            Dim userent As New UserDataUptimeLimitter()
            userent.SID = p.Sid.ToString
            userent.DistinguishedName = p.DistinguishedName
            Dim fname_str As String = String.Empty
            Try
                ' Translating the SID to NTAccount yields "DOMAIN\account". If that fails, for
                ' example when the SID cannot be mapped, the name is built from GetShortDomain and
                ' the SAM account name.
                fname_str = p.Sid.Translate(GetType(NTAccount)).ToString()
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(fname_str) Then
                fname_str = GetShortDomain(p) & "\" & p.SamAccountName
            End If
            userent.FullName = fname_str
            result.Add(userent)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the short domain name, cached in _GetShortDomain after the first non-empty result.
    ''' Later calls reuse it whatever user is passed.
    ''' </summary>
    Private Shared Function GetShortDomain(ByVal usr As UserPrincipal) As String
        If String.IsNullOrEmpty(_GetShortDomain) = True Then
            ' Late-bound COM object creation, which requires Option Strict Off. DomainShortName is
            ' read without a compile-time type check.
            Dim o = CreateObject("ADSystemInfo")
            _GetShortDomain = o.DomainShortName

            If String.IsNullOrEmpty(_GetShortDomain) Then
                ' Fallback parses the value of the first DC= component. For
                ' "CN=Jo,OU=Staff,DC=corp,DC=example", i points at "DC=corp" and j at the next
                ' comma, giving "corp". The parse expects a comma after that first DC= value.
                Dim i = usr.DistinguishedName.IndexOf("DC=")
                Dim j = usr.DistinguishedName.IndexOf(",", i)
                _GetShortDomain = usr.DistinguishedName.Substring(i + 3, j - i - 3)
            End If
        End If
        Return _GetShortDomain
    End Function

    ''' <summary>
    ''' Cache for GetShortDomain. It stays empty until a lookup returns a non-empty value.
    ''' </summary>
    Private Shared _GetShortDomain As String

    Public Class UsersADLib

        ''' <summary>
        ''' Returns the user's last logon time. In a Date function, Return Nothing yields the
        ''' default Date, so a missing domain, an unknown SID or a null LastLogon all come back as
        ''' that default.
        ''' </summary>
        Private Shared Function GetUsernameLastLogOnTimeDateBySID(ByVal userSIDValue As String) As Date
            Try
                Dim rootDomain As String = GetRootDomain()
                If String.IsNullOrEmpty(rootDomain) Then
                    Return Nothing
                End If
                Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                    Return UserPrincipal.FindByIdentity(_metaplexContext, IdentityType.Sid, userSIDValue).LastLogon.Value
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Finds a user by SID in the root domain. It returns Nothing when the domain is empty or
        ''' the lookup throws; the context is disposed on return.
        ''' </summary>
        Private Shared Function GetUserPrincipalBySID(ByVal userSIDValue As String) As UserPrincipal
            Try
                Dim rootDomain As String = GetRootDomain()
                If String.IsNullOrEmpty(rootDomain) Then
                    Return Nothing
                End If
                Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                    Return UserPrincipal.FindByIdentity(_metaplexContext, IdentityType.Sid, userSIDValue)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The GUID lookup's Nothing result or a null LastLogon both throw inside the Try and map
        ''' to Date.MinValue. A found value is converted to local time.
        ''' </summary>
        Private Shared Function GetUsernameLastLogOnTimeDateByGUID(ByVal userGUID As String) As Date
            Try
                Return GetUserPrincipalByGUID(userGUID).LastLogon.Value.ToLocalTime()
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Function

        Private Shared Function GetUserPrincipalByGUID(ByVal userGUID As String) As UserPrincipal
            Try
                Dim rootDomain As String = GetRootDomain()
                If String.IsNullOrEmpty(rootDomain) Then
                    Return Nothing
                End If
                Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                    Return UserPrincipal.FindByIdentity(_metaplexContext, IdentityType.Guid, userGUID)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Every lookup in UsersADLib that needs a domain goes through this getter, so each call
        ''' may block until the first root domain lookup has finished.
        ''' </summary>
        Private Shared Function GetRootDomain() As String
            Return ActiveDirectory_CLS.AD_GetRootDomainName
        End Function

        ''' <summary>
        ''' Lists domain users with FullName, SID, GUID and DN, sorted with ASC_UserDataComparer. An
        ''' empty domain gives an empty list.
        ''' </summary>
        Public Shared Function GetADUsers() As List(Of UserDataUptimeLimitter)
            Dim result As New List(Of UserDataUptimeLimitter)
            Dim rootDomain As String = GetRootDomain()
            If String.IsNullOrEmpty(rootDomain) Then
                Return result
            End If
            Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)

                Using _metaplexUser As New UserPrincipal(_metaplexContext)

                    Using ps As New PrincipalSearcher(_metaplexUser)
                        Dim firstdone As Boolean = False
                        For Each result_user As Principal In ps.FindAll
                            ' The first principal returned is always added, using Principal.Name
                            ' and its typed properties. Every later principal is read from its
                            ' underlying DirectoryEntry and added only when it has a givenName.
                            If firstdone = False Then
                                firstdone = True
                                Dim dude As New UserDataUptimeLimitter
                                dude.FullName = result_user.Name
                                dude.SID = result_user.Sid.Value
                                dude.ObjectGUID = result_user.Guid.ToString
                                dude.DistinguishedName = result_user.DistinguishedName
                                result.Add(dude)
                                Continue For
                            End If


                            Dim up As DirectoryEntry = result_user.GetUnderlyingObject()
                            Dim GivenName As String = up.Properties("givenName").Value
                            Dim LastName As String = up.Properties("sn").Value
                            Dim sAMAccountname As String = up.Properties("samAccountName").Value
                            Dim userPrincipalName As String = up.Properties("userPrincipalName").Value
                            ' objectSid and objectGUID come back as raw byte arrays.
                            ' SecurityIdentifier(sid, 0) parses from offset 0 into the "S-1-..."
                            ' form, and the Guid constructor takes the 16 bytes.
                            Dim sid As Byte() = up.Properties("objectSid").Value
                            Dim sidText As String = New SecurityIdentifier(sid, 0).ToString
                            Dim guid As New Guid(DirectCast(up.Properties("objectGUID").Value, Byte()))
                            Dim guidText = guid.ToString()
                            Dim DistinguishedName As String = up.Properties("distinguishedName").Value
                            If Not GivenName Is Nothing Then
                                Dim dude As New UserDataUptimeLimitter
                                ' FullName is "given surname". A missing sn turns into an empty
                                ' string in the concatenation, leaving a trailing space.
                                dude.FullName = GivenName & " " & LastName
                                dude.SID = sidText
                                dude.ObjectGUID = guidText
                                dude.DistinguishedName = DistinguishedName
                                result.Add(dude)
                            End If
                        Next
                    End Using
                End Using
            End Using
            result.Sort(New UserDataUptimeLimitter.ASC_UserDataComparer)
            Return result
        End Function

        ''' <summary>
        ''' Returns the principal's Name for the SID. A missing domain gives Nothing, and an unknown
        ''' SID makes user Nothing, so the Name access throws and the result becomes String.Empty.
        ''' </summary>
        Public Shared Function GetFullNameBySID(ByVal userSIDValue As String) As String
            Dim result As String
            Try
                Dim rootDomain As String = GetRootDomain()
                If String.IsNullOrEmpty(rootDomain) Then
                    Return Nothing
                End If
                Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                    Dim user As Principal = System.DirectoryServices.AccountManagement.Principal.FindByIdentity(_metaplexContext, IdentityType.Sid, userSIDValue)
                    result = user.Name
                End Using
            Catch ex As Exception
                result = String.Empty
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Lists every group in the root domain as an entry with IsGroup set, skipping groups
        ''' without a name attribute, sorted with ASC_UserDataComparer.
        ''' </summary>
        Public Shared Function GetAllADGroups() As List(Of UserDataUptimeLimitter)
            Dim result As New List(Of UserDataUptimeLimitter)
            Dim rootDomain As String = GetRootDomain()
            If String.IsNullOrEmpty(rootDomain) Then
                Return result
            End If
            Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)

                Using _metaplexGroup As New GroupPrincipal(_metaplexContext)

                    Using ps As New PrincipalSearcher(_metaplexGroup)
                        For Each result_group As Principal In ps.FindAll
                            Dim up As DirectoryEntry = result_group.GetUnderlyingObject()
                            Dim GroupName As String = up.Properties("name").Value
                            Dim DistinguishedName As String = up.Properties("distinguishedName").Value
                            Dim sid As Byte() = up.Properties("objectSid").Value
                            Dim sidText As String = New SecurityIdentifier(sid, 0).ToString
                            Dim guid As New Guid(DirectCast(up.Properties("objectGUID").Value, Byte()))
                            Dim guidText = guid.ToString()
                            If Not GroupName Is Nothing Then
                                Dim dude As New UserDataUptimeLimitter
                                dude.FullName = GroupName
                                dude.SID = sidText
                                dude.ObjectGUID = guidText
                                dude.IsGroup = True
                                dude.DistinguishedName = DistinguishedName
                                result.Add(dude)
                            End If
                        Next
                    End Using
                End Using
            End Using
            result.Sort(New UserDataUptimeLimitter.ASC_UserDataComparer)
            Return result
        End Function

        ''' <summary>
        ''' Builds one line per group of the user, in the form "name\SID" followed by a newline. For
        ''' example, "Staff\S-1-5-21-...-1105" plus vbNewLine, with a trailing newline after the
        ''' last line. An empty domain or an unknown user gives "".
        ''' </summary>
        Public Shared Function GetGroupsNamesOfUser(ByVal userSID As String) As String
            Dim result As String = ""
            Dim rootDomain As String = GetRootDomain()
            If String.IsNullOrEmpty(rootDomain) Then
                Return result
            End If
            Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                Dim up As UserPrincipal = UserPrincipal.FindByIdentity(_metaplexContext, IdentityType.Sid, userSID)
                If up Is Nothing Then
                    Return result
                End If
                For Each gp As Principal In up.GetGroups()
                    result = result & gp.Name & "\" & gp.Sid.ToString & vbNewLine
                Next
            End Using
            Return result
        End Function

        ''' <summary>
        ''' First checks the user's groups for an exact, case-sensitive SID string match. Only if
        ''' enumerating them throws does it fall back to scanning the group's members for the user's
        ''' SID.
        ''' </summary>
        Public Shared Function IsInGroup(ByVal up As UserPrincipal, groupSID As String) As Boolean
            Try
                For Each group In up.GetGroups()
                    If group.Sid.ToString.Equals(groupSID) Then Return True
                Next
                ' Reaching this line means the enumeration succeeded without a match, so the
                ' member-scan fallback is not used.
                Return False
            Catch ex As Exception
            End Try
            Dim gp As GroupPrincipal = GroupPrincipal.FindByIdentity(up.Context, IdentityType.Sid, groupSID)
            For Each m In gp.GetMembers
                Try
                    ' A member whose Sid cannot be read is skipped rather than aborting the scan.
                    If m.Sid.Equals(up.Sid) Then Return True
                Catch ex As Exception
                End Try
            Next
            Return False

        End Function

        ''' <summary>
        ''' Three-way result: UseDefault when no root domain is known, False when the user SID is
        ''' not found or is not a member, True on a match. Exceptions from the lookup itself are not
        ''' caught here.
        ''' </summary>
        Public Shared Function IsInGroup(ByVal userSID As String, ByVal groupSID As String) As TriState
            Dim rootDomain As String = GetRootDomain()
            If String.IsNullOrEmpty(rootDomain) Then
                Return TriState.UseDefault
            End If
            Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                Dim up As UserPrincipal = UserPrincipal.FindByIdentity(_metaplexContext, IdentityType.Sid, userSID)
                If up Is Nothing Then
                    Return TriState.False
                End If
                If IsInGroup(up, groupSID) Then
                    Return TriState.True
                Else
                    Return TriState.False
                End If
            End Using
        End Function

        ''' <summary>
        ''' Collects the group's members whose runtime type is exactly UserPrincipal, so derived
        ''' principal types are excluded. An empty domain, an unknown group or any exception yields
        ''' the list gathered so far.
        ''' </summary>
        Friend Shared Function GetGroupMembers(ByVal groupSID As String) As List(Of UserPrincipal)
            Dim result As New List(Of UserPrincipal)
            Try
                Dim rootDomain As String = GetRootDomain()
                If String.IsNullOrEmpty(rootDomain) Then
                    Return result
                End If
                Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                    Dim gp As GroupPrincipal = GroupPrincipal.FindByIdentity(_metaplexContext, IdentityType.Sid, groupSID)
                    For Each m In gp.Members
                        ' The Contains check uses Principal equality, which keeps a member listed
                        ' more than once from being added twice.
                        If m.[GetType] Is GetType(UserPrincipal) AndAlso Not result.Contains(m) Then
                            result.Add(m)
                        End If
                    Next
                End Using
            Catch ex As Exception
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Builds a new entry with a freshly generated GUID string as its constructor argument. SID
        ''' is stored exactly as passed in, while name, DN and object GUID come from the directory.
        ''' </summary>
        Public Shared Function GetNewUserDataBySID(sid As String) As UserDataUptimeLimitter
            Dim rootDomain As String = ActiveDirectory_CLS.UsersADLib.GetRootDomain()
            If String.IsNullOrEmpty(rootDomain) Then
                Return Nothing
            End If
            Try
                Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                    Dim up = UserPrincipal.FindByIdentity(_metaplexContext, System.DirectoryServices.AccountManagement.IdentityType.Sid, sid)
                    If up Is Nothing Then
                        Return Nothing
                    End If
                    Dim udata As New UserDataUptimeLimitter(System.Guid.NewGuid.ToString) With
                        {
                            .DistinguishedName = up.DistinguishedName,
                            .FullName = up.Name,
                            .ObjectGUID = up.Guid.ToString,
                            .IsGroup = False,
                            .SID = sid
                        }
                    Return udata
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Guards the static filterHashes cache in IsInADGroup. It allows concurrent lookups and
    ''' exclusive inserts, and recursion is disallowed.
    ''' </summary>
    Private Shared filterHashes_RWLS As New Threading.ReaderWriterLockSlim(Threading.LockRecursionPolicy.NoRecursion)
    ''' <summary>
    ''' Marker that introduces a group filter in a key string. Matching and cleaning use only this
    ''' lower-case form.
    ''' </summary>
    Public Const CONST_ADGROUP_FILTER_MARKER_Lower As String = "@adgroup:"
    Public Const CONST_ADGROUP_FILTER_MARKER_Upper As String = "@ADGROUP:"

    Friend Shared Function IsInADGroup(GroupHashCodeFromClient() As String, keystring As String) As Boolean
        ' A Static local, so a single cache of filter entry to hash is shared by all calls for the
        ' process lifetime.
        Static filterHashes As New Hashtable
        If GroupHashCodeFromClient Is Nothing OrElse GroupHashCodeFromClient.Length = 0 Then Return False

        Dim ADGroupFilterEntry As String = FindADGroupFilter(keystring)
        If String.IsNullOrEmpty(ADGroupFilterEntry) Then Return False

        Dim fhash As String = ""

        Dim cont_filt As Boolean

        Try
            filterHashes_RWLS.EnterReadLock()
            cont_filt = filterHashes.ContainsKey(ADGroupFilterEntry)
            If cont_filt Then
                fhash = filterHashes(ADGroupFilterEntry)
            End If
        Catch ex As Exception
        Finally
            Try
                filterHashes_RWLS.ExitReadLock()
            Catch ex As Exception
            End Try
        End Try

        ' On a cache miss the hash is computed under the write lock. If another thread added the
        ' same key after this thread's read lock was released, Add throws, the Catch swallows it
        ' and fhash still holds the computed hash.
        If cont_filt = False Then
            Try
                filterHashes_RWLS.EnterWriteLock()
                fhash = Get_hash_forGroupName(ADGroupFilterEntry)
                ' Empty hashes are not cached, so a filter that cleans to nothing is recomputed on
                ' every call.
                If Not String.IsNullOrEmpty(fhash) Then
                    filterHashes.Add(ADGroupFilterEntry, fhash)
                End If
            Catch ex As Exception
            Finally
                Try
                    filterHashes_RWLS.ExitWriteLock()
                Catch ex As Exception
                End Try
            End Try
        End If
        If String.IsNullOrEmpty(fhash) Then Return False

        Return GroupHashCodeFromClient.Contains(fhash)
    End Function

    Private Shared Function FindADGroupFilter(ks As String) As String
        If String.IsNullOrEmpty(ks) Then Return String.Empty
        If Not ks.Contains(CONST_ADGROUP_FILTER_MARKER_Lower) Then Return String.Empty
        Dim adgroupee As String = String.Empty
        Dim filter = ks.Split({CONST_ADGROUP_FILTER_MARKER_Lower}, StringSplitOptions.None)
        If filter.Length < 2 Then Return String.Empty
        adgroupee = filter(1)
        Return CONST_ADGROUP_FILTER_MARKER_Lower & adgroupee
    End Function

    ''' <summary>
    ''' Hashes each of the computer's group DNs exactly as IsInADGroup hashes a filter: lower-cased,
    ''' trimmed, marker prepended, then cleaned. Each distinct hash is kept once, in first-seen
    ''' order.
    ''' </summary>
    Friend Shared Function GetAllGroupNamesHashs(machineName As String) As String()
        Dim res As String() = {}
        Try

            Dim found_groupnames As String() = GetAllGroupNames(machineName)
            For Each grpnme As String In found_groupnames
                grpnme = grpnme.ToLower.Trim()
                If String.IsNullOrEmpty(grpnme) Then Continue For
                Dim f_ks As String = Get_hash_forGroupName(CONST_ADGROUP_FILTER_MARKER_Lower & grpnme)
                If String.IsNullOrEmpty(f_ks) Then Continue For
                If res.Contains(f_ks) Then Continue For
                ' ReDim Preserve grows the array by one element, so the new hash goes in the last
                ' slot.
                ReDim Preserve res(res.Length)
                res(res.Length - 1) = f_ks
            Next

        Catch ex As Exception
        End Try
        Return res
    End Function

    ''' <summary>
    ''' return_value is always empty at the check, so the current machine's groups from
    ''' GetGroupDistinguishedNamesNG are always tried first. The recursive walk over computerName
    ''' runs only if that returned nothing.
    ''' </summary>
    Private Shared Function GetAllGroupNames(computerName As String) As String()
        Try
            Dim return_value As String() = {}

            If return_value Is Nothing OrElse return_value.Length = 0 Then return_value = GetGroupDistinguishedNamesNG()

            ' This forest lookup runs even when the first pass succeeded. If it throws, the Catch
            ' returns an empty array.
            Dim rootDomain As String = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain().Forest.RootDomain.Name
            Dim up As ComputerPrincipal
            Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)
                up = ComputerPrincipal.FindByIdentity(_metaplexContext, computerName)
                If return_value.Length = 0 Then
                    return_value = getGroupDistinguishedNamesOld(up, "")
                End If
            End Using
            Return return_value
        Catch ex As Exception
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Resolves a domain by trying the computer's domain, then the forest root of the current
    ''' domain, then the USERDOMAIN environment variable. It then returns the DNs of the groups the
    ''' local machine's computer account belongs to.
    ''' </summary>
    Private Shared Function GetGroupDistinguishedNamesNG() As String()

        Dim return_value As String() = {}
        Try

            Dim rootDomain As String = String.Empty

            Try
                rootDomain = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain().Name
            Catch ex As Exception
                rootDomain = String.Empty
            End Try
            Try
                If String.IsNullOrEmpty(rootDomain) Then rootDomain = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain().Forest.RootDomain.Name
            Catch ex As Exception
                rootDomain = String.Empty
            End Try
            If String.IsNullOrEmpty(rootDomain) Then
                Try
                    rootDomain = Environment.GetEnvironmentVariable("USERDOMAIN")
                Catch ex As Exception
                    rootDomain = String.Empty
                End Try
            End If

            If String.IsNullOrEmpty(rootDomain) Then Return return_value

            Using _metaplexContext As New PrincipalContext(ContextType.Domain, rootDomain)

                ' Looks up Environment.MachineName. If the account is not found, up is Nothing and
                ' the resulting exception returns the names gathered so far.
                Dim up As ComputerPrincipal = ComputerPrincipal.FindByIdentity(_metaplexContext, Environment.MachineName)
                Dim psc As PrincipalSearchResult(Of Principal) = up.GetGroups()
                For Each prinzi As Principal In psc

                    ReDim Preserve return_value(return_value.Length)
                    return_value(return_value.Length - 1) = prinzi.DistinguishedName
                Next

            End Using
            Return return_value
        Catch ex As Exception
            Return return_value
        End Try
    End Function
    ''' <summary>
    ''' Recursive walk upward through group membership. A principal whose StructuralObjectClass is
    ''' "group" adds its own DN, then each parent group adds its DNs in turn. A group reached by two
    ''' paths appears twice; those duplicates are dropped later by the hash de-duplication.
    ''' </summary>
    Private Shared Function getGroupDistinguishedNamesOld(groupCandidate As AccountManagement.Principal, Optional space As String = "") As String()
        Dim return_value() As String = {}
        Try
            ' GetGroups is queried once just for the count. A count of 0 ends the recursion at
            ' groups with no parent group.
            Dim groupCount = groupCandidate.GetGroups().Count
            If groupCandidate.StructuralObjectClass = "group" Then
                ReDim Preserve return_value(return_value.Length)
                return_value(return_value.Length - 1) = groupCandidate.DistinguishedName
            End If
            If groupCount = 0 Then
                Return return_value
            End If
            For Each grp As Principal In groupCandidate.GetGroups
                Dim from_childs() As String = getGroupDistinguishedNamesOld(grp, space)
                For Each f As String In from_childs
                    ReDim Preserve return_value(return_value.Length)
                    return_value(return_value.Length - 1) = f
                Next
            Next
            Return return_value
        Catch ex As Exception
            Return return_value
        End Try
    End Function

    ''' <summary>
    ''' Encodes the string as ISO-8859-1 and hashes it with the default HashAlgorithm. It maps the
    ''' hash bytes back through the same encoding, which yields one character per byte, so the byte
    ''' values round-trip unchanged.
    ''' </summary>
    Private Shared Function Get_hash_forString(ds As String) As String
        Try
            Dim ascii As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")
            Dim byteSource() As Byte = ascii.GetBytes(ds)
            Dim byteHash() As Byte = HashAlgorithm.Create().ComputeHash(byteSource)

            Return ascii.GetString(byteHash)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Concatenates the strings without a separator before hashing, so {"ab","c"} and {"a","bc"}
    ''' produce the same hash. A null or empty array gives "".
    ''' </summary>
    Friend Shared Function Get_hash_forStringArray(sa As String()) As String
        Try
            If sa Is Nothing OrElse sa.Length = 0 Then Return ""
            Dim txt As String = String.Empty
            For Each st As String In sa
                txt &= st
            Next
            Dim ascii As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")
            Dim byteSource() As Byte = ascii.GetBytes(txt)
            Dim byteHash() As Byte = HashAlgorithm.Create().ComputeHash(byteSource)

            Return ascii.GetString(byteHash)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Normalises a marked filter with CleanGroupFilter and hashes the result, so equivalent
    ''' spellings of one DN produce one hash. Anything that cleans to empty hashes to String.Empty.
    ''' </summary>
    Private Shared Function Get_hash_forGroupName(search_string_with_domain_filter_entries As String) As String
        Try
            search_string_with_domain_filter_entries = CleanGroupFilter(search_string_with_domain_filter_entries)
            If String.IsNullOrEmpty(search_string_with_domain_filter_entries) Then Return String.Empty

            Return Get_hash_forString(search_string_with_domain_filter_entries)
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    Private Shared Function CleanGroupFilter(search_string_with_domain_filter_entries As String) As String
        Dim res As String = ""
        Try
            search_string_with_domain_filter_entries = search_string_with_domain_filter_entries.Trim.ToLower
            If search_string_with_domain_filter_entries.Contains(CONST_ADGROUP_FILTER_MARKER_Lower) = False Then Return String.Empty

            Dim startgrp As Integer = search_string_with_domain_filter_entries.IndexOf(CONST_ADGROUP_FILTER_MARKER_Lower)
            If startgrp < 0 Then Return String.Empty

            Dim f = search_string_with_domain_filter_entries.Substring(startgrp + CONST_ADGROUP_FILTER_MARKER_Lower.Length, search_string_with_domain_filter_entries.Length - startgrp - CONST_ADGROUP_FILTER_MARKER_Lower.Length).Trim
            Dim part As String()
            If f.Contains(",") Then
                part = f.Split(","c)
            Else
                part = {f.Trim}
            End If
            For Each p In part
                If String.IsNullOrEmpty(p.Trim) Then Continue For
                res &= p.Trim & ","
            Next
            ' Each pass removes the space before one "=". Left keeps the text up to the space and
            ' Right keeps everything from "=" on, so "cn =x" becomes "cn=x".
            Do While res.Contains(" =")
                Dim iss As Integer = res.IndexOf(" =")
                Dim lft As String = Left(res, iss)
                Dim rght As String = Right(res, res.Length - iss - 1)
                res = lft & rght
            Loop
            ' Each pass removes the space after one "=". Left keeps the text through "=" and Right
            ' skips the single following space, so "cn= x" becomes "cn=x".
            Do While res.Contains("= ")
                Dim iss As Integer = res.IndexOf("= ")
                Dim lft As String = Left(res, iss + 1)
                Dim rght As String = Right(res, res.Length - iss - 2)
                res = lft & rght
            Loop
            Do While res.EndsWith(",")
                res = Left(res, res.Length - 1)
            Loop
        Catch ex As Exception
        End Try
        Return res
    End Function


    ''' <summary>
    ''' Returns the SID of the account the current thread runs as, or String.Empty when
    ''' UserPrincipal.Current cannot be resolved, for example outside a domain.
    ''' </summary>
    Public Shared Function GetCurrentUserSID() As String
        Try
            Return AccountManagement.UserPrincipal.Current.Sid.ToString()
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

End Class
