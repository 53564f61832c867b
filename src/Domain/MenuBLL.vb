Namespace Cylaza.Mediware.CAS.Domain
    Public Class MenuBLL
        ''' <summary>The user's rights in a module: one CMENU_UNIQUEID a row (table USERRIGHTS).</summary>
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal moduleCode As String, ByVal menuType As String, ByVal extra As String) As DataTable
            Return GetTable("SELECT CMENU_UNIQUEID FROM USERRIGHTS WHERE HO_CODE = @ho AND US_CODE = @user AND CMENU_MODULE = @module", "@ho", hoCode, "@user", userCode, "@module", moduleCode)
        End Function
    End Class
End Namespace
