Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core.LookupCore
Imports System.Data
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Core.PatientCore
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports CylazaFx40.Mediware.CAS.Domain
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class LR_ResultVerificationHome
    Inherits System.Web.UI.Page

    Protected WithEvents ddlCancelreason As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtFdate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtTdate As System.Web.UI.HtmlControls.HtmlInputText
    Public LoadParam As String
    Protected WithEvents hdnSMSParam As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCancelReasonParam As HtmlControls.HtmlInputHidden
    Protected WithEvents cmbWiseSelection As HtmlControls.HtmlSelect
    Protected WithEvents cmbClinic As HtmlControls.HtmlSelect
    Protected WithEvents chkDoubleVeri As HtmlControls.HtmlInputCheckBox
    Protected WithEvents lblDblVeri As HtmlControls.HtmlGenericControl
    Protected WithEvents divNurseStationSel As HtmlControls.HtmlGenericControl
    Protected WithEvents hdnNSCode As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnpdcode As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnbillno As HtmlControls.HtmlInputHidden
    Protected WithEvents hdncntrl As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdndblver As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnproresult As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdHome As System.Web.UI.UpdatePanel

    ''' <summary>
    ''' Each request first checks the session and hides the master page's sample-collection
    ''' selector. Controls are filled only on the first load; getwbKeys at the end runs on postbacks
    ''' too.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFn.CheckSession()
        Dim divSampleColSelection As HtmlControls.HtmlGenericControl = DirectCast(Master.FindControl("DivSampleColSelection"), HtmlControls.HtmlGenericControl)
        divSampleColSelection.Visible = False
        LoadParam = System.Configuration.ConfigurationManager.AppSettings("LabResultLoadHomeFormat")
        If IsNothing(LoadParam) = True Then
            ' A missing LabResultLoadHomeFormat setting becomes the string "0", because LoadParam
            ' is a String.
            LoadParam = 0
        End If
        If Not IsPostBack Then
            Dim objResBll As New LabResultBLL
            Dim objPara As New LABParameterSettingDTO
            Dim dblveri As Integer
            ' The back-days parameter sets the default range start. For example, 7 back days on
            ' 15/03 gives a from-date of 08/03. Invariant culture keeps the slashes whatever the
            ' server culture is.
            Dim labBackDays As Integer = objResBll.GetLabBackdaysParameter(Session("HoCode"))
            txtFdate.Value = DateTime.Now.AddDays(-(labBackDays)).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            txtTdate.Value = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            LoadClinic()
            _genFn.CheckSession()
            ' The lab outlet code is trimmed and stored under both LbCode and OutletCode. The lab
            ' parameter lookup just below and FillcmbWiseSelection read it from there.
            Session("LbCode") = objResBll.GetLabOutLet(Session("HoCode").ToString().Trim()).Trim()

            Session("OutletCode") = Session("LbCode")
            objPara = objResBll.GetLabParameter(Session("HoCode"), Session("LbCode"))

            lblDblVeri.InnerText = objPara.DblVerfiTestCaption.Trim
            ' LoadRights must run before the next line, which reads its table back from
            ' ViewState("Rights").
            LoadRights()
            ' Any menu row with this unique id shows the double-verification label and checkbox
            ' and pre-checks the box. With zero rows, both stay hidden.
            dblveri = CType(ViewState("Rights"), DataTable).Select("CMENU_UNIQUEID='DOUBLE_VERI_TESTAPPROVAL'").Count
            If dblveri > 0 Then
                lblDblVeri.Visible = True
                chkDoubleVeri.Visible = True
                chkDoubleVeri.Checked = True
            Else
                lblDblVeri.Visible = False
                chkDoubleVeri.Visible = False

            End If
            hdnSMSParam.Value = objPara.SendSMSResultReady
            hdnCancelReasonParam.Value = objPara.ShowCancelReason
            ' The cancel-reason dropdown is loaded only when the lab parameter is exactly "Y".
            If hdnCancelReasonParam.Value = "Y" Then
                FillCancelReason()
            End If
            FillcmbWiseSelection()
            ' Procedure groups are built here only when no group codes have been posted back yet
            ' in hdnNSCode.
            If Len(hdnNSCode.Value) = 0 Then
                FillProcedures()
            End If

        End If
        getwbKeys()
    End Sub
    ''' <summary>
    ''' The three fixed search modes are always added. Service-number search is added only when the
    ''' lab parameter EnableSrvceNosearch is "Y". If an exception occurs, the error is logged and
    ''' the list is left as far as it got.
    ''' </summary>
    Sub FillcmbWiseSelection()
        Try
            Dim objResBll As New LabResultBLL
            Dim objmpara As LABParameterSettingDTO
            Dim lbcode As String = ""
            ' If the outlet code is not yet in session, it is looked up again from HoCode in the
            ' same way as in Page_Load.
            If IsNothing(Session("LbCode")) = True Then
                lbcode = objResBll.GetLabOutLet(Session("HoCode").ToString().Trim()).Trim()
            Else
                lbcode = Session("LbCode").ToString()
            End If
            objmpara = objResBll.GetLabParameter(Session("HoCode"), lbcode)
            Dim licmb1 As ListItem
            licmb1 = New ListItem("Bill# Wise", "BW")
            cmbWiseSelection.Items.Add(licmb1)
            licmb1 = New ListItem("Patient# Wise", "PW")
            cmbWiseSelection.Items.Add(licmb1)
            licmb1 = New ListItem("Sample# Wise", "SW")
            cmbWiseSelection.Items.Add(licmb1)
            If objmpara.EnableSrvceNosearch = "Y" Then
                licmb1 = New ListItem("Service# Wise", "SR")
                cmbWiseSelection.Items.Add(licmb1)
            End If
        Catch ex As Exception
            _genFn.AddToLogFile("Method Name : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl + " Exception Source : " + ex.Source, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' The "--Select--" entry with value "0" goes first whether reasons were found or not, so an
    ''' empty master still leaves one choice. On error, the list is logged and a client error box is
    ''' shown.
    ''' </summary>
    Private Sub FillCancelReason()
        Dim objResBll As New LabResultBLL
        Try
            Dim _dtCancel As New DataTable
            _dtCancel = objResBll.GetLabCancelReasonMaster()
            If Not IsNothing(_dtCancel) AndAlso _dtCancel.Rows.Count > 0 Then
                ddlCancelreason.DataSource = _dtCancel
                ddlCancelreason.DataValueField = "RS_CODE"
                ddlCancelreason.DataTextField = "RSC_DESC"
                ddlCancelreason.DataBind()
                ddlCancelreason.Items.Insert(0, New ListItem("--Select--", "0"))
            Else
                ddlCancelreason.Items.Insert(0, New ListItem("--Select--", "0"))
            End If
        Catch ex As Exception
            _genFn.AddToLogFile("Error On FillCancelReason()", ex.Message, "")
            _genFn.RunScript(Me, "ShowError('Error','Something Wrong Happens !');", True)
        End Try
    End Sub

    ''' <summary>
    ''' The user's LR menu rows are kept in ViewState so that Page_Load can count rights from the
    ''' same table.
    ''' </summary>
    Private Sub LoadRights()
        Dim bL As New MenuBLL
        Dim dt_rights As New DataTable
        dt_rights = bL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
        ViewState("Rights") = dt_rights
    End Sub
    ''' <summary>
    ''' Builds the procedure-group picker, sorted by description, and records the chosen group
    ''' codes. When CalFrm is "N", the default, Session("PgCode") is also overwritten. Any other
    ''' value updates only SelPgCode.
    ''' </summary>
    Public Sub FillProcedures(Optional ByVal CalFrm As Char = "N"c)
        Dim dtProcedure As New DataTable
        Dim i As Integer
        Dim GetCode As String
        GetCode = ""
        Dim chk As String = ""
        Dim strSel As String = ""
        Dim ClickLi As String = ""
        Dim objResBll As New LabResultBLL
        dtProcedure = objResBll.GetProcedureGroups(Request("Module"), Session("UserCode"))
        ' A PgCode already in session takes precedence over whatever hdnNSCode held.
        If Not IsNothing(Session("PgCode")) Then
            hdnNSCode.Value = Session("PgCode")
        End If
        If dtProcedure.Rows.Count > 0 Then
            strSel = "<ul><span style=""line-height: 10px;margin-top: -10px;"" class='DocSelTitle'><input type='checkbox' id='ChkAll' runat='server' style='float: left;margin-right: 19px;'/>Change Procedure Groups</span> <img id='imgNurseClose' src='../Img/whiteclose.png' title='Close' class='BoxClose' style='background: rgb(100, 93, 93);width: 14px;height: 14px;margin-right: 6px;margin-top:19px;'>"
            For Each procedureGroup As DataRow In dtProcedure.Select("", "PGC_DESC")
                ' With a saved list, a group is ticked only if its PG_CODE exactly matches one
                ' comma-separated entry. With no list, every group is ticked.
                If hdnNSCode.Value <> "" Then
                    If hdnNSCode.Value.Split(","c).Contains(CStr(procedureGroup("PG_CODE").ToString)) Then
                        ClickLi = " class='Active' "
                        chk = " checked='checked' "
                        ' Codes collect with a trailing comma. Saved list "A,C" and groups A, B, C
                        ' give "A,C,", which is trimmed to "A,C" below.
                        GetCode &= procedureGroup("PG_CODE") & ","
                    Else
                        ClickLi = ""
                        chk = ""
                    End If
                Else
                    ClickLi = " class='Active' "
                    chk = " checked='checked' "
                    GetCode &= procedureGroup("PG_CODE") & ","
                End If
                ' The counter gives the checkboxes ids chkProcedure1, chkProcedure2 and so on,
                ' numbered in description order rather than by code.
                i = i + 1
                strSel &= "<li data-Nscode=" & procedureGroup("PG_CODE") & "><a href='#' " & ClickLi & "><input type='checkbox' " & chk & " id=chkProcedure" & i.ToString & " style='float: left;margin-right: 19px;top: 3px;'/>" & Trim(StrConv(Trim(CStr(procedureGroup("PGC_DESC"))), VbStrConv.ProperCase)) & "</a></li>"
            Next
            strSel &= "</ul>"
            strSel &= "<input type='button' class='NewButton' id='btnNurseOk' value='Ok' runat='server' style='width: 55px;margin-left: 147px;margin-top: 5px;margin-bottom: 5px;'/>"
            strSel &= "<input type='button' class='NewButton' id='btnNurseClose' value='Cancel' runat='server' style='width: 55px;margin-left: 4px' />"
            divNurseStationSel.InnerHtml = strSel
            Session("SelPgCode") = GetCode.Trim.TrimEnd(","c)
        Else
            ' When there are no groups, the panel is emptied and hidden on the client, and
            ' SelPgCode is left untouched. PgCode can still be set to an empty string below.
            divNurseStationSel.InnerHtml = ""
            _genFn.RunScript(Me, "$('#divNurseStationSel').hide();", True)
        End If
        If CalFrm = "N" Then
            Session("PgCode") = GetCode.Trim.TrimEnd(","c)
        End If
    End Sub
    ''' <summary>
    ''' The blank "--Hospital --" entry is inserted only when hospitals are returned. With no rows,
    ''' the dropdown has no items at all.
    ''' </summary>
    Private Sub LoadClinic()
        Try
            Dim dtHos As New Data.DataTable
            Dim objbil As New LabResultBLL
            dtHos = objbil.GetMultiHospitals("")
            Dim itmblank As ListItem
            itmblank = New ListItem("--Hospital --", "")
            If dtHos.Rows.Count > 0 Then
                cmbClinic.DataSource = dtHos
                cmbClinic.DataTextField = "MHC_DESC"
                cmbClinic.DataValueField = "MH_CODE"
                cmbClinic.DataBind()
                cmbClinic.Items.Insert(0, itmblank)
            End If

        Catch ex As Exception
            _genFn.AddToLogFile("Error On LoadClinic", ex.Message, "")
            _genFn.RunScript(Me, "ShowError('Error','Something Wrong Happens !');", True)
        End Try
    End Sub
    Protected Sub btndummy_ServerClick(sender As Object, e As EventArgs) Handles btndummy.ServerClick
        Dim dtproc As DataTable
        Dim objres As New LabResultBLL

        ' The double-verification flag wins over the pending-result flag. The two booleans passed
        ' are (True, False), (False, True) or both False accordingly.
        If hdndblver.Value = "Y" Then
            ' Each comma in the procedure list becomes "','". For example, "P1,P2" is sent as
            ' "P1','P2", and the bill number is trimmed.
            dtproc = objres.GetResultVerificationCheck(hdnpdcode.Value.Trim().Replace(",", "','"), System.Web.HttpContext.Current.Session("lbCode"), hdnbillno.Value.Trim(), True, False)
        ElseIf hdnproresult.Value = "Y" Then
            dtproc = objres.GetResultVerificationCheck(hdnpdcode.Value.Trim().Replace(",", "','"), System.Web.HttpContext.Current.Session("lbCode"), hdnbillno.Value.Trim(), False, True)

        Else
            dtproc = objres.GetResultVerificationCheck(hdnpdcode.Value.Trim().Replace(",", "','"), System.Web.HttpContext.Current.Session("lbCode"), hdnbillno.Value.Trim(), False, False)

        End If
        If dtproc.Rows.Count > 0 Then

            Dim chk As String = ""
            Dim i As Integer = 0
            For Each dr As DataRow In dtproc.Select("")
                chk &= "<tr><td><input type='checkbox' id='ChkAll' class='chkAcc' runat='server' checked='checked' /></td><td>'" & dr("PDC_DESC") & "' </td></tr>"
                i = i + 1
            Next
        End If
        ' The client script that shows the check-all table runs whether or not any rows came back.
        _genFn.RunScript(Me, "showcheckalltbl();", True)
    End Sub

End Class
