Partial Public Class Inventory_DeliveryOrderExportToExcel

    '''<summary>
    '''lbCompany control.
    '''</summary>
    Protected WithEvents lbCompany As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlCompany control.
    '''</summary>
    Protected WithEvents ddlCompany As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lbFromDate control.
    '''</summary>
    Protected WithEvents lbFromDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''RdoDocs_DdlDay control.
    '''</summary>
    Protected WithEvents RdoDocs_DdlDay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''RdoDocs_DdlMonth control.
    '''</summary>
    Protected WithEvents RdoDocs_DdlMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''RdoDocs_DdlYear control.
    '''</summary>
    Protected WithEvents RdoDocs_DdlYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lbWhareHouse control.
    '''</summary>
    Protected WithEvents lbWhareHouse As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlWhareHouse control.
    '''</summary>
    Protected WithEvents ddlWhareHouse As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lbToDate control.
    '''</summary>
    Protected WithEvents lbToDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''RdoDoce_DdlDay control.
    '''</summary>
    Protected WithEvents RdoDoce_DdlDay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''RdoDoce_DdlMonth control.
    '''</summary>
    Protected WithEvents RdoDoce_DdlMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''RdoDoce_DdlYear control.
    '''</summary>
    Protected WithEvents RdoDoce_DdlYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lbStatus control.
    '''</summary>
    Protected WithEvents lbStatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlDocumentStatus control.
    '''</summary>
    Protected WithEvents ddlDocumentStatus As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''btnShowReport control.
    '''</summary>
    Protected WithEvents btnShowReport As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnExportData control.
    '''</summary>
    Protected WithEvents btnExportData As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''resultText control.
    '''</summary>
    Protected WithEvents resultText As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
