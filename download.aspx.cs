/*
 * Sends an Internet Shortcut (.url) attachment linking to this application's login page, with its
 * file name taken from two stored values and its base URL rebuilt from the current request.
 */
using System;
using System.Web;
using System.Data;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Text;

public partial class download : System.Web.UI.Page {
    // <summary>
    // 初期化
    // </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        this.Context.Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache);
        Response.Clear();
        Response.ClearHeaders();
        Response.ClearContent();
        Response.Buffer = false;
        Response.AddHeader("Content-Type", "application/octet-stream");
        var fileName = (string)bc.ClientSide.Vars["comAbbName"];
        if (string.IsNullOrEmpty(fileName))
        {
            // With no stored abbreviation a fixed default name is used; sysName and the extension
            // are appended after it.
            fileName = "示例";
        }
        fileName += bc.ClientSide.Vars["sysName"] + ".url";
        Response.AddHeader("Content-Disposition", "attachment; filename=" + System.Web.HttpUtility.UrlEncode(fileName, new System.Text.UTF8Encoding()));
        var url = Request.Url.Host;
        if (Request.Url.Port != 80)
        {
            url = url + ":" + Request.Url.Port.ToString();
        }
        // Puts the Host header in place of the server's own host and port, so the link uses the
        // name the client requested.
        url = Request.Url.GetLeftPart(System.UriPartial.Path).Replace(url, Request.Headers["host"]);
        // Keeps the text before the page name, so a path of /app/download.aspx gives the base
        // /app/.
        url = url.Substring(0, url.IndexOf("download.aspx", StringComparison.OrdinalIgnoreCase));
        var sb = new StringBuilder();
        sb.AppendLine("[InternetShortcut]");
        sb.AppendLine("URL=" + url + "login.aspx");
        sb.AppendLine("HotKey=0");
        sb.AppendLine("IconFile=" + url + "favicon.ico");
        sb.AppendLine("IconIndex=0");
        sb.AppendLine("IDList=");
        sb.AppendLine("[{000214A0-0000-0000-C000-000000000046}]");
        sb.AppendLine("Prop3=19,2");

        string content = sb.ToString();
        // Counts UTF-8 bytes, not characters.
        Response.AddHeader("Content-Length", new System.Text.UTF8Encoding().GetBytes(content).Length.ToString());
        Response.Write(content);
        Response.End();
        Response.Close();
    }
};
