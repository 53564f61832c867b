' Builds the HTML preview shown before a patient's lab results are emailed, and exposes it as a
' shared page method. It looks up the patient, then filters the selected result rows by print
' status and hidden-result permission. The kept rows are stored in session under "PrintData", and
' the patient's email is checked. It then returns a markup fragment with patient details and
' Send/Cancel buttons. Plain-text replies starting with "W " signal a warning and "F " a failure;
' anything else is markup. A separate routine sets a hidden field from an app setting.
Imports System.Web
Imports System.Web.Services
Imports System.Data.SqlClient

Imports System.Text
Imports System.Configuration
Imports Cylaza.FrameWork.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.Core.Services.Data.Utility
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization


Partial Public Class LR_ResultVerificationHome
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Hidden input that getwbKeys sets to "Y" when the sampleCancelAster setting is 1.
    ''' </summary>
    Protected WithEvents hdnsampleCancel As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents btnCancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

#Region " Web Methods "
    <WebMethod()> _
    Public Shared Function ResultMail(ByVal paramData As Dictionary(Of String, String)) As String
        Try
            ' A missing key in paramData throws and ends in the catch-all "F" reply, as does a
            ' Nothing value when Trim is called.
            Dim ptNo As String = paramData.Item("ptNo")
            If ptNo.Trim.Length > 0 Then
                Dim sb As New System.Text.StringBuilder
                Dim objBll As New PatientBLL
                Dim ds As New DataTable
                ' Only the patient number is passed; the other two lookup arguments are empty
                ' strings, and only the first returned row is read below.
                ds = objBll.GetPatientById(ptNo, "", "")
                If ds.Rows.Count > 0 Then
                    ' Get Allow to view hidden result Menu
                    Dim dtMenu As DataTable = New MenuBLL().GetUserMenuData(CStr(HttpContext.Current.Session("HoCode")), CStr(HttpContext.Current.Session("UserCode")), CStr(HttpContext.Current.Session("UserName")), "LR", "S", "")
                    Dim accessHidRes As Integer = 0
                    ' Access to hidden results is granted when at least one menu row for the
                    ' session user carries this unique id; the count itself is not used otherwise.
                    accessHidRes = dtMenu.Select("CMENU_UNIQUEID='ALLOW_TO_VIEW_HIDDEN_RESU'").Count
                    Dim dt As DataTable = New DataTable
                    Dim objpdc As New LabResultBLL
                    ' Create DataTable Columns
                    dt.Columns.Add("BmcSlno")
                    ' Columns are added without a type, so each holds its value as a String.
                    dt.Columns.Add("BmcCnt")
                    dt.Columns.Add("BmNo")
                    dt.Columns.Add("PdCode")
                    dt.Columns.Add("PdSubCode")
                    dt.Columns.Add("REPTYPE")
                    dt.Columns.Add("PGCODE")
                    Dim dtResults As New DataTable

                    ' Result rows come from the "BmcSlno" value in the request rather than from
                    ' the patient looked up above.
                    dtResults = objpdc.GetSelectedResultForMail(paramData.Item("BmcSlno"))


                    ' Rows whose tsc_printed is "B" are dropped. Other rows are copied when they
                    ' are not hidden, or when they are hidden and the user has access. For
                    ' example, a row with tsc_printed "N" and tsc_resulthideParam "Y" is kept only
                    ' when accessHidRes is 1 or more.
                    For Each dr In dtResults.Rows
                        Dim dr1 = dt.NewRow
                        If Not dr("tsc_printed") = "B" Then
                            ' Add to  Hidden Data

                            If dr("tsc_resulthideParam") = "Y" Then

                                If accessHidRes > 0 Then
                                    dr1("BmcSlno") = dr("BMC_SLNO")
                                    dr1("BmcCnt") = dr("BMC_CNT")
                                    dr1("BmNo") = dr("BM_NO")
                                    dr1("PdCode") = dr("pd_code")
                                    dr1("PdSubCode") = dr("TSC_PDCODESUB")
                                    dr1("REPTYPE") = dr("PDC_TESTREPTYPE")
                                    dr1("PGCODE") = dr("PG_CODE")
                                    dt.Rows.Add(dr1)
                                End If
                            Else
                                dr1("BmcSlno") = dr("BMC_SLNO")
                                dr1("BmcCnt") = dr("BMC_CNT")
                                dr1("BmNo") = dr("BM_NO")
                                dr1("PdCode") = dr("pd_code")
                                dr1("PdSubCode") = dr("TSC_PDCODESUB")
                                dr1("REPTYPE") = dr("PDC_TESTREPTYPE")
                                dr1("PGCODE") = dr("PG_CODE")
                                dt.Rows.Add(dr1)
                            End If

                        End If
                    Next

                    'Print Functions
                    HttpContext.Current.Session("PrintData") = dt
                    ' The session value is already assigned just above, so an empty table stays in
                    ' session even when the warning below is returned.
                    If dt.Rows.Count > 0 Then
                        HttpContext.Current.Session("PrintData") = dt
                    Else
                        Return "W No verified result found ! "
                    End If

                    'Send Mail

                    If IsDBNull(ds.Rows(0)("PTC_EMAIL")) Then
                        ' Only a database null is caught here; an empty or malformed address falls
                        ' through to the regex check and gets the invalid-address warning instead.
                        Return "W No Email Address is Given Against Patient ! "

                    Else
                        ' Match pattern for Email Id validation.
                        If System.Text.RegularExpressions.Regex.IsMatch(CStr(ds.Rows(0)("PTC_EMAIL")), "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$") Then


                        Else
                            Return "W Not A Valid  Email Address is Given Against Patient !"

                        End If

                    End If
                    ' Each database or request value is HTML-encoded before it is placed into the
                    ' markup.
                    sb.Append("<table cellspace='0' cellpading='0' style='width: 100%;margin-top: 33px;min-height: 214px;'>")
                    sb.Append("<tr>")
                    sb.Append("<td style='width:20%' ><b>Patient Name:</b></td>")
                    sb.Append("<td style='width:70%'><b style='color: rgba(0, 54, 194, 0.89);'>" & HttpUtility.HtmlEncode(Convert.ToString(ds.Rows(0)("PTC_PTNAME"))) & "</b></td>")
                    sb.Append("<td rowspan='3'><img src='img/email.png' style='  position: fixed;  margin-top: -44px;  margin-left: -52px;  border-radius: 72px;  border: 1px solid white;  box-shadow: -5px 5px 7px gray;'/></td>")
                    sb.Append("</tr>")
                    sb.Append("<tr>")
                    sb.Append("<td style='width:20%'><b>Patient#:</b></td>")
                    sb.Append("<td style='width:70%'><b style='color: rgba(0, 54, 194, 0.89);'>" & HttpUtility.HtmlEncode(Convert.ToString(ds.Rows(0)("PT_NO"))) & "</b></td>")
                    sb.Append("</tr>")
                    sb.Append("<tr>")
                    sb.Append("<td style='width:20%'><b>Email:</b></td>")
                    sb.Append("<td style='width:70%'><b style='color: rgba(0, 54, 194, 0.89);'>" & HttpUtility.HtmlEncode(Convert.ToString(ds.Rows(0)("PTC_EMAIL"))) & "</b></td>")
                    sb.Append("</tr>")
                    sb.Append("<tr>")
                    sb.Append("<td style='width:20%'><b>Bill#:</b></td>")
                    ' bmNo is read from the request only at this point, so a missing key fails
                    ' late, after the session has already been updated.
                    sb.Append("<td><b style='color: rgba(0, 54, 194, 0.89);'>" + HttpUtility.HtmlEncode(paramData.Item("bmNo").Trim) + "</b></td>")
                    sb.Append("</tr>")
                    sb.Append("</table>")

                    sb.Append("<div style='width:100%; background-color: rgb(0, 114, 198);'>")
                    sb.Append("<div style='width: 100%; float: left;background-color: rgb(0, 114, 198);height: 30px;padding-top: 12px;margin-left: -6px;padding-left: 9px;'>")
                    ' The buttons are plain inputs; no handler is attached in this markup, so
                    ' anything acting on them must locate them by id.
                    sb.Append("<input type='button' id='btnSend' style=' float: left;' value='Send Mail' class='NewButton' title='click Here To Send Mail' />&nbsp;&nbsp;&nbsp;<input type='button' style='width: 17%; float: left;margin-left: 14px;' id='btnCancel' value='Cancel' class='NewButton' title='click Here To Cancel' />")
                    ' Both status blocks start with display:none, so neither shows until something
                    ' changes their style.
                    sb.Append("<div style='display:none;float: left;' id='DivSendingLoading'><img style='height: 18px;' src='../PP/img/loading.gif' id='imgloading' /><label>Sending Mail.....</label></div><div style='display:none;float: left;' id='DivSendingCompleted'>Sending Completed</div>")
                    sb.Append("</div>")

                    Return sb.ToString
                Else
                    ' The same warning covers both an unknown patient and a blank patient number.
                    Return "W Patient Number Not Fount In the Bill! "
                End If
            Else
                Return "W Patient Number Not Fount In the Bill! "
            End If
        Catch ex As Exception
            ' Every exception, whether a missing key, a database error or a failed conversion,
            ' becomes this one reply, and the exception detail is discarded.
            Return "F Failed to process mail !"
        End Try
    End Function

#End Region

#Region "Key Binding"

    ''' <summary>
    ''' Reads sampleCancelAster from app settings and sets hdnsampleCancel to "Y" only when the
    ''' value is 1; for any other value the hidden field keeps whatever it held before.
    ''' </summary>
    Public Sub getwbKeys()
        Dim sampleCancelAster As Integer = 0
        sampleCancelAster = ConfigurationManager.AppSettings("sampleCancelAster")
        If IsNothing(sampleCancelAster) Then
            sampleCancelAster = 0
        End If
        If sampleCancelAster = 1 Then
            hdnsampleCancel.Value = "Y"
        End If
    End Sub


#End Region
End Class
