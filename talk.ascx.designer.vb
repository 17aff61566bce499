Option Strict On
Option Explicit On


Partial Public Class talk

    '''<summary>
    '''rptReplys 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件(talk.ascx.vb)中。
    '''</remarks>
    Protected WithEvents rptReplys As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''content 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件(talk.ascx.vb)中。
    '''</remarks>
    Protected WithEvents content As Global.FredCK.FCKeditorV2.FCKeditor

    '''<summary>
    '''cbOnlyForMaker 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件(talk.ascx.vb)中。
    '''</remarks>
    Protected WithEvents cbOnlyForMaker As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btnReply 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件(talk.ascx.vb)中。
    '''</remarks>
    Protected WithEvents btnReply As Global.System.Web.UI.WebControls.Button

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
