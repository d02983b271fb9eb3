Option Strict On
Option Explicit On


Partial Public Class frmQBSync

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblSmartMatch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSmartMatch As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblSyncSet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSyncSet As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnkEmpSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkEmpSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkVendSet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkVendSet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkClientsSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkClientsSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkProjectsSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkProjectsSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkJobCodesSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkJobCodesSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkAccountCodesSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAccountCodesSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkTimeEntriesSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkTimeEntriesSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkInvoicesSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkInvoicesSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkPaymentSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkPaymentSend As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkSendAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSendAll As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkEmpGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkEmpGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkVendGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkVendGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkClientsGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkClientsGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkProjectsGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkProjectsGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkJobCodesGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkJobCodesGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkAccountCodesGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAccountCodesGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkTimeEntriesGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkTimeEntriesGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkExpenseEntriesGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkExpenseEntriesGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkInvoicesGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkInvoicesGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkPaymentGet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkPaymentGet As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkGetAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkGetAll As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkGethelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkGethelp As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''hdnConnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnConnection As Global.System.Web.UI.WebControls.HiddenField
End Class
