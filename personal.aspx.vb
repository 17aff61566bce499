' Shows the signed-in user's name, unit, level and permission flags from the session row userInfo,
' and lets them edit their phone and mail. Page_Load fills the fields on first request only;
' btnSave_Click validates the edits, updates the users table, then copies the values into the
' session row.
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports bc

Partial Class personal
    Inherits ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim userInfo As DataRow = Session("userInfo")
            lName.Text = userInfo("name")
            Dim uid As Integer = userInfo("unitid")
            ' With unitid 0 no unit is looked up; comAbbName is shown, or "公司" when it is empty.
            If uid = 0 Then
                lUnit.Text = IIf(Vars("comAbbName") = "", "公司", Vars("comAbbName"))
            Else
                Dim unitname = DB.ScalarToObj("select unitname from units where ID = " & uid)
                lUnit.Text = MySub.objToStr(unitname, "")
            End If
            lLevel.Text = userInfo("powerLev")
            ' Each flag shows "有" when true, "无" when false.
            lUpload.Text = IIf(userInfo("enUpload"), "有", "无")
            lSysAdmin.Text = IIf(userInfo("sysAdm"), "有", "无")
            lSms.Text = IIf(userInfo("allowSendSms"), "有", "无")
            tbPhone.Text = MySub.objToStr(userInfo("mobilePhone"), "")
            tbMail.Text = MySub.objToStr(userInfo("Mail"), "")
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As System.EventArgs) Handles btnSave.Click
        Dim phone = tbPhone.Text.Trim
        ' An empty phone skips validation, so clearing the field stores an empty string.
        If phone <> "" Then
            ' Only 11 or 12 digits pass, e.g. 13800138000; spaces or a leading + fail.
            Dim reg As New Regex("^\d{11,12}$")
            If Not reg.IsMatch(phone) Then
                DisplayAlert("手机号码输入无效！")
                Exit Sub
            End If
        End If
        Dim mail = tbMail.Text.Trim
        If mail <> "" Then
            If Not Regex.IsMatch(mail, "^[a-zA-Z0-9_\-\.]+@\w+([-.]\w+)*\.\w+([-.]\w+)*$") Then
                DisplayAlert("邮箱地址输入无效！")
                Exit Sub
            End If
        End If
        Dim strSql = "update users set mobilePhone='" & phone & "',Mail='" & mail & "' where ID = " & Session("userInfo")("ID")
        If DB.ExecuteNonQuery(strSql) Then
            DB.RefreshUsers()
            ' Page_Load reads these values from Session, so the row is updated to match the table.
            Session("userInfo")("mobilePhone") = phone
            Session("userInfo")("Mail") = mail
            Response.Write("<script>try{parent.$.fn.colorbox.close();}catch(e){}</script>")
        Else
            DisplayAlert("更新用户信息失败，请重试!")
        End If

    End Sub

End Class
