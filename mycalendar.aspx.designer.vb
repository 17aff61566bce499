Partial Public Class myCalendar
    Implements System.Web.SessionState.IRequiresSessionState

    '''<summary>
    '''btnReloadDG 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnReloadDG As Global.System.Web.UI.HtmlControls.HtmlInputButton
    
    '''<summary>
    '''mytab 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents mytab As Global.Microsoft.Web.UI.WebControls.TabStrip
    
    '''<summary>
    '''dplFileds 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents dplFileds As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''tbKeyWord 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents tbKeyWord As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''ibFind 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ibFind As Global.System.Web.UI.WebControls.ImageButton
    
    '''<summary>
    '''ibRestore 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ibRestore As Global.System.Web.UI.WebControls.ImageButton
    
    '''<summary>
    '''lblMsg 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblMsg As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''dgMyCalendar 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents dgMyCalendar As Global.System.Web.UI.WebControls.DataGrid
    
    '''<summary>
    '''cbFilter 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents cbFilter As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''tbStart 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents tbStart As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''tbEnd 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents tbEnd As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''btnFilter 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnFilter As Global.System.Web.UI.HtmlControls.HtmlInputButton
    
    '''<summary>
    '''btnVOT 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnVOT As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''Form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''ApplicationInstance 属性。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将属性声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected Shadows ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property
    
    '''<summary>
    '''Profile 属性。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将属性声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected Shadows ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property
End Class
