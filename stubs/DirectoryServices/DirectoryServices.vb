' Stand-in for System.DirectoryServices, System.DirectoryServices.ActiveDirectory and the COM class
' ADSystemInfo: the calls that the program makes, answered from the directory file (DirectoryFile).

Namespace System.DirectoryServices

    Public Enum AuthenticationTypes
        Secure = 1
    End Enum

    Public Enum SearchScope
        OneLevel = 1
    End Enum

    Public Class DirectoryEntry
        Implements IDisposable
        Public ReadOnly Property Path As String
        Public ReadOnly Property Properties As New PropertyCollection

        Public Sub New(path As String, username As String, password As String, authenticationType As AuthenticationTypes)
            Me.Path = path
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' An entry's attributes by name, ignoring case; an attribute the entry lacks has no values.
    ''' </summary>
    Public Class PropertyCollection
        Private ReadOnly Values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(propertyName As String) As PropertyValueCollection
            Get
                If Not Values.ContainsKey(propertyName) Then Values(propertyName) = New PropertyValueCollection
                Return Values(propertyName)
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Inherits List(Of Object)

        ''' <summary>
        ''' Nothing without values, the value when there is one, else all of them.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return If(Count = 0, Nothing, If(Count = 1, Me(0), ToArray()))
            End Get
        End Property
    End Class

    Public Class DirectorySearcher
        Implements IDisposable
        Private ReadOnly SearchRoot As DirectoryEntry
        Private ReadOnly Filter As String

        Public Sub New(searchRoot As DirectoryEntry, filter As String, propertiesToLoad As String(), scope As SearchScope)
            Me.SearchRoot = searchRoot
            Me.Filter = filter
        End Sub

        ''' <summary>
        ''' The entries directly under the domain root of the search root's path (LDAP://domain)
        ''' whose attribute holds the value of the filter attribute=value.
        ''' </summary>
        Public Function FindAll() As SearchResultCollection
            Dim dir = DirectoryFile.Open(SearchRoot.Path.Substring("LDAP://".Length))
            Dim f = Filter.Trim("("c, ")"c).Split("="c)
            Dim result As New SearchResultCollection
            For Each e In dir.Entries
                Dim dn As String = e.Properties("distinguishedName").Value
                If dn.EndsWith("," & dir.RootDN) AndAlso Not dn.Substring(0, dn.Length - dir.RootDN.Length - 1).Contains(",") AndAlso e.Properties(f(0)).Contains(f(1)) Then
                    result.Add(New SearchResult With {.Properties = e.Properties})
                End If
            Next
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Public Property Properties As PropertyCollection
    End Class

    Public Class SearchResultCollection
        Inherits List(Of SearchResult)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace System.DirectoryServices.ActiveDirectory

    Public Class Domain
        Public ReadOnly Property Name As String
        Public ReadOnly Property Forest As Forest

        Private Sub New(name As String)
            Me.Name = name
            Forest = New Forest With {.RootDomain = Me}
        End Sub

        ''' <summary>
        ''' The domain of the directory file; throws without one, as outside a domain.
        ''' </summary>
        Public Shared Function GetCurrentDomain() As Domain
            Return New Domain(DirectoryFile.Open().DnsName)
        End Function

        Public Shared Function GetComputerDomain() As Domain
            Return GetCurrentDomain()
        End Function
    End Class

    ''' <summary>
    ''' A forest of one domain.
    ''' </summary>
    Public Class Forest
        Public Property RootDomain As Domain
    End Class

End Namespace

''' <summary>
''' Stand-in for the COM class that CreateObject("ADSystemInfo") makes.
''' </summary>
<System.Runtime.InteropServices.ProgId("ADSystemInfo")>
Public Class ADSystemInfo
    ''' <summary>
    ''' The NetBIOS name of the directory's domain, empty without one.
    ''' </summary>
    Public ReadOnly Property DomainShortName As String
        Get
            Return If(DirectoryFile.Load()?.NetBiosName, "")
        End Get
    End Property
End Class
