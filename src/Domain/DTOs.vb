Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The lab outlet's settings (table LABPARAMETER).</summary>
    Public Class LABParameterSettingDTO
        ''' <summary>
        ''' GetLabParameter copies these four settings as text from the LABPARAMETER row of the
        ''' hospital and outlet. They stay "" when no row matches, so callers compare flag text
        ''' rather than test for Nothing.
        ''' </summary>
        Public Property DblVerfiTestCaption As String = ""
        Public Property SendSMSResultReady As String = ""
        Public Property ShowCancelReason As String = ""
        Public Property EnableSrvceNosearch As String = ""
    End Class

    ''' <summary>One verification of a result, or of every test of a sample (itemlist).</summary>
    Public Class LabResultVerifyDTO
        ''' <summary>
        ''' UpdateResultChecking uses PdCode, PdCodeSub and BmcCnt only when itemlist is Nothing or
        ''' empty. In that case they name the single result to update.
        ''' </summary>
        Public Property PdCode As String
        Public Property PdCodeSub As String
        Public Property pdcodes As String
        Public Property PdCodeSubs As String
        ''' <summary>
        ''' When itemlist holds items, UpdateResultChecking runs one UPDATE per item. Each UPDATE
        ''' takes BmcSlno, Checked, LtCode, ResultHide, CancelReason and UserCode from this object
        ''' and the row keys from the item.
        ''' </summary>
        Public Property itemlist As List(Of LabResultVerifyDTOList)
        Public Property BmcCnt As String
        Public Property BmcSlno As String
        Public Property BmDate As DateTime
        Public Property BmNo As String
        Public Property Checked As String
        Public Property Enterd As String
        Public Property LtCode As String
        Public Property MultiHospitalCode As String
        Public Property ProDescription As String
        ''' <summary>
        ''' CancelResultChecking reads only BmcSlno, SmcSlno, CancelReason and UserCode. It marks
        ''' every test of that sample.
        ''' </summary>
        Public Property PtNo As String
        Public Property SmcSlno As String
        Public Property ResultHide As String
        Public Property ResultType As String
        Public Property TSD_DATE As DateTime
        Public Property UserCode As String
        Public Property DblVeri As String
        Public Property CancelReason As String
    End Class

    ''' <summary>One test of a sample in a group verification.</summary>
    Public Class LabResultVerifyDTOList
        ''' <summary>
        ''' For each item, UpdateResultChecking's WHERE clause takes PdCode, PdCodeSub and bmc_cnt
        ''' together with the parent's BmcSlno.
        ''' </summary>
        Public Property PdCode As String
        Public Property pdcodemain As String
        Public Property PdCodeSub As String
        Public Property bmc_cnt As String
    End Class
End Namespace
