Imports System.Web

Namespace Passwordstate

    Public Class Common

        ''' <summary>
        ''' On a session that holds no signed-in account yet, this records the request's account
        ''' and the session timeout that web.config gives, as Session("InactivityTimeout").
        ''' </summary>
        Public Shared Sub QuerySessionStatus(ByVal strPage As String)
            Dim Session As SessionState.HttpSessionState = HttpContext.Current.Session
            If Session("LoginName") Is Nothing Then
                Session("LoginName") = HttpContext.Current.User.Identity.Name
                Session("InactivityTimeout") = Session.Timeout
            End If
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            Return "<style type=""text/css"">body { font-family: Arial, sans-serif; font-size: 12px; }</style>"
        End Function

        Public Shared Function QueryValueExistsInDataTable(ByVal dataTable As DataTable, ByVal ColumnName As String, ByVal Value As String) As Boolean
            For Each row As DataRow In dataTable.Rows
                If row(ColumnName).ToString = Value Then Return True
            Next
            Return False
        End Function

        Public Shared Function GetCurrentDateTime() As DateTime
            Return DateTime.Now
        End Function

    End Class

    Public Class SecurityAdmin

        ''' <summary>
        ''' True when the session's account holds the role.
        ''' </summary>
        Public Shared Function QueryIfSecurityAdminRole(ByVal Role As String) As Boolean
            Return PasswordResetPortal.QueryDatabase("SELECT * FROM [PR_SecurityAdmins] WHERE ([LoginName] = ?) AND ([Role] = ?)", HttpContext.Current.Session("LoginName"), Role).Rows.Count > 0
        End Function

    End Class

End Namespace
