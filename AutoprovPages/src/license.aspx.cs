/*
 * Redirects every request for this page to licensing/default/license.aspx, passing the query
 * string along unchanged.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

public class license : System.Web.UI.Page {

    protected System.Web.UI.HtmlControls.HtmlForm form1;
    public license() {
        this.Init += new System.EventHandler(this.Page_Init);
    }


    protected void Page_Init(object sender, System.EventArgs e) {
        // Request.Url.Query already starts with "?" or is empty, so plain concatenation keeps the
        // target URL valid.
        Response.Redirect("licensing/default/license.aspx" + Request.Url.Query);

    }

}
