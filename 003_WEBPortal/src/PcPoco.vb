''' <summary>
''' A PC of a portal user.
''' </summary>
Public Class PcPoco
    Public Property Id As Integer
    Public Property UserId As Integer
    Public Overridable Property User As UserPoco
End Class
