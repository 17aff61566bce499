using bc;
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Data;
using System.Data.OleDb;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Web.UI.WebControls;

public class taskList : bc.ClientSide
{

	#region Web 窗体设计器生成的代码
	private object designerPlaceholderDeclaration;

	//该调用是 ASP.NET Web 窗体设计器所必需的。
	[System.Diagnostics.DebuggerStepThrough()]
	private void InitializeComponent()
	{

	}

    #endregion
    #region 修改设计器时需要的代码
    //注意执行方法名
    public taskList()
	{
		this.Load +=new System.EventHandler(Page_Load);
	}
    #endregion

    #region 设计器生成的字段
    //-----------begin--------1---------不要手动修改此段-----------------------
    protected virtual System.Web.UI.HtmlControls.HtmlInputButton btnReloadDG
    {
        // this function Returns the value of control
        get
        {
            return _btnReloadDG;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_btnReloadDG != null))
            {
                _btnReloadDG.ServerClick -= new System.EventHandler(this.btnReloadDG_ServerClick);
            }
            _btnReloadDG = value;
            if ((_btnReloadDG != null))
            {
                _btnReloadDG.ServerClick += new System.EventHandler(this.btnReloadDG_ServerClick);
            }
        }
    }

    protected virtual Microsoft.Web.UI.WebControls.TabStrip mytab
    {
        // this function Returns the value of control
        get
        {
            return _mytab;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_mytab != null))
            {
                _mytab.SelectedIndexChange -= new System.EventHandler(this.mytab_SelectedIndexChange);
            }
            _mytab = value;
            if ((_mytab != null))
            {
                _mytab.SelectedIndexChange += new System.EventHandler(this.mytab_SelectedIndexChange);
            }
        }
    }

    protected virtual System.Web.UI.WebControls.DropDownList dplFileds
    {
        // this function Returns the value of control
        get
        {
            return _dplFileds;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _dplFileds = value;
        }
    }

    protected virtual System.Web.UI.WebControls.TextBox tbKeyWord
    {
        // this function Returns the value of control
        get
        {
            return _tbKeyWord;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _tbKeyWord = value;
        }
    }

    protected virtual System.Web.UI.WebControls.ImageButton ibFind
    {
        // this function Returns the value of control
        get
        {
            return _ibFind;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_ibFind != null))
            {
                _ibFind.Click -= new System.Web.UI.ImageClickEventHandler(this.ibFind_Click);
            }
            _ibFind = value;
            if ((_ibFind != null))
            {
                _ibFind.Click += new System.Web.UI.ImageClickEventHandler(this.ibFind_Click);
            }
        }
    }

    protected virtual System.Web.UI.WebControls.ImageButton ibRestore
    {
        // this function Returns the value of control
        get
        {
            return _ibRestore;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_ibRestore != null))
            {
                _ibRestore.Click -= new System.Web.UI.ImageClickEventHandler(this.ibRestore_Click);
            }
            _ibRestore = value;
            if ((_ibRestore != null))
            {
                _ibRestore.Click += new System.Web.UI.ImageClickEventHandler(this.ibRestore_Click);
            }
        }
    }

    protected virtual System.Web.UI.WebControls.Label lblMsg
    {
        // this function Returns the value of control
        get
        {
            return _lblMsg;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _lblMsg = value;
        }
    }

    protected virtual System.Web.UI.WebControls.DataGrid dgMytasks
    {
        // this function Returns the value of control
        get
        {
            return _dgMytasks;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_dgMytasks != null))
            {
                _dgMytasks.PageIndexChanged -= new System.Web.UI.WebControls.DataGridPageChangedEventHandler(this.dgMytasks_PageIndexChanged);
                _dgMytasks.ItemDataBound -= new System.Web.UI.WebControls.DataGridItemEventHandler(this.dgMytasks_ItemDataBound);
            }
            _dgMytasks = value;
            if ((_dgMytasks != null))
            {
                _dgMytasks.PageIndexChanged += new System.Web.UI.WebControls.DataGridPageChangedEventHandler(this.dgMytasks_PageIndexChanged);
                _dgMytasks.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dgMytasks_ItemDataBound);
            }
        }
    }

    protected virtual System.Web.UI.WebControls.CheckBox cbFilter
    {
        // this function Returns the value of control
        get
        {
            return _cbFilter;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _cbFilter = value;
        }
    }

    protected virtual System.Web.UI.WebControls.TextBox tbStart
    {
        // this function Returns the value of control
        get
        {
            return _tbStart;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _tbStart = value;
        }
    }

    protected virtual System.Web.UI.WebControls.TextBox tbEnd
    {
        // this function Returns the value of control
        get
        {
            return _tbEnd;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _tbEnd = value;
        }
    }

    protected virtual System.Web.UI.HtmlControls.HtmlInputButton btnFilter
    {
        // this function Returns the value of control
        get
        {
            return _btnFilter;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_btnFilter != null))
            {
                _btnFilter.ServerClick -= new System.EventHandler(this.btnFilter_ServerClick);
            }
            _btnFilter = value;
            if ((_btnFilter != null))
            {
                _btnFilter.ServerClick += new System.EventHandler(this.btnFilter_ServerClick);
            }
        }
    }

    protected virtual System.Web.UI.HtmlControls.HtmlGenericControl ulMsg
    {
        // this function Returns the value of control
        get
        {
            return _ulMsg;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _ulMsg = value;
        }
    }

    protected virtual System.Web.UI.HtmlControls.HtmlInputButton btnDelMsg
    {
        // this function Returns the value of control
        get
        {
            return _btnDelMsg;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_btnDelMsg != null))
            {
                _btnDelMsg.ServerClick -= new System.EventHandler(this.btnDelMsg_ServerClick);
            }
            _btnDelMsg = value;
            if ((_btnDelMsg != null))
            {
                _btnDelMsg.ServerClick += new System.EventHandler(this.btnDelMsg_ServerClick);
            }
        }
    }

    protected virtual System.Web.UI.HtmlControls.HtmlGenericControl msgs
    {
        // this function Returns the value of control
        get
        {
            return _msgs;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _msgs = value;
        }
    }

    protected virtual System.Web.UI.WebControls.Button btnVOT
    {
        // this function Returns the value of control
        get
        {
            return _btnVOT;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            if ((_btnVOT != null))
            {
                _btnVOT.Click -= new System.EventHandler(this.btnVOT_Click);
            }
            _btnVOT = value;
            if ((_btnVOT != null))
            {
                _btnVOT.Click += new System.EventHandler(this.btnVOT_Click);
            }
        }
    }

    protected virtual System.Web.UI.HtmlControls.HtmlForm Form1
    {
        // this function Returns the value of control
        get
        {
            return _Form1;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            // set the value of the control
            _Form1 = value;
        }
    }

    //-----------end--------1---------不要手动修改此段-----------------------

    #region "控件成员变量定义"
    //------------begin--------------2--------不要手动修改此段-----------------------
    [AccessedThroughProperty("btnReloadDG")]
    private System.Web.UI.HtmlControls.HtmlInputButton _btnReloadDG;

    [AccessedThroughProperty("mytab")]
    private Microsoft.Web.UI.WebControls.TabStrip _mytab;

    [AccessedThroughProperty("dplFileds")]
    private System.Web.UI.WebControls.DropDownList _dplFileds;

    [AccessedThroughProperty("tbKeyWord")]
    private System.Web.UI.WebControls.TextBox _tbKeyWord;

    [AccessedThroughProperty("ibFind")]
    private System.Web.UI.WebControls.ImageButton _ibFind;

    [AccessedThroughProperty("ibRestore")]
    private System.Web.UI.WebControls.ImageButton _ibRestore;

    [AccessedThroughProperty("lblMsg")]
    private System.Web.UI.WebControls.Label _lblMsg;

    [AccessedThroughProperty("dgMytasks")]
    private System.Web.UI.WebControls.DataGrid _dgMytasks;

    [AccessedThroughProperty("cbFilter")]
    private System.Web.UI.WebControls.CheckBox _cbFilter;

    [AccessedThroughProperty("tbStart")]
    private System.Web.UI.WebControls.TextBox _tbStart;

    [AccessedThroughProperty("tbEnd")]
    private System.Web.UI.WebControls.TextBox _tbEnd;

    [AccessedThroughProperty("btnFilter")]
    private System.Web.UI.HtmlControls.HtmlInputButton _btnFilter;

    [AccessedThroughProperty("ulMsg")]
    private System.Web.UI.HtmlControls.HtmlGenericControl _ulMsg;

    [AccessedThroughProperty("btnDelMsg")]
    private System.Web.UI.HtmlControls.HtmlInputButton _btnDelMsg;

    [AccessedThroughProperty("msgs")]
    private System.Web.UI.HtmlControls.HtmlGenericControl _msgs;

    [AccessedThroughProperty("btnVOT")]
    private System.Web.UI.WebControls.Button _btnVOT;

    [AccessedThroughProperty("Form1")]
    private System.Web.UI.HtmlControls.HtmlForm _Form1;

    //-------------end-------------2--------不要手动修改此段-----------------------
    #endregion
    #endregion

    #region 页面私有属性和方法

    #endregion

    #region 页面加载时执行的动作---

    private void Page_Load(object sender, System.EventArgs e)
    {
        // 在此处放置用户代码以初始化页面
        if (!IsPostBack)
        {
            tbKeyWord.ToolTip = "输入关键字";
            tbKeyWord.Attributes.Add("onkeydown", "return chkEnterKey();");
            cbFilter.Attributes.Add("onclick", "preFilter();");
            ibFind.ToolTip = "在当前分类中查找";
            ibRestore.ToolTip = "取消";
            ViewState["filter"] = "";
            BindDG(this.mytab.SelectedIndex);
            string browseMode = ClientSide.Vars["browseMode"].ToString().Substring(0, 1);
            switch (browseMode)
            {
                case "0":
                    btnVOT.Visible = false;
                    break;
                case "1":
                case "2":
                case "3":
                    btnVOT.Visible = (((DataTable)Session["browseUsers"]).Rows.Count > 0);
                    break;
            }
            BindMsgs();
        }
    }

    #endregion

    #region 自定义方法 BindDG--绑定表格---


    //idx为顶层选项卡的下标
    public void BindDG(int idx)
    {
        DataRow userInfo = (DataRow)Session["userInfo"];
        DataTable dt;
        // 连接查询数据库
        string mySQL, fields, userID;

        userID = userInfo["ID"].ToString();
        fields = "ID,(select [name] from users where ID=maintab.MakerID) as Maker,subject,class,startTime,endTime,importLev";
        
        switch (idx)
        {
            case 0:
                mySQL = "select " + fields + " from wf as maintab where Users like '%|" + userID + "|%'" +
                    " and startTime <= Now and (endTime is null or endTime >= Now) and not exists (select ID from detail where taskID = maintab.ID and UserID = " + userID + " and complete = true)";
                break;
            case 1:
                mySQL = "select " + fields + " from wf as maintab where Users like '%|" + userID + "|%'" +
                    " and (not endTime is null and endTime < Now) and not exists (select ID from detail where taskID = maintab.ID and UserID = " + userID + " and complete = true)";
                break;
            case 2:
                mySQL = "select " + fields + " from wf as maintab where Users like '%|" + userID + "|%'" +
                    " and startTime > Now and not exists (select ID from detail where taskID = maintab.ID and UserID = " + userID + " and complete = true)";
                break;
            case 3:
                mySQL = "select " + fields + ",(select timeMark from detail where taskID = maintab.ID and UserID = " + userID + " and complete = true) as completeTime" + " from wf as maintab where Users like '%|" + userID + "|%'" +
                    " and exists (select ID from detail where taskID = maintab.ID and UserID = " + userID + " and complete = true)";
                break;
            case 4:
                mySQL = "select " + fields + ",(select count(*) from detail where taskID = maintab.ID and UserID = " + userID + " and complete = true) as finish," +
                    "(select max(timeMark) from detail where taskID = maintab.ID and UserID = " + userID + " and complete = true) as completeTime" + " from wf as maintab where Users like '%|" + userID + "|%'";
                break;

            case 5:
                mySQL = "select " + fields + ",Users,(select count(*) from detail where taskID = maintab.ID and complete = true) as finish," +
                "(select max(timeMark) from detail where taskID = maintab.ID and complete = true) as completeTime " +
                " from wf as maintab where MakerID = " + userID ;
                break;
            default:
                this.DisplayAlert("程序出现意外错误!");
                return;
        }

        if ((string)this.ViewState["filter"] != "")
        {
            mySQL = mySQL + " and " + (string)this.ViewState["filter"];
        }

        if (cbFilter.Checked && (tbStart.Text != "" || tbEnd.Text != ""))
        {
            DateTime st;
            DateTime et;
            if (tbStart.Text != "")
            {
                try
                {
                    st = DateTime.Parse(tbStart.Text);
                }
                catch
                {
                    this.DisplayAlert("无效的时间字符!");
                    return;
                }
            }
            else
            {
                st = new DateTime(100, 1, 1); // Jet's earliest date
            }
            if (tbEnd.Text != "")
            {
                try
                {
                    DateTime end = DateTime.Parse(tbEnd.Text);
                    DateTime tm = new DateTime(end.Year, end.Month, end.Day);
                    et = tm.AddDays(1).AddSeconds(-1);
                }
                catch
                {
                    this.DisplayAlert("无效的时间字符!");
                    return;
                }
            }
            else
            {
                et = DateTime.MaxValue;
            }
            mySQL = mySQL + " and buildTime between #" + st.ToString() + "# and #" + et.ToString() + "#";
        }
        mySQL = mySQL + " order by buildTime desc";
        dt = DB.SelectToDT(mySQL);
        if (dt == null)
        {
            this.ToShowMsg("读取数据库出错!", "err");
            return;
        }
        if (dt.Rows.Count > 0)
        {
            int pc = (int)Math.Ceiling((double)dt.Rows.Count / this.dgMytasks.PageSize);
            if (this.dgMytasks.CurrentPageIndex > (pc - 1))
            {
                this.dgMytasks.CurrentPageIndex = Math.Max(0, pc - 1);
            }
            dgMytasks.Columns[0].Visible = (idx == 5);
            dgMytasks.Columns[1].Visible = !(idx == 5);
            dgMytasks.DataSource = dt;
            dgMytasks.DataBind();
            lblMsg.Visible = false;
            dgMytasks.Visible = true;
        }
        else
        {
            lblMsg.Text = "<img src='images/info.gif' align='absMiddle' />" + (((string)this.ViewState["filter"] == "") ? "暂无此类任务！" : "当前分类中没有符合查找条件的任务！");
            lblMsg.Visible = true;
            dgMytasks.Visible = false;
        }
        this.ibRestore.Visible = ((string)this.ViewState["filter"] != "");
    }
    #endregion

    #region 页面跳转事件

    public void BindMsgs()
    {
        int markCount, replyCount, limit = 30, newMsg = 0;
        int uID = Convert.ToInt32(((DataRow)Session["userInfo"])["ID"]);

        string readAboutMark = "select count(*) from detail as b where taskID = a.ID and UserID <> " + uID + " and (" +
            "not exists (select TaskID from ReadLog where taskID = a.ID and UserID = " + uID + ")" +
            " or (select max(ReadTime) from ReadLog where taskID = a.ID and UserID = " + uID + ") < b.timeMark)";
        string readAboutReply = "select count(*) from talkAboutTask as c where TaskID = a.ID and UserID <> " + uID + " and (" +
            "not exists (select TaskID from ReadLog where taskID = a.ID and UserID = " + uID + ")" +
            " or (select max(ReadTime) from ReadLog where taskID = a.ID and UserID = " + uID + ") < c.TimeMark)";
        string allsql = "select ID,subject,(" + readAboutMark + ") as markCount,(" + readAboutReply + ") as replyCount" +
            " from wf as a where MakerID = " + uID + " order by ID desc";
        OleDbCommand cmd = new OleDbCommand(allsql, DB.Conn);
        OleDbDataReader dr;
        System.Text.StringBuilder sbd = new System.Text.StringBuilder();
        cmd.Connection.Open();
        dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
        while (dr.Read())
        {
            markCount = Conversions.ToInteger(dr["markCount"]);
            replyCount = Conversions.ToInteger(dr["replyCount"]);
            if ((markCount > 0) | (replyCount > 0))
            {
                sbd.Append("<li>");
                sbd.Append("<a href='taskAdm.aspx?id=" + dr["ID"] + "'>任务【" + HttpUtility.HtmlEncode(Convert.ToString(dr["subject"])) + "】");
                if (markCount > 0)
                {
                    sbd.Append("有" + markCount + "个执行人修改了任务完成状态");
                }
                if (replyCount > 0)
                {
                    if (markCount > 0)
                    {
                        sbd.Append("，");
                    }
                    sbd.Append("新增了" + replyCount + "条回复");
                }
                sbd.Append("!</a><a onclick='delMsg(" + dr["ID"] + ");' href='#' class='del' title='删除该消息'>×</a></li>");
                newMsg++;
                if (newMsg >= limit)
                {
                    break;
                }
            }
        }
        dr.Close();
        if (newMsg < limit)
        {
            string allsqlOther = "select ID,subject,(" + readAboutReply + ") as replyCount" +
                " from wf as a where MakerID <> " + uID + " and Users like '%|" + uID + "|%' order by ID desc";
            cmd = new OleDbCommand(allsqlOther, DB.Conn);
            cmd.Connection.Open();
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
            while (dr.Read())
            {
                replyCount = Conversions.ToInteger(dr["replyCount"]);
                if (replyCount > 0)
                {
                    sbd.Append("<li><a href='taskDetail.aspx?id=" + dr["ID"] + "'>任务【" + HttpUtility.HtmlEncode(Convert.ToString(dr["subject"])) + "】新增了" + replyCount + "条回复!</a>");
                    sbd.Append("<a onclick='delMsg(" + dr["ID"] + ");' href='#' class='del' title='删除该消息'>×</a></li>");
                    newMsg++;
                    if (newMsg >= limit)
                    {
                        break;
                    }
                }

            }
            dr.Close();
        }
        msgs.Visible = (newMsg > 0);
        if (msgs.Visible)
        {
            ulMsg.InnerHtml = sbd.ToString();
        }
    }

    private void dgMytasks_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
    {
        if (e.Item.ItemIndex != -1)
        {
            e.Item.Attributes.Add("onMouseOver", "mon(this);");
            e.Item.Attributes.Add("onMouseOut", "mout(this);");
        }
        if (e.Item.ItemType == System.Web.UI.WebControls.ListItemType.Item || e.Item.ItemType == System.Web.UI.WebControls.ListItemType.AlternatingItem)
        {
            string url, subject;
            HtmlAnchor anc;
            object endTime, startTime, completeTime;
            HtmlImage img = new HtmlImage();
            DataRowView row = (DataRowView)e.Item.DataItem;
            int done = 0;
            switch (mytab.SelectedIndex)
            {
                case 0:
                    img.Src = "images/ing.gif";
                    img.Alt = "未到期，未完成";
                    break;
                case 1:
                    img.Src = "images/note.gif";
                    img.Alt = "已超期，未完成";
                    break;
                case 2:
                    img.Src = "images/notstart.gif";
                    img.Alt = "尚未开始";
                    break;
                case 3:
                    endTime = row["endTime"];
                    if (Information.IsDBNull(endTime))
                    {
                        endTime = DateTime.MaxValue;
                    }
                    completeTime = row["completeTime"];
                    if (DateTime.Compare(Conversions.ToDate(completeTime), Conversions.ToDate(endTime)) > 0)
                    {//超期完成
                        img.Src = "images/over_red.gif";
                        img.Alt = "已经完成（超期完成）";
                    }
                    else
                    {
                        img.Src = "images/over.gif";
                        img.Alt = "已经完成";
                    }
                    break;

                case 4:
                    if (Conversions.ToInteger(row["finish"]) > 0)
                    {
                        endTime = row["endTime"];
                        if (Information.IsDBNull(endTime))
                        {
                            endTime = DateTime.MaxValue;
                        }
                        completeTime = row["completeTime"];
                        if (DateTime.Compare(Conversions.ToDate(completeTime), Conversions.ToDate(endTime)) > 0)
                        {//超期完成
                            img.Src = "images/over_red.gif";
                            img.Alt = "已经完成（超期完成）";
                        }
                        else
                        {
                            img.Src = "images/over.gif";
                            img.Alt = "已经完成";
                        }
                    }
                    else
                    {
                        startTime = row["startTime"];
                        endTime = row["endTime"];
                        if (Information.IsDBNull(startTime))
                        {//在此之前要确保endTime为空，目前是软件强制保证。
                            return;
                        }
                        else if (DateTime.Compare(Conversions.ToDate(startTime), DateTime.Now) > 0)
                        {//尚未开始
                            img.Src = "images/notstart.gif";
                            img.Alt = "尚未开始";
                        }
                        else if (!Information.IsDBNull(endTime))
                        {
                            if (DateTime.Compare(Conversions.ToDate(endTime), DateTime.Now) <= 0)
                            {//已经超时
                                img.Src = "images/note.gif";
                                img.Alt = "已超期，未完成";
                            }
                            else
                            {//正常
                                img.Src = "images/ing.gif";
                                img.Alt = "未到期，未完成";
                            }
                        }
                        else
                        {
                            img.Src = "images/ing.gif";
                            img.Alt = "未到期，未完成";
                        }
                    }
                    break;
            }
            if (mytab.SelectedIndex < 5)
            {
                e.Item.Cells[e.Item.Cells.Count - 1].Controls.Add(img); //最后加icon 正常完成/未完成
            }
            else
            {
                object usersValue = row["Users"];
                string users = MySub.objToStr(ref usersValue, "");
                char[] seps = { '|' };
                string[] tmp = users.Trim(seps).Split(seps);
                foreach (string s in tmp)
                {
                    if (Versioned.IsNumeric(s))
                    {//多余的发布人会被误算
                        done++;
                    }
                }
                if (Conversions.ToInteger(row["finish"]) >= done)
                {
                    endTime = row["endTime"];
                    if (Information.IsDBNull(endTime))
                    {
                        endTime = DateTime.MaxValue;
                    }
                    completeTime = row["completeTime"];
                    if (DateTime.Compare(Conversions.ToDate(completeTime), Conversions.ToDate(endTime)) > 0)
                    {//超期完成
                        img.Src = "images/over_red.gif";
                        img.Alt = "已经完成（超期完成）";
                    }
                    else
                    {
                        img.Src = "images/over.gif";
                        img.Alt = "已经完成";
                    }
                    e.Item.Cells[e.Item.Cells.Count - 1].Controls.Add(img); //最后加icon 正常完成/未完成
                }
                else
                {
                    e.Item.Cells[e.Item.Cells.Count - 1].Controls.Add(new LiteralControl(Conversions.ToString(row["finish"] + "/" + done)));
                }
            }

            url = ((mytab.SelectedIndex != 5) ? "taskDetail.aspx" : "taskAdm.aspx") + "?id=" + row["ID"].ToString();
            anc = new HtmlAnchor();
            anc.HRef = "javascript:parent.detail('" + url + "');";

            object subjectValue = row["subject"];
            subject = MySub.trimStr(ref subjectValue, 23);

            anc.InnerText = subject;
            if (mytab.SelectedIndex == 5)
            {
                anc.Title = "执行人：" + getNames(row["Users"]);
            }
            e.Item.Cells[2].Controls.Add(anc);
        }
    }

    public string getNames(Object obj)
    {
        if (Information.IsDBNull(obj))
        {
            return "";
        }
        else
        {
            string ids, names = "";
            ids = Conversions.ToString(obj);
            string[] users = ids.Split('|');
            string name;
            foreach (string user in users)
            {
                if (user == "")
                {
                    continue;
                }

                name = DB.getNameById(user);
                if (name != "")
                {
                    names = names + name + ",";
                }
            }
            return names.TrimEnd(',');
        }
    }

    private void dgMytasks_PageIndexChanged(object source, System.Web.UI.WebControls.DataGridPageChangedEventArgs e)
    {
        dgMytasks.CurrentPageIndex = e.NewPageIndex;
        BindDG(this.mytab.SelectedIndex);
    }

    private void mytab_SelectedIndexChange(object sender, System.EventArgs e)
    {
        dgMytasks.CurrentPageIndex = 0;
        ViewState["filter"] = "";
        BindDG(this.mytab.SelectedIndex);
    }

    private void btnVOT_Click(object sender, System.EventArgs e)
    {
        Response.Redirect("ListOthersTasks.aspx");
    }



    private void btnReloadDG_ServerClick(object sender, System.EventArgs e)
    {
        BindDG(this.mytab.SelectedIndex);
    }

    private void ibFind_Click(object sender, System.Web.UI.ImageClickEventArgs e)
    {
        string filter;
        string key = dplFileds.SelectedValue;
        string content = MySub.filterForLikeSQL(tbKeyWord.Text);
        if (content == "")
        {
            if (key == "MakerID")
            {
                filter = "((select [name] from users where ID = maintab.MakerID) = '' or (select [name] from users where ID = maintab.MakerID) is null)";
            }
            else
            {
                filter = "([" + key + "] = '' or [" + key + "] is null)";
            }
        }
        else
        {
            if (key == "MakerID")
            {
                filter = "(select [name] from users where ID = maintab.MakerID) like '%" + content + "%'";
            }
            else if (key == "importLev")
            {
                filter = "importLev = '" + content + "'";
            }
            else
            {
                filter = "[" + key + "] like '%" + content + "%'";
            }
        }
        dgMytasks.CurrentPageIndex = 0;
        ViewState["filter"] = filter;
        BindDG(this.mytab.SelectedIndex);
    }

    private void ibRestore_Click(object sender, System.Web.UI.ImageClickEventArgs e)
    {
        dgMytasks.CurrentPageIndex = 0;
        ViewState["filter"] = "";
        BindDG(this.mytab.SelectedIndex);
    }

    private void btnFilter_ServerClick(object sender, System.EventArgs e)
    {
        dgMytasks.CurrentPageIndex = 0;
        BindDG(this.mytab.SelectedIndex);
    }

    private void btnDelMsg_ServerClick(object sender, System.EventArgs e)
    {
        string id = Request.Form["__EVENTARGUMENT"];
        SetRead(id);
        BindDG(this.mytab.SelectedIndex);
        BindMsgs();
    }
    #endregion
}
