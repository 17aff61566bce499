Imports System.Text.RegularExpressions

' Organisation and users: orgTree.aspx, unit.aspx, usersAdm.aspx, orgadmin.aspx and the editorg.aspx endpoint.
<Collection("site")>
Public Class OrgTests
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ' Calls editorg.aspx as the pages' script does: text values are encoded twice.
    Private Shared Function Org(b As Browser, action As String, ParamArray pairs() As String) As String
        ' action goes in as is; each value below is escaped twice, while keys are not escaped.
        Dim q As String = "editorg.aspx?action=" & action
        ' Pairs are read two at a time; an odd last element is ignored.
        For i As Integer = 0 To pairs.Length - 2 Step 2
            q &= "&" & pairs(i) & "=" & Uri.EscapeDataString(Uri.EscapeDataString(pairs(i + 1)))
        Next
        ' The reply is short text, trimmed of surrounding whitespace before comparing.
        Return b.GetPage(q).Trim()
    End Function

    ' The ID in an add or clone reply "1_<ID>_<name>".
    Private Shared Function NewId(reply As String) As String
        ' Checks the success form first, so a refusal message fails here with its own text rather
        ' than in the split.
        Assert.Matches("^1_\d+_", reply)
        ' Index 1 is the ID whatever the name contains, since the ID is digits only.
        Return reply.Split("_"c)(1)
    End Function

    ' Deletes users made by a test: an unregistered copy allows only a few.
    Private Shared Sub Drop(b As Browser, ParamArray ids() As String)
        For Each id As String In ids
            ' IsUnit false: only users are removed; units made by the tests stay.
            Org(b, "delitem", "IsUnit", "false", "itemid", id)
        Next
    End Sub

    ' The tree index ("0.2.1") of the node with the given ID.
    Private Shared Function Index(b As Browser, nodeId As String) As String
        ' The node carries data-id ("Unit_n" or "User_n"), optionally followed by a one-character
        ' expander span, then the anchor with data-index; "" when the node is not in the rendered
        ' tree.
        Return Regex.Match(b.Html, "data-id=""" & nodeId & """>(?:<span[^>]*>.</span>)?<a data-index=""([\d.]+)""").Groups(1).Value
    End Function

    ' The full form name of a grid field, and the postback target of a grid link.
    Private Shared Function Field(b As Browser, id As String) As String
        ' Matches the name ending in "$" plus id, which yields the prefix the grid's naming
        ' container adds.
        Return Regex.Match(b.Html, "name=""([^""]*\$" & id & ")""").Groups(1).Value
    End Function

    <Fact>
    Public Sub EditorgAddsClonesRenamesAndDeletesUnitsAndUsers()
        Dim b As Browser = site.SignedIn("admin", "admin"), u As String = "o" & Uniq()
        ' pid 0 places the unit at the top level.
        Dim unitId As String = NewId(Org(b, "addunit", "pid", "0", "name", "部门" & u))
        ' A second unit with the same name under the same parent is refused.
        Assert.Equal("指定的名称与现有机构重名!", Org(b, "addunit", "pid", "0", "name", "部门" & u))
        Dim userId As String = NewId(Org(b, "adduser", "pid", unitId, "name", "甲" & u))
        Assert.Equal("指定的名称与已有的用户重名!", Org(b, "adduser", "pid", unitId, "name", "甲" & u))
        ' Clones userId into the same unit under a new name; the reply has the same 1_ID_name
        ' form.
        Dim cloneId As String = NewId(Org(b, "cloneuser", "id", userId, "pid", unitId, "newname", "乙" & u))
        ' Rename replies "1_" and the new name, without the ID.
        Assert.Equal("1_丙" & u, Org(b, "rename", "IsUnit", "false", "itemid", cloneId, "newname", "丙" & u))
        ' The renamed clone signs in with the initial password and reaches index.aspx.
        Assert.Contains("index.aspx", site.SignedIn("丙" & u, "123456").Url)
        b.GetPage("usersAdm.aspx?IsUnit=true&id=" & unitId)
        Assert.Contains("甲" & u, b.Html)
        Assert.Contains("丙" & u, b.Html)

        ' A unit that still holds users is refused, so users are deleted first and the unit last.
        Assert.Equal("该机构存在下级机构或用户，不能删除！", Org(b, "delitem", "IsUnit", "true", "itemid", unitId))
        ' User 1 is the signed-in admin, whom the endpoint will not delete.
        Assert.Equal("不允许删除当前登录的用户！", Org(b, "delitem", "IsUnit", "false", "itemid", "1"))
        ' "1" is the bare success reply for a delete.
        Assert.Equal("1", Org(b, "delitem", "IsUnit", "false", "itemid", userId))
        Assert.Equal("1", Org(b, "delitem", "IsUnit", "false", "itemid", cloneId))
        Assert.Equal("1", Org(b, "delitem", "IsUnit", "true", "itemid", unitId))
        ' The deleted clone can no longer sign in.
        Assert.Contains("该用户不存在", site.SignedIn("丙" & u, "123456").Html)
    End Sub

    <Fact>
    Public Sub EditorgAnswers9WhenTheUnregisteredUserLimitIsReached()
        Dim b As Browser = site.SignedIn("admin", "admin"), u As String = "o" & Uniq()
        Dim ids As New List(Of String), reply As String = ""
        Try
            ' Adds users until the reply is "9", with 300 as a bound so the loop ends even if it
            ' never comes.
            For i As Integer = 1 To 300
                reply = Org(b, "adduser", "pid", "0", "name", u & i)
                If reply = "9" Then Exit For
                ids.Add(NewId(reply))
            Next
            Assert.Equal("9", reply)
            ' Cloning is refused the same way once the limit is reached.
            Assert.Equal("9", Org(b, "cloneuser", "id", "1", "pid", "0", "newname", u & "c"))
        Finally
            ' Finally removes every user added, so the limit is free again for other tests even
            ' when an assertion failed.
            Drop(b, ids.ToArray())
        End Try
    End Sub

    <Fact>
    Public Sub TreeMovesNodesUpAndDownPastesIntoAnotherUnitAndReloads()
        Dim b As Browser = site.SignedIn("admin", "admin"), u As String = "o" & Uniq()
        ' R at the top; A and C under R; A1 under A; users x then y under A.
        Dim r As String = NewId(Org(b, "addunit", "pid", "0", "name", "R" & u))
        Dim a As String = NewId(Org(b, "addunit", "pid", r, "name", "A" & u))
        Dim c As String = NewId(Org(b, "addunit", "pid", r, "name", "C" & u))
        Dim a1 As String = NewId(Org(b, "addunit", "pid", a, "name", "A1" & u))
        Dim x As String = NewId(Org(b, "adduser", "pid", a, "name", "x" & u))
        Dim y As String = NewId(Org(b, "adduser", "pid", a, "name", "y" & u))
        b.GetPage("orgTree.aspx")
        ' A user node links to the board with its usersAdm address URL-encoded, opened in the
        ' mframe frame.
        Assert.Contains("href=""board.aspx?listUrl=usersAdm.aspx%3fIsUnit%3dfalse%26id%3d" & x & """ target=""mframe""", b.Html)
        Assert.True(b.Html.IndexOf(">x" & u) < b.Html.IndexOf(">y" & u))
        ' btnUp moves the node at srcIndex one place up, putting y before x; btnDown then restores
        ' the order.
        b.PostBack("btnUp", "", "srcIndex", Index(b, "User_" & y))
        Assert.True(b.Html.IndexOf(">y" & u) < b.Html.IndexOf(">x" & u))
        b.PostBack("btnDown", "", "srcIndex", Index(b, "User_" & y))
        Assert.True(b.Html.IndexOf(">x" & u) < b.Html.IndexOf(">y" & u))

        ' A unit does not go into its own subtree.
        Dim before As String = Index(b, "Unit_" & a1)
        ' A1's index serves as both the paste target and the check: it stays the same when A is
        ' pasted onto it.
        b.PostBack("btnPaste", "", "idxToMove", Index(b, "Unit_" & a), "srcIndex", before)
        Assert.Equal(before, Index(b, "Unit_" & a1))
        ' Pasting A into C moves A with its subtree, so A1's index now starts with C's.
        b.PostBack("btnPaste", "", "idxToMove", Index(b, "Unit_" & a), "srcIndex", Index(b, "Unit_" & c))
        Assert.StartsWith(Index(b, "Unit_" & c) & ".", Index(b, "Unit_" & a1))
        ' R's index has two parts ("0.n"), so x pasted directly under it gets three.
        b.PostBack("btnPaste", "", "idxToMove", Index(b, "User_" & x), "srcIndex", Index(b, "Unit_" & r))
        Assert.Matches("^0\.\d+\.\d+$", Index(b, "User_" & x))

        ' Added in another session; b's tree does not show D until btnReloadTV rebuilds it.
        Dim d As String = NewId(Org(site.SignedIn("admin", "admin"), "addunit", "pid", c, "name", "D" & u))
        Assert.Equal("", Index(b, "Unit_" & d))
        b.PostBack("", "", "btnReloadTV", "刷新")
        Assert.StartsWith(Index(b, "Unit_" & c) & ".", Index(b, "Unit_" & d))

        ' A unit whose index starts with the cut unit's digits ("0.1.10" after "0.1.1") is not inside it.
        Dim o As Browser = site.SignedIn("admin", "admin"), units As New List(Of String)
        Dim e As String = NewId(Org(o, "addunit", "pid", r, "name", "E" & u))
        ' Eleven children, so units(10)'s index ends in "10" and begins with units(1)'s index,
        ' which ends in "1".
        For i As Integer = 0 To 10
            units.Add(NewId(Org(o, "addunit", "pid", e, "name", "E" & i & u)))
        Next
        b.PostBack("", "", "btnReloadTV", "刷新")
        Dim cut As String = Index(b, "Unit_" & units(1)), into As String = Index(b, "Unit_" & units(10))
        ' Checks the premise: the target's index begins with the cut unit's.
        Assert.StartsWith(cut, into)
        ' The paste must go through, leaving units(1) under units(10).
        b.PostBack("btnPaste", "", "idxToMove", cut, "srcIndex", into)
        Assert.StartsWith(Index(b, "Unit_" & units(10)) & ".", Index(b, "Unit_" & units(1)))
        ' Only the users are dropped; the units stay.
        Drop(b, x, y)
    End Sub

    <Fact>
    Public Sub UnitPageListsSubunitsAndUsersWithLinksAndGoesUpOneLevel()
        Dim b As Browser = site.SignedIn("admin", "admin"), u As String = "o" & Uniq()
        Dim a As String = NewId(Org(b, "addunit", "pid", "0", "name", "U" & u))
        Dim s As String = NewId(Org(b, "addunit", "pid", a, "name", "S" & u))
        Dim p As String = NewId(Org(b, "adduser", "pid", a, "name", "P" & u))
        ' NodeTxt supplies the heading shown in bold.
        b.GetPage("unit.aspx?id=" & a & "&NodeTxt=U" & u)
        Assert.Contains("<b>U" & u & "</b>", b.Html)
        ' Subunits open through loading.aspx, users through parent.detail, and each subunit row
        ' carries its menu handler with HTML-encoded quotes.
        Assert.Contains("loading.aspx?tourl=unit.aspx?id=" & s & "&NodeTxt=S" & u, b.Html)
        Assert.Contains("javascript:parent.detail('usersAdm.aspx?IsUnit=false&id=" & p & "');", b.Html)
        Assert.Contains("return unitmenu(&#39;Unit_" & s & "&#39;,&#39;S" & u & "&#39;);", b.Html)
        ' btn2 goes up one level, which for a top-level unit is id 0.
        b.PostBack("btn2", "")
        Assert.Contains("unit.aspx?id=0", b.Url)
        ' The unit menu's 用户管理 lists the unit's users for editing.
        Assert.Contains("parent.detail('usersAdm.aspx?IsUnit=true&id=' + itemId())", b.Html)
        b.GetPage("usersAdm.aspx?IsUnit=true&id=" & a)
        Assert.Contains("用户管理：U" & u, b.Html)
        Assert.Contains("P" & u, b.Html)
        Drop(b, p)
    End Sub

    <Fact>
    Public Sub UsersAdmUpdatesRightsManagedUnitsPhoneAndMail()
        Dim b As Browser = site.SignedIn("admin", "admin"), u As String = "o" & Uniq()
        Dim a As String = NewId(Org(b, "addunit", "pid", "0", "name", "M" & u))
        Org(b, "addunit", "pid", a, "name", "N" & u)
        Dim p As String = NewId(Org(b, "adduser", "pid", a, "name", "P" & u))
        b.GetPage("usersAdm.aspx?IsUnit=false&id=" & p)
        ' Enters edit mode; the first update, with a phone of "123", is refused.
        b.PostBack(LinkTarget(b.Html, "编辑<"), "")
        b.PostBack(LinkTarget(b.Html, "更新<"), "", Field(b, "tb2"), "123")
        Assert.Contains("手机号码输入无效！", b.Html)
        ' Field resolves each grid control's full name; the managed unit is given by name (N,
        ' under M), and the phone and mail are valid this time.
        b.PostBack(LinkTarget(b.Html, "更新<"), "", Field(b, "Checkbox2"), "on", Field(b, "Checkbox4"), "on", Field(b, "Dropdownlist5"), "高",
                   Field(b, "Textbox1"), "N" & u, Field(b, "tb2"), "13800138000", Field(b, "tb3"), "p" & u & "@example.com")
        ' No 更新 link left means the row is back in read mode.
        Assert.Equal("", LinkTarget(b.Html, "更新<"))
        Assert.Contains(">N" & u & "<", b.Html)
        Assert.Contains("13800138000", b.Html)
        Assert.Contains("p" & u & "@example.com", b.Html)
        Assert.Matches("<td>高</td>", b.Html)
        ' In read mode the ticked rights render disabled and checked, two of them for Checkbox2
        ' and Checkbox4, in either attribute order.
        Assert.Equal(2, Regex.Matches(b.Html, "disabled=""disabled""[^>]*checked=""checked""|checked=""checked""[^>]*disabled=""disabled""").Count)
        Drop(b, p)
    End Sub

    <Fact>
    Public Sub UsersAdmKeepsTheCurrentUsersAdminRight()
        Dim b As Browser = site.SignedIn("admin", "admin")
        b.GetPage("usersAdm.aspx?IsUnit=false&id=1")
        b.PostBack(LinkTarget(b.Html, "编辑<"), "")
        ' Removing every checked attribute from the page before posting sends the row with no
        ' right ticked, admin's own system-administration right included.
        b.Html = b.Html.Replace("checked=""checked""", "")
        b.PostBack(LinkTarget(b.Html, "更新<"), "")
        ' The update is refused, and admin can still sign in and still reach usersAdm without the
        ' permission notice.
        Assert.Contains("禁止取消当前用户的系统管理权限！", b.Html)
        Assert.Contains("index.aspx", site.SignedIn("admin", "admin").Url)
        Assert.DoesNotContain("该页面要求", b.GetPage("usersAdm.aspx?IsUnit=false&id=1"))
    End Sub

    <Fact>
    Public Sub UsersAdmResetsPasswordsAndDisablesSignIn()
        Dim b As Browser = site.SignedIn("admin", "admin"), name As String = "Qo" & Uniq()
        Dim p As String = NewId(Org(b, "adduser", "pid", "0", "name", name))
        Dim q As Browser = site.SignedIn(name, "123456")
        q.GetPage("PwdReset.aspx")
        ' The user changes their own password, after which 123456 fails.
        q.PostBack("", "", "tbOldpass", "123456", "tbNewpass", "abcd1234", "tbRetype", "abcd1234", "btnSubmit", "修改密码")
        Assert.Contains("密码错误", site.SignedIn(name, "123456").Html)

        b.GetPage("usersAdm.aspx?IsUnit=false&id=" & p)
        ' ibPwdReset is an image button in the grid; its full name comes from Field and it is
        ' posted by coordinates.
        b.PostBack("", "", Field(b, "ibPwdReset") & ".x", "3", Field(b, "ibPwdReset") & ".y", "3")
        Assert.Contains("的密码重置为初始密码", b.Html)
        ' After the reset the initial password works again.
        Assert.Contains("index.aspx", site.SignedIn(name, "123456").Url)

        ' ibSwitch toggles sign-in: the first click disables the user, the icon turns to
        ' enable.gif and sign-in is refused; the second click restores it.
        b.PostBack("", "", Field(b, "ibSwitch") & ".x", "3", Field(b, "ibSwitch") & ".y", "3")
        Assert.Contains("images/enable.gif", b.Html)
        Assert.Contains("该用户已被禁用", site.SignedIn(name, "123456").Html)
        b.PostBack("", "", Field(b, "ibSwitch") & ".x", "3", Field(b, "ibSwitch") & ".y", "3")
        Assert.Contains("index.aspx", site.SignedIn(name, "123456").Url)
        Drop(b, p)
    End Sub

    <Fact>
    Public Sub OrgadminShowsToolbarFramesAndSignsOut()
        Dim b As Browser = site.SignedIn("admin", "admin")
        b.GetPage("orgadmin.aspx")
        Assert.Contains("src=""orgTree.aspx""", b.Html)
        Assert.Contains("mframe"" src=""board.aspx?listUrl=unit.aspx""", b.Html)
        Assert.Contains(">admin</span>", b.Html)
        ' Posts the first toolbar postback found in the page, with the argument taken from the
        ' markup; it signs out and lands on login.aspx.
        b.PostBack("tbar", Regex.Match(b.Html, "__doPostBack\(&#39;tbar&#39;,&#39;(\d+)").Groups(1).Value)
        Assert.Contains("login.aspx", b.Url.ToLower())
        b.GetPage("orgadmin.aspx")
        ' Once signed out, the page itself redirects to login.
        Assert.Contains("login.aspx", b.Url.ToLower())
    End Sub

    <Fact>
    Public Sub OnlySystemAdministratorsReachTheOrganisationPages()
        Dim name As String = "Vo" & Uniq()
        Dim a As Browser = site.SignedIn("admin", "admin"), id As String = NewId(Org(a, "adduser", "pid", "0", "name", name))
        Dim b As Browser = site.SignedIn(name, "123456")
        ' A plain user gets a permission notice on each page; the texts differ in their final mark
        ' (full-width ！ or ASCII !).
        Assert.Contains("该页面要求具有系统管理权限！", b.GetPage("orgadmin.aspx"))
        Assert.Contains("该页面要求具有数据维护权限!", b.GetPage("orgTree.aspx"))
        Assert.Contains("该页面要求具有系统管理权限!", b.GetPage("unit.aspx"))
        Assert.Contains("该页面要求具有系统管理权限!", b.GetPage("usersAdm.aspx?IsUnit=false&id=1"))
        ' The endpoint answers a user without rights with its refusal text instead of a reply
        ' code.
        Assert.Equal("你没有该操作所要求的权限！", Org(b, "addunit", "pid", "0", "name", "W" & name))
        ' The admin browser removes the user, since the user has no right to.
        Drop(a, id)
    End Sub
End Class
