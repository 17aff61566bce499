' Handles an administrator's plain-text request that edits a tree of units and users, picking the
' operation from the "action" query value: add unit, add user, delete item, rename, or clone user.
' Each branch checks its parameters, writes a short status code or message, and then either jumps
' to or falls through to the shared "bottom" section. That section refreshes user data, refreshes
' the cache for user changes, clears the session's "classes" entry and ends the response. Helper
' functions count sibling names, child rows and the highest sort numbers so that new rows are
' placed after existing ones.
Imports System.Web

''' <summary>
''' Implementing IRequiresSessionState gives the page read-write access to Session, which the login
''' check and the final "classes" reset depend on.
''' </summary>
Public Class EditOrg
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Disabling caching makes each edit request reach the server instead of reusing an earlier
        ' plain-text reply.
        Me.Context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.ContentType = "text/plain"

        ' These two checks write their message and return before "bottom", so nothing is refreshed
        ' or cleared for a rejected request.
        If Me.Session("userInfo") Is Nothing Then
            Me.Response.Write("会话超时，请重新登录！")
            Me.Response.Flush()
            Me.Response.Close()
            Exit Sub
        End If
        If Not Me.Session("userInfo")("sysAdm") Then
            Me.Response.Write("你没有该操作所要求的权限！")
            Me.Response.Flush()
            Me.Response.Close()
            Exit Sub
        End If
        ' The action parameter is required; lowercasing it makes the Select and the bottom-section
        ' comparisons case-insensitive.
        Dim action As String = Me.Request.QueryString("action").ToLower

        Select Case action
            Case "addunit"
                Dim strPID As String = Me.Request.QueryString("pid")
                Dim UnitName As String = Me.Request.QueryString("name")
                UnitName = System.Web.HttpUtility.UrlDecode(UnitName)
                ' The filter runs only on a non-Nothing name; a missing name stays Nothing, which
                ' compares equal to "" in VB, so the check below rejects it with "0".
                If Not IsNothing(UnitName) Then UnitName = bc.MySub.nameFilter(UnitName)

                If IsNumeric(strPID) And UnitName <> "" Then
                    ' Unit names only have to be unique among children of the same parent, unlike
                    ' user names, which are checked across all users.
                    If ExistTheUnit(strPID, UnitName) Then
                        Me.Response.Write("指定的名称与现有机构重名!")
                        GoTo bottom
                    End If
                    ' The helper returns -1 when the stored procedure fails, so the sum becomes 0
                    ' and is treated as failure; for example, max 4 gives 5, and no siblings (0)
                    ' gives 1.
                    Dim TheSortNum As Integer = getMaxSortNum_Unit(strPID) + 1
                    If TheSortNum = 0 Then
                        Me.Response.Write("0")
                        GoTo bottom
                    End If
                    ' Single quotes are doubled so the name fits inside a quoted SQL literal.
                    If Not DB.ExecuteNonQuery("insert into units (unitname,parentID,sortNum) values ('" & Replace(UnitName, "'", "''") & "'," & strPID & "," & TheSortNum & ")") Then
                        Me.Response.Write("0")
                        GoTo bottom
                    Else
                        Try
                            ' The new ID is found by parent plus name, which the duplicate check
                            ' above made unique. If the lookup throws, the insert still succeeded,
                            ' so "2_name" reports success without an ID.
                            Dim UnitID As String = DB.ScalarToObj("select ID from units where parentID=" & strPID & " and unitname='" & Replace(UnitName, "'", "''") & "'")
                            Me.Response.Write("1_" & UnitID & "_" & UnitName)
                        Catch ex As Exception
                            Me.Response.Write("2_" & UnitName)
                        End Try
                    End If
                Else
                    Me.Response.Write("0")
                    GoTo bottom
                End If
            Case "adduser"
                Dim strPID As String = Me.Request.QueryString("pid")
                Dim UserName As String = Me.Request.QueryString("name")
                UserName = System.Web.HttpUtility.UrlDecode(UserName)
                If Not IsNothing(UserName) Then UserName = bc.MySub.nameFilter(UserName)

                If IsNumeric(strPID) And UserName <> "" Then
                    If ExistTheUser(UserName) Then
                        Me.Response.Write("指定的名称与已有的用户重名!")
                        GoTo bottom
                    End If
                    If DB.IsOutOfLimit(True) Then
                        Me.Response.Write("9")
                        GoTo bottom
                    End If
                    ' New users get the configured initial password, stored as its MD5 hash
                    ' through EncryptPass.
                    Dim initPass As String = bc.ClientSide.Vars("initPass")
                    ' No zero check is needed here because the helper returns 0 on failure, giving
                    ' sort number 1.
                    Dim TheSortNum As Integer = getMaxSortNum_User(strPID) + 1
                    If Not DB.ExecuteNonQuery("insert into users ([name],pass,unitid,sortNum) values ('" & Replace(UserName, "'", "''") & "','" & bc.MySub.EncryptPass(initPass, "MD5") & "'," & strPID & "," & TheSortNum & ")") Then
                        Me.Response.Write("0")
                        GoTo bottom
                    Else
                        Try
                            Dim UserID As String = DB.ScalarToObj("select ID from users where unitid=" & strPID & " and [name]='" & Replace(UserName, "'", "''") & "'")
                            Me.Response.Write("1_" & UserID & "_" & UserName)
                        Catch ex As Exception
                            Me.Response.Write("2_" & UserName)
                        End Try
                    End If
                Else
                    Me.Response.Write("0")
                    GoTo bottom
                End If
            Case "delitem"
                Dim itemID As String = Me.Request.QueryString("itemid")
                Dim IsUnit As String = Me.Request.QueryString("IsUnit")

                If IsNumeric(itemID) And IsUnit <> "" Then
                    ' Only "true", in any case, selects units; any other non-empty value treats
                    ' the ID as a user.
                    If IsUnit.ToLower = "true" Then
                        'item is unit ,so delete from units
                        If hasChild(itemID) Then
                            ' A unit is deletable only when hasChild finds neither child units nor
                            ' users under it.
                            Me.Response.Write("该机构存在下级机构或用户，不能删除！")
                            GoTo bottom
                        Else
                            Me.Response.Write(IIf(DB.ExecuteNonQuery("delete from units where ID = " & itemID), "1", "操作失败!"))
                        End If
                    Else
                        'item is user ,so delete from users
                        If itemID = Me.Session("userInfo")("ID") Then
                            ' This is reached when the ID matches the logged-in user's session ID,
                            ' so an administrator cannot remove their own account.
                            Me.Response.Write("不允许删除当前登录的用户！")
                            GoTo bottom
                        End If
                        If DB.ExecuteNonQuery("delete from users where ID = " & itemID) Then
                            '删除明细、讨论、主讨论、日程(个人)、通讯录(个人)
                            DB.ExecuteNonQuery("delete from detail where taskID in " & _
                                               "(select ID from wf where MakerID = " & itemID & ") or UserID = " & itemID)
                            ' Task rows created by the user are removed along with the user's own
                            ' rows in detail and talkAboutTask; both subqueries read wf, so wf
                            ' must still hold those rows at this point.
                            DB.ExecuteNonQuery("delete from talkAboutTask where TaskID in " & _
                                               "(select ID from wf where MakerID = " & itemID & ") or UserID = " & itemID)
                            ' wf rows are deleted only after the two dependent tables above have
                            ' used them; the results of these cleanup statements are not checked,
                            ' and "1" is written regardless.
                            DB.ExecuteNonQuery("delete from wf where MakerID = " & itemID)
                            DB.ExecuteNonQuery("delete from calendar where UserID = " & itemID)
                            ' Only private contacts (pub = false) are removed, so public entries
                            ' the user owned stay in place.
                            DB.ExecuteNonQuery("delete from contact where UserID = " & itemID & " and pub = false")
                            Me.Response.Write("1")
                        Else
                            Me.Response.Write("操作失败!")
                        End If
                    End If
                Else
                    Me.Response.Write("参数有误!")
                    GoTo bottom
                End If
            Case "rename"
                '该过程操作Units 和 users
                Dim newName As String = Me.Request.QueryString("newname")
                newName = System.Web.HttpUtility.UrlDecode(newName)
                Dim itemID As String = Me.Request.QueryString("itemid")
                Dim IsUnit As String = Me.Request.QueryString("IsUnit")
                If Not IsNothing(newName) Then newName = bc.MySub.nameFilter(newName)
                If newName <> "" And IsNumeric(itemID) And IsUnit <> "" Then
                    Dim sqlstr As String
                    If IsUnit.ToLower = "true" Then
                        sqlstr = "update units set unitname = '" & Replace(newName, "'", "''") & "' where ID = " & itemID
                    Else
                        'item is user
                        sqlstr = "update users set [name] = '" & Replace(newName, "'", "''") & "' where ID = " & itemID
                    End If
                    ' On success the reply echoes the filtered name, which can differ from what
                    ' the client sent.
                    Me.Response.Write(IIf(DB.ExecuteNonQuery(sqlstr), "1_" & newName, "操作失败!"))
                Else
                    Me.Response.Write("参数有误!")
                    GoTo bottom
                End If
            Case "cloneuser"
                Dim id As String = Me.Request.QueryString("id")
                Dim newName As String = Me.Request.QueryString("newname")
                newName = System.Web.HttpUtility.UrlDecode(newName)
                Dim pid As String = Me.Request.QueryString("pid")
                If Not IsNothing(newName) Then newName = bc.MySub.nameFilter(newName)
                If IsNumeric(id) And newName <> "" And IsNumeric(pid) Then
                    'clone user
                    If ExistTheUser(newName) Then
                        Me.Response.Write("指定的名称与已有的用户重名!")
                        GoTo bottom
                    End If
                    If DB.IsOutOfLimit(True) Then
                        Me.Response.Write("9")
                        GoTo bottom
                    End If
                    Dim initPass As String = bc.ClientSide.Vars("initPass")
                    Dim TheSortNum As Integer = getMaxSortNum_User(pid) + 1
                    ' The copy takes unitid, manageUnit, sysAdm, enUpload and powerLev from the
                    ' source row, but gets the new name, the hashed initial password, and a sort
                    ' number computed from pid's users.
                    Dim sqlstr As String = "insert into users ([name],pass,sortNum,unitid,manageUnit,sysAdm,enUpload,powerLev) select '" & _
                        Replace(newName, "'", "''") & "','" & bc.MySub.EncryptPass(initPass, "MD5") & "'," & TheSortNum & ",unitid,manageUnit,sysAdm,enUpload,powerLev from users where ID = " & id
                    If Not DB.ExecuteNonQuery(sqlstr) Then
                        '操作失败
                        Me.Response.Write("0")
                        GoTo bottom
                    Else
                        '操作成功
                        Try
                            ' The lookup is by name alone, which ExistTheUser just confirmed was
                            ' unused.
                            Dim UserID As String = DB.ScalarToObj("select ID from users where [name]='" & Replace(newName, "'", "''") & "'")
                            Me.Response.Write("1_" & UserID & "_" & newName)
                        Catch ex As Exception
                            Me.Response.Write("2_" & newName)
                        End Try
                    End If

                Else
                    Me.Response.Write("0")
                    GoTo bottom
                End If

            Case Else
                Me.Response.Write("参数有误!")
                GoTo bottom
        End Select

