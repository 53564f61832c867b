<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/src/Site.master" Inherits="LR_ResultVerificationHome" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MainContent" runat="server">
<script type="text/javascript" src="LR_ResultVerificationHome.js"></script>
<div id="DivContent">
    <input type="text" id="txtFdate" runat="server" />
    <input type="text" id="txtTdate" runat="server" />
    <select id="cmbClinic" runat="server"></select>
    <select id="cmbWiseSelection" runat="server"></select>
    <input type="text" id="txtID" runat="server" />
    <asp:Image ID="btnSearchVeri" runat="server" ImageUrl="../img/search.png" AlternateText="Search" />
    <select id="cmbType" runat="server"></select>
    <select id="interfacedtest" runat="server"></select>
    <input type="checkbox" id="chkDoubleVeri" runat="server" /><label id="lblDblVeri" runat="server"></label>
    <input type="checkbox" id="chkProresult" runat="server" />
    <input type="text" id="txtPatName" runat="server" />
    <input type="text" id="txtDoctor" runat="server" /><input type="hidden" id="hidDocCode" runat="server" />
    <input type="text" id="txtCust" runat="server" /><input type="hidden" id="hidCustCode" runat="server" />
    <input type="text" id="txtInsu" runat="server" /><input type="hidden" id="hidInsCode" runat="server" />
    <input type="text" id="txtTestName" runat="server" /><input type="hidden" id="hidTestCode" runat="server" />
    <input type="text" id="txtPolNum" runat="server" />
    <input type="button" id="BTNprocessSearch" runat="server" value="Search" />
    <input type="button" id="BtnLoadHome" runat="server" value="Load" />
    <input type="button" id="btnshow" runat="server" value="Show" />
    <div id="DivNurseStation" runat="server"></div>
    <asp:UpdatePanel ID="UpdHome" runat="server" ClientIDMode="AutoID">
        <ContentTemplate>
            <div id="divNurseStationSel" runat="server" ClientIDMode="Static"></div>
            <input type="hidden" id="hdnNSCode" runat="server" ClientIDMode="Static" />
            <input type="hidden" id="hdnpdcode" runat="server" ClientIDMode="Static" />
            <input type="hidden" id="hdnbillno" runat="server" ClientIDMode="Static" />
            <input type="hidden" id="hdncntrl" runat="server" ClientIDMode="Static" />
            <input type="hidden" id="hdndblver" runat="server" ClientIDMode="Static" />
            <input type="hidden" id="hdnproresult" runat="server" ClientIDMode="Static" />
        </ContentTemplate>
        <Triggers>
            <asp:AsyncPostBackTrigger ControlID="BtntempLoadHome" />
            <asp:AsyncPostBackTrigger ControlID="btndummy" />
        </Triggers>
    </asp:UpdatePanel>
    <input type="button" id="BtntempLoadHome" runat="server" value="Load" style="display:none" />
    <input type="button" id="btndummy" runat="server" value="Check All" style="display:none" />
    <asp:UpdateProgress ID="divLoadMessage" runat="server">
        <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
    <div id="DivResultVerification" runat="server"></div>
    <input type="hidden" id="hidLabBackDays" runat="server" />
    <input type="hidden" id="hdnSMSParam" runat="server" />
    <input type="hidden" id="hdnCancelReasonParam" runat="server" />
    <input type="hidden" id="hdnsampleCancel" runat="server" />
    <asp:DropDownList ID="ddlCancelreason" runat="server"></asp:DropDownList>
    <input type="text" id="txtCancelReason" runat="server" />
    <input type="text" id="txtprocedure" runat="server" />
    <textarea id="txtproremarks" runat="server"></textarea>
    <input type="text" id="txtprocdure" runat="server" />
    <textarea id="txtremarks" runat="server"></textarea>
    <textarea id="txtReason" runat="server"></textarea>
    <input type="checkbox" id="chkApplayToAllResutlSameBill" runat="server" />
    <input type="button" id="btnSaveBlockprint" runat="server" value="Block Print" />
    <input type="button" id="btnUblockprint" runat="server" value="Unblock Print" />
    <input type="button" id="btnCancel" runat="server" value="Cancel" />
    <input type="hidden" id="hidBmcSlno" runat="server" />
    <input type="hidden" id="hidBmcCnt" runat="server" />
    <input type="hidden" id="hidpdCode" runat="server" />
    <input type="hidden" id="hidPtNo" runat="server" />
    <input type="hidden" id="hidTestPdCode" runat="server" />
    <input type="hidden" id="hidbtn" runat="server" />
</div>
</asp:Content>
