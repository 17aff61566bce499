Option Strict On
Option Explicit On

Partial Public Class SmsPage

    '''<summary>
    '''divMsg 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents divMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''dplUsers 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents dplUsers As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dplContact 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents dplContact As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''nums 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents nums As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''smsBody 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents smsBody As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''sendBox 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents sendBox As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''DownloadLink 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents DownloadLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''btnSend 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnSend As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Profile 属性。
    '''</summary>
    '''<remarks>
    '''自动生成的属性。
    '''</remarks>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance 属性。
    '''</summary>
    '''<remarks>
    '''自动生成的属性。
    '''</remarks>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property
End Class
