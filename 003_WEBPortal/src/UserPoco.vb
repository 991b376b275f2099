''' <summary>
''' A portal login, a row of UserPocoes.
''' </summary>
Public Class UserPoco
    Public Property Id As Integer
    Public Property LoginName As String
    Public Property pw As String
    Public Property LastLoginTimeStamp As Date?
    Public Property IsWOLPortalAdmin As Boolean
    Public Overridable Property PCs As ICollection(Of PcPoco) = New List(Of PcPoco)
End Class
