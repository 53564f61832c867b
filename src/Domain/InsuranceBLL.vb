Namespace Cylaza.Mediware.CAS.Domain
    Public Class InsuranceBLL
        ''' <summary>Insurance companies whose name holds the filter.</summary>
        Public Function GetInsurance(ByVal filter As String) As DataTable
            ' The filter is bound as a parameter and matched case-insensitively anywhere in the
            ' name, so an empty filter lists every company. LoadAjax reads the NAME, CODE and TYPE
            ' aliases.
            Return GetTable("SELECT INSC_NAME AS NAME, INS_CODE AS CODE, INSC_TYPE AS TYPE FROM INSURANCE WHERE UPPER(INSC_NAME) LIKE CONCAT('%', UPPER(@filter), '%') ORDER BY INSC_NAME", "@filter", filter)
        End Function
    End Class
End Namespace
