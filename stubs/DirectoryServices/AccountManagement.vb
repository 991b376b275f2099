' Stand-in for System.DirectoryServices.AccountManagement: users, groups and computers of the
' directory file (DirectoryFile), each a view on its DirectoryEntry.
Imports System.Security.Principal

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Domain = 1
    End Enum

    Public Enum IdentityType
        Sid = 4
        Guid = 5
    End Enum

    Public Class PrincipalContext
        Implements IDisposable

        Friend ReadOnly Directory As DirectoryFile

        Public Sub New(contextType As ContextType, name As String)
            Directory = DirectoryFile.Open(name)
        End Sub

        ''' <summary>
        ''' Every user, group and computer of the directory.
        ''' </summary>
        Friend Function Principals() As IEnumerable(Of Principal)
            Return Directory.Entries.Select(Function(e) Principal.Create(e, Me)).Where(Function(p) p IsNot Nothing)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Principal
        Implements IDisposable

        Friend Entry As DirectoryEntry
        Public ReadOnly Property Context As PrincipalContext

        Protected Sub New(context As PrincipalContext)
            Me.Context = context
        End Sub

        Friend Shared Function Create(entry As DirectoryEntry, context As PrincipalContext) As Principal
            Dim p As Principal
            Select Case entry.Properties("objectClass").Value
                Case "user" : p = New UserPrincipal(context)
                Case "group" : p = New GroupPrincipal(context)
                Case "computer" : p = New ComputerPrincipal(context)
                Case Else : Return Nothing
            End Select
            p.Entry = entry
            Return p
        End Function

        Public ReadOnly Property Name As String
            Get
                Return Entry.Properties("name").Value
            End Get
        End Property

        Public ReadOnly Property SamAccountName As String
            Get
                Return Entry.Properties("samAccountName").Value
            End Get
        End Property

        Public ReadOnly Property DistinguishedName As String
            Get
                Return Entry.Properties("distinguishedName").Value
            End Get
        End Property

        Public ReadOnly Property StructuralObjectClass As String
            Get
                Return Entry.Properties("objectClass").Value
            End Get
        End Property

        Public ReadOnly Property Guid As Guid?
            Get
                Return New Guid(DirectCast(Entry.Properties("objectGUID").Value, Byte()))
            End Get
        End Property

        Public ReadOnly Property Sid As DirectorySid
            Get
                Dim value = New SecurityIdentifier(DirectCast(Entry.Properties("objectSid").Value, Byte()), 0).Value
                Return New DirectorySid(value, Context.Directory.NetBiosName & "\" & SamAccountName)
            End Get
        End Property

        Public Function GetUnderlyingObject() As Object
            Return Entry
        End Function

        ''' <summary>
        ''' The groups that hold this principal as a direct member.
        ''' </summary>
        Public Function GetGroups() As PrincipalSearchResult(Of Principal)
            Return New PrincipalSearchResult(Of Principal)(Context.Principals().Where(Function(g) g.Entry.Properties("member").Contains(DistinguishedName)))
        End Function

        Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As Principal
            If identityType = IdentityType.Sid Then
                ' The first match is returned, whereas the real FindByIdentity throws
                ' MultipleMatchesException when several principals match.
                Return context.Principals().FirstOrDefault(Function(p) p.Sid.Value.Equals(identityValue, StringComparison.OrdinalIgnoreCase))
            End If
            Dim wanted As New Guid(identityValue)
            Return context.Principals().FirstOrDefault(Function(p) p.Guid.Value = wanted)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class UserPrincipal
        Inherits Principal

        Public Sub New(context As PrincipalContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' The directory file keeps no logon times: Nothing, as for an account never used.
        ''' </summary>
        Public ReadOnly Property LastLogon As Date?

        Public Shared Shadows Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
            Return TryCast(Principal.FindByIdentity(context, identityType, identityValue), UserPrincipal)
        End Function

        ''' <summary>
        ''' The user whose account name is this process's user name.
        ''' </summary>
        Public Shared ReadOnly Property Current As UserPrincipal
            Get
                Dim context As New PrincipalContext(ContextType.Domain, Nothing)
                Return context.Principals().OfType(Of UserPrincipal).FirstOrDefault(Function(u) u.SamAccountName.Equals(Environment.UserName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class GroupPrincipal
        Inherits Principal

        Public Sub New(context As PrincipalContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' The direct members.
        ''' </summary>
        Public ReadOnly Property Members As PrincipalSearchResult(Of Principal)
            Get
                Return GetMembers()
            End Get
        End Property

        Public Function GetMembers() As PrincipalSearchResult(Of Principal)
            Return New PrincipalSearchResult(Of Principal)(Context.Principals().Where(Function(m) Entry.Properties("member").Contains(m.DistinguishedName)))
        End Function

        Public Shared Shadows Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As GroupPrincipal
            Return TryCast(Principal.FindByIdentity(context, identityType, identityValue), GroupPrincipal)
        End Function
    End Class

    Public Class ComputerPrincipal
        Inherits Principal

        Friend Sub New(context As PrincipalContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' The computer whose name or account name (name$) is identityValue.
        ''' </summary>
        Public Shared Shadows Function FindByIdentity(context As PrincipalContext, identityValue As String) As ComputerPrincipal
            Return context.Principals().OfType(Of ComputerPrincipal).FirstOrDefault(Function(c) c.Name.Equals(identityValue, StringComparison.OrdinalIgnoreCase) OrElse c.SamAccountName.Equals(identityValue, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class PrincipalSearcher
        Implements IDisposable

        Private ReadOnly QueryFilter As Principal

        Public Sub New(queryFilter As Principal)
            Me.QueryFilter = queryFilter
        End Sub

        ''' <summary>
        ''' The principals of the filter's type.
        ''' </summary>
        Public Function FindAll() As PrincipalSearchResult(Of Principal)
            ' Only the filter's exact type is compared: properties set on the filter are ignored,
            ' while the real PrincipalSearcher also matches them, so here FindAll gives every
            ' principal of that type.
            Return New PrincipalSearchResult(Of Principal)(QueryFilter.Context.Principals().Where(Function(p) p.GetType() Is QueryFilter.GetType()))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class PrincipalSearchResult(Of T)
        Inherits List(Of T)

        Friend Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub
    End Class

    ''' <summary>
    ''' Stand-in for the SecurityIdentifier of Principal.Sid, whose Translate under Mono throws for
    ''' a domain SID: this one answers the account (NETBIOS\account) from the directory.
    ''' </summary>
    Public Class DirectorySid
        Public ReadOnly Property Value As String
        Private ReadOnly Account As String

        Friend Sub New(value As String, account As String)
            Me.Value = value
            Me.Account = account
        End Sub

        Public Function Translate(targetType As Type) As IdentityReference
            ' targetType is ignored and an NTAccount always comes back, while the real
            ' SecurityIdentifier.Translate gives a SecurityIdentifier when that type is asked for.
            Return New NTAccount(Account)
        End Function

        Public Overrides Function ToString() As String
            Return Value
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is DirectorySid AndAlso DirectCast(obj, DirectorySid).Value = Value
        End Function
    End Class

End Namespace
