' Declares server-side handles for the controls of a result-verification page: text and hidden
' inputs, drop-down selects, check boxes, buttons, generic containers, an image and an
' update-progress indicator. When ASP.NET builds the page, it assigns each field to the markup
' control whose ID matches the field's name. Event handlers and page code can then read and set
' those controls. The class also holds one GenFunction helper per page instance and a constructor
' that does no work.
Imports System.Data.Common
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.EventArgs
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.Services
Imports System.Web.Services.WebMethodAttribute
Imports System.Web.Script.Serialization
Imports Sysatro.Portal.DataLayer

Partial Class LR_ResultVerificationHome
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each field name must equal a control ID in the markup exactly, including spellings such as
    ''' txtprocedure and txtprocdure, which are two separate fields. Renaming a field breaks that
    ''' link and leaves the field Nothing. WithEvents lets methods attach to these controls' events
    ''' with a Handles clause.
    ''' </summary>
    Protected WithEvents txtCancelReason As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtprocedure As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtproremarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtprocdure As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtremarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
    ''' <summary>
    ''' Unlike the HtmlControls around it, this is an ASP.NET AJAX UpdateProgress, which shows its
    ''' content while an asynchronous postback is running.
    ''' </summary>
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents BtntempLoadHome As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnLoadHome As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnshow As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents DivResultVerification As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Hidden inputs carry their values back to the server on each postback without displaying them
    ''' to the user.
    ''' </summary>
    Protected WithEvents hidLabBackDays As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtID As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents cmbType As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents interfacedtest As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents chkProresult As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents btnSearchVeri As Global.System.Web.UI.WebControls.Image
    Protected WithEvents BTNprocessSearch As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents DivNurseStation As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtPatName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDoctor As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hidDocCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCust As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hidCustCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtInsu As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hidInsCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtTestName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hidTestCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtPolNum As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtReason As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents chkApplayToAllResutlSameBill As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents btnSaveBlockprint As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnUblockprint As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hidBmcSlno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidBmcCnt As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidpdCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidPtNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidTestPdCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidbtn As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btndummy As Global.System.Web.UI.HtmlControls.HtmlInputButton

    ''' <summary>
    ''' This runs as part of construction, so each request's new page object gets its own
    ''' GenFunction rather than sharing one across requests.
    ''' </summary>
    Dim _genFn As New GenFunction

    ''' <summary>
    ''' ASP.NET creates pages through this parameterless constructor. It adds no setup beyond the
    ''' field initializers.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
