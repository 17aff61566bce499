/*
 * Page that shows a notice telling the user to check new messages, tasks, or both, chosen from the
 * task and sms query-string flags.
 */
using System;

public class notify : System.Web.UI.Page
{
    protected System.Web.UI.HtmlControls.HtmlGenericControl msg;

    protected System.Web.UI.HtmlControls.HtmlForm Form1;

    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {
    }

    protected void Page_Init(object sender, EventArgs e)
    {
        InitializeComponent();
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        // The combined check must come first; otherwise ?task=1&sms=1 would stop at the task-only
        // branch. A missing key reads as null, which never equals "1".
        if (Request.QueryString["task"] == "1" && Request.QueryString["sms"] == "1")
        {
            msg.InnerText = "您有新消息和任务，请注意查收！";
        }
        else if (Request.QueryString["task"] == "1")
        {
            msg.InnerText = "您有新任务，请注意查收！";
        }
        else if (Request.QueryString["sms"] == "1")
        {
            msg.InnerText = "您有新消息，请注意查收！";
        }
        else
        {
            // Reached when neither flag is "1", including when both are absent, so a generic
            // notice is shown.
            msg.InnerText = "您有新消息或任务，请注意查收！";

        }

    }
}
