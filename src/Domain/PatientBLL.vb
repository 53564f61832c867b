Namespace Cylaza.Mediware.CAS.Domain
    Public Class PatientBLL
        ''' <summary>The patient with this number; the callers pass empty strings for the other two arguments.</summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal extra1 As String, ByVal extra2 As String) As DataTable
            Return GetTable("SELECT PT_NO, PTC_PTNAME, PTC_EMAIL FROM PATIENT WHERE PT_NO = @pt", "@pt", ptNo)
        End Function
    End Class
End Namespace
