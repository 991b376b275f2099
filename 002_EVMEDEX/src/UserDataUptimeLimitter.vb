''' <summary>
''' Holds one user or group record whose ID is never empty: the parameterless constructor, or an id
''' that is null or empty, gets a new GUID string instead. ToString gives the full name followed by
''' the distinguished name in parentheses. The nested comparers order records by FullName with
''' String.CompareTo. ASC_UserDataComparer sorts ascending, and DEC_UserDataComparer sorts
''' descending by swapping the operands. BL sorts its merged group list with the ascending comparer.
''' The _internal members start with a rest time of Integer.MaxValue minutes, the already-added flag
''' set to false, and an empty per-client hashtable.
''' </summary>
Public Class UserDataUptimeLimitter


    Public Sub New()

        Me.New(System.Guid.NewGuid.ToString)

    End Sub

    Public Sub New(id As String)

        If String.IsNullOrEmpty(id) Then
            Me.ID = System.Guid.NewGuid.ToString
        Else
            Me.ID = id
        End If

    End Sub

    Public Overrides Function ToString() As String
        Return Me.FullName & " (" & Me.DistinguishedName & ")"
    End Function

    Public Property ID As String
    Public Property Enabled As Boolean
    Public Property CurrentTrackingTimeDateStamp As Date = Nothing
    Public Property FullName As String
    Public Property SID As String
    Public Property ObjectGUID As String
    Public Property DistinguishedName As String
    Public Property IsGroup As Boolean = False
    Public Property AssignedProfile_id As String
    Public Property MinutesUpToday As Integer = 0
    Public Property IsProducedFromGroupID As String
    Public Property _internalAlreadyAddedLoadedTimingFlag As Boolean = False
    Public _internalUptimesPerClient_HT As New Hashtable
    Public Property _internalRestTimeInMinutesForToday As Integer = Integer.MaxValue
    Public Property _internalLastConnectedTime As Date

    Public Class ASC_UserDataComparer
        Implements IComparer(Of UserDataUptimeLimitter)

        Public Function Compare(x As UserDataUptimeLimitter, y As UserDataUptimeLimitter) As Integer Implements IComparer(Of UserDataUptimeLimitter).Compare

            Return x.FullName.CompareTo(y.FullName)

        End Function
    End Class
    Public Class DEC_UserDataComparer
        Implements IComparer(Of UserDataUptimeLimitter)

        Public Function Compare(x As UserDataUptimeLimitter, y As UserDataUptimeLimitter) As Integer Implements IComparer(Of UserDataUptimeLimitter).Compare

            Return y.FullName.CompareTo(x.FullName)

        End Function
    End Class

End Class