' Every branch ends here by GoTo or by leaving the Select; RefreshUsers runs even after a failed
' operation.
bottom:
        DB.RefreshUsers()
        ' The explicit flush is skipped when the server software string contains "UltiDev".
        If Me.Request.ServerVariables("Server_SoftWare").IndexOf("UltiDev") = -1 Then Me.Response.Flush()
        ' The cache is refreshed for user additions. For delete and rename it is refreshed only
        ' when IsUnit is "false"; unit changes, or any other IsUnit value, skip it.
        If action = "adduser" Or action = "cloneuser" Then
            RefreshCache()
        ElseIf action = "delitem" Or action = "rename" Then
            Dim isunit As String = Me.Request.QueryString("IsUnit")
            If Not IsNothing(isunit) Then
                isunit = isunit.ToLower
                If isunit = "false" Then
                    RefreshCache()
                End If
            End If
        End If
        ' Clearing "classes" forces any code that reads it from the session to rebuild it after
        ' the tree changes.
        Me.Session.Item("classes") = Nothing
        Me.Response.End()
    End Sub
    ''' <summary>
    ''' Counts same-named units under one parent. A DBNull count or any exception returns False, so
    ''' a failed check lets the insert go ahead.
    ''' </summary>
    Public Function ExistTheUnit(ByVal pid As String, ByVal name As String) As Boolean
        Try
            Dim i As Object = DB.ScalarToObj("select count(*) from units where parentID=" & pid & " and unitname='" & Replace(name, "'", "''") & "'")
            If IsDBNull(i) Then ExistTheUnit = False : Exit Function
            Return CType(i, Integer) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks the name against every user regardless of unit; a DBNull count or an exception
    ''' returns False.
    ''' </summary>
    Public Function ExistTheUser(ByVal name As String) As Boolean
        Try
            Dim i As Object = DB.ScalarToObj("select count(*) from users where [name]='" & Replace(name, "'", "''") & "'")
            If IsDBNull(i) Then ExistTheUser = False : Exit Function
            Return CType(i, Integer) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Child units are counted first, and users are counted only when no child unit exists; for
    ''' example, 0 subunits and 2 users returns True.
    ''' </summary>
    Public Function hasChild(ByVal unitid As String) As Boolean
        Dim i As Object = DB.ScalarToObj("select count(*) from units where parentID = " & unitid)
        Dim childFound As Boolean
        If IsDBNull(i) Then
            childFound = False
        Else
            childFound = (i > 0)
        End If
        If Not childFound Then
            '该机构无下级机构，则检查是否有下级用户
            i = DB.ScalarToObj("select count(*) from users where unitid = " & unitid)
            If IsDBNull(i) Then
                childFound = False
            Else
                childFound = (i > 0)
            End If
        End If
        Return childFound
    End Function

    ''' <summary>
    ''' Calls the "getMaxSortNum_Unit" stored procedure with the parent ID as a Char parameter. It
    ''' returns the maximum, 0 when the result is DBNull, or -1 when execution throws.
    ''' </summary>
    Function getMaxSortNum_Unit(ByVal parentID As String) As Integer
        Dim maxSortNum As Integer = 0
        Dim cmdMaxSortNum As OleDb.OleDbCommand = New OleDb.OleDbCommand("getMaxSortNum_Unit", DB.Conn)
        cmdMaxSortNum.CommandType = CommandType.StoredProcedure

        Dim parameterPID As OleDb.OleDbParameter = cmdMaxSortNum.Parameters.Add("@PID", OleDb.OleDbType.Char)
        parameterPID.Direction = ParameterDirection.Input
        parameterPID.Value = parentID

        ' The shared connection is opened here and closed in Finally, so it must be closed before
        ' the call; an Open failure is not caught by the Try below.
        DB.Conn.Open()
        Try
            Dim i As Object = cmdMaxSortNum.ExecuteScalar()
            If Not IsDBNull(i) Then
                maxSortNum = CType(i, Integer)
            Else
                maxSortNum = 0
            End If
        Catch ex As Exception
            maxSortNum = -1
        Finally
            DB.Conn.Close()
        End Try
        Return maxSortNum
    End Function

    ''' <summary>
    ''' The highest sortNum among a unit's users, for example 7, is returned and the caller adds 1.
    ''' </summary>
    Function getMaxSortNum_User(ByVal unitid As String) As Integer
        Dim maxSortNum As Integer = 0

        Dim i As Object = DB.ScalarToObj("SELECT max(sortNum) FROM users where unitid = " & unitid)
        Try
            ' Assigning the Object converts it to Integer; a DBNull result for a unit with no
            ' users cannot convert, and the Catch returns 0.
            maxSortNum = i
            Return maxSortNum
        Catch
            Return 0
        End Try
    End Function
End Class
