Partial Public Class Reports_Report_Report_Promotions

    '''<summary>
    '''lh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lh As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DdlProductLevel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DdlProductLevel As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Rdo1_DdlDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo1_DdlDay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo1_DdlMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo1_DdlMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo1_DdlYear control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo1_DdlYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DdlViewReportType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DdlViewReportType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Rdo2_DdlMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo2_DdlMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo2_DdlYear control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo2_DdlYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''BtnShowReport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BtnShowReport As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Rdo3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Rdo3s_DdlDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo3s_DdlDay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo3s_DdlMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo3s_DdlMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo3s_DdlYear control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo3s_DdlYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo3e_DdlDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo3e_DdlDay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo3e_DdlMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo3e_DdlMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rdo3e_DdlYear control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rdo3e_DdlYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''tbCondition control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbCondition As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''HeaderResult control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HeaderResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnExportData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExportData As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ResultData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ResultData As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
