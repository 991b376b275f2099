Imports System.Data.SqlClient

Public Class DL
    ''' <summary>
    ''' Add user to db
    ''' </summary>
    ''' <param name="userLogin"></param>
    ''' <param name="constr"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddUser(userLogin As String, constr As String)
        ' The lookup ignores case, so "abc" and "ABC" count as one login. If the lookup itself
        ' fails its error is thrown, and no insert is attempted.
        If Not UserExists(userLogin, constr) Then
            AddUsertoDB(userLogin, constr)
        End If
    End Sub

    ''' <summary>
    ''' add user to db
    ''' </summary>
    ''' <param name="userLogin"></param>
    ''' <param name="constr"></param>
    ''' <remarks></remarks>
    Private Shared Sub AddUsertoDB(userLogin As String, constr As String)
        Using con As New SqlConnection(constr)

            ' New rows start with no password, no last login time and without portal admin rights.
            Dim querystring As String = "INSERT INTO UserPocoes (LoginName,pw,LastLoginTimeStamp,IsWOLPortalAdmin) VALUES (@LoginName,@pw,@LastLoginTimeStamp,@IsWOLPortalAdmin)"


            Using query As SqlCommand = New SqlCommand(querystring, con)
                Try
                    query.CommandType = CommandType.Text
                    With query
                        .Parameters.AddWithValue("@LoginName", userLogin)
                        .Parameters.AddWithValue("@pw", DBNull.Value)
                        .Parameters.AddWithValue("@LastLoginTimeStamp", DBNull.Value)
                        .Parameters.AddWithValue("@IsWOLPortalAdmin", False)
                    End With
                Catch ex As Exception
                End Try

                ' The connection is opened only after all parameters are set.
                con.Open()
                query.ExecuteNonQuery()
            End Using
            con.Close()
        End Using
    End Sub
    Friend Shared Sub CheckDBConnection(connectionString As String)
        ' The name is only a probe. The result is ignored; this just runs the lookup query against
        ' UserPocoes, whose failure is thrown to the caller.
        UserExists("dummy", connectionString)
    End Sub
    ''' <summary>
    ''' check if user exists in db
    ''' </summary>
    ''' <param name="userLogin"></param>
    ''' <param name="constr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UserExists(userLogin As String, constr As String) As Boolean
        Try
            Using con As New SqlConnection(constr)
                ' UPPER on both sides makes the match case-insensitive whatever the column
                ' collation is.
                Dim querystring As String = "select * from UserPocoes where UPPER(LoginName) = UPPER(@LoginName)"
                Using query As SqlCommand = New SqlCommand(querystring, con)
                    ' A Nothing login is sent as an empty string, so the parameter always carries
                    ' a value.
                    query.Parameters.AddWithValue("@LoginName", If(userLogin, String.Empty))
                    con.Open()
                    Dim dr As SqlDataReader = query.ExecuteReader()
                    Return dr.HasRows
                End Using
            End Using

        Catch ex As Exception
            ' Any failure, connection or query, is thrown to the caller, not taken for "not found".
            Throw
        End Try
    End Function


End Class
