' Routes requests from callers to ActiveDirectory_CLS and DL. GetADGroupUsers merges the members
' of several groups into one list, keeps each SID once, and sorts the list by full name.
' AddUserToDB inserts a login only if the database has no login that matches it
' case-insensitively. CheckDBConnection passes any connection or query failure to the caller as an
' exception.
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices

Public Class BL


    Public Function GetAllADUserGroup() As List(Of UserDataUptimeLimitter)
        Return ActiveDirectory_CLS.UsersADLib.GetAllADGroups()

    End Function

    ''' <summary>
    ''' GETS ALL Users from given AD groups
    ''' </summary>
    ''' <param name="groups"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetADGroupUsers(groups As List(Of UserDataUptimeLimitter)) As List(Of UserDataUptimeLimitter)
        Dim USER_LIST As New List(Of UserDataUptimeLimitter)
        Dim UNIQUE_USERS_HT As New Hashtable
        For Each group In groups
            Dim members = ActiveDirectory_CLS.GetAllGroupMembers(group)
            For Each person In members
                ' SID is the key for uniqueness. A person in two groups keeps the copy found
                ' first, in order of groups and then of members.
                If Not UNIQUE_USERS_HT.ContainsKey(person.SID) Then
                    UNIQUE_USERS_HT.Add(person.SID, "")
                    USER_LIST.Add(person)
                End If

            Next
        Next

        ' Sorts ascending by FullName, using String.CompareTo.
        USER_LIST.Sort(New UserDataUptimeLimitter.ASC_UserDataComparer())


        Return USER_LIST
    End Function

    Public Sub AddUserToDB(user As String, constr As String)
        DL.AddUser(user, constr)
    End Sub


    ''' <summary>
    ''' Check db connection and if db exists
    ''' </summary>
    ''' <param name="connectionString">connection string to db</param>
    ''' <remarks></remarks>
    Public Sub CheckDBConnection(connectionString As String)
        DL.CheckDBConnection(connectionString)

    End Sub


End Class
