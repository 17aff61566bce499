Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Web
Imports System.Web.Security

''' <summary>
''' Page that queries an SMS provider's account details on behalf of the browser and writes them
''' back as an HTML fragment; the IRequiresSessionState marker gives the page read-write access to
''' session state.
''' </summary>
Public Class agent
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。

    'NOTE: 以下占位符声明是 Web 窗体设计器所必需的。
    '请勿删除或移动它。
    Private designerPlaceholderDeclaration As System.Object


    '注意: 以下过程是 Web 窗体设计器所必需的
    '可以使用 Web 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Reads plat, uid and pwd from the query string. Each provider branch makes one synchronous
    ''' GET, parses that provider's own reply format and writes either a square-bulleted list of
    ''' account fields or a one-line error message.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Account balances change between calls, so caching is turned off to make each request
        ' reach the provider again.
        Context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.ContentType = "text/html"

        Dim plat As String = Request.QueryString("plat")
        Dim pwd As String
        Dim uid As String = Request.QueryString("uid")
        pwd = Request.QueryString("pwd")

        ' Each supported provider code selects one branch. Any other value, including a missing
        ' plat, falls through to the final error message.
        If plat = "A" Then

            'http://www.smsbird.cn:8000/UserInterface/GetUserInfo.asp?UserName=****&Password=****

            Dim req As HttpWebRequest
            ' Credentials travel in the query string. This branch encodes them with
            ' Server.UrlEncode, the B branch uses UTF-8 and the C branch uses GBK, matching what
            ' each provider expects.
            Dim url As String = "http://www.smsbird.cn:8000/UserInterface/GetUserInfo.asp?UserName=" & Server.UrlEncode(uid) & "&Password=" & Server.UrlEncode(pwd)

            req = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = "GET"

            Using wr As HttpWebResponse = CType(req.GetResponse, HttpWebResponse)
                Using s As Stream = wr.GetResponseStream()
                    ' Encoding.Default decodes the reply with the server's ANSI code page.
                    Using sr As StreamReader = New StreamReader(s, Encoding.Default)

                        Dim html As String = sr.ReadToEnd

                        ' The raw reply becomes a key/value dictionary. Each field below is
                        ' written only when its key is present, so a partial reply still yields a
                        ' shorter list.
                        Dim result As Dictionary(Of String, String) = bc.SmsTask.GetResult(html)
                        Dim strValue As StringBuilder = New StringBuilder
                        ' Only a ResultCode of exactly "0" counts as success. Otherwise the
                        ' provider's ResultStr text is shown if present, else a generic failure
                        ' line.
                        If result.ContainsKey("ResultCode") AndAlso (result("ResultCode") = "0") Then
                            strValue.AppendLine("<ul style='list-style-type:square;margin:0 0 0 22px'>")
                            ' uid comes straight from the query string, so it is HTML-encoded
                            ' before being echoed into the page.
                            strValue.AppendLine("<li>账户名：" & Server.HtmlEncode(uid) & "</li>")
                            If result.ContainsKey("RegDatetime") Then
                                strValue.AppendLine("<li>开户时间：" & result("RegDatetime") & "</li>")
                            End If
                            Dim intValue As Int32
                            ' Balance and BalanceUsed are divided by 10000 for display in yuan.
                            ' For example, 1234500 becomes 123.45. A value that does not parse as
                            ' Int32 skips its list item rather than failing.
                            If result.ContainsKey("Balance") AndAlso Int32.TryParse(result("Balance"), intValue) Then
                                strValue.AppendLine("<li>账户余额：" & CStr(intValue / 10000.0R) & "元</li>")
                            End If
                            Dim usedValue As Int32
                            If result.ContainsKey("BalanceUsed") AndAlso Int32.TryParse(result("BalanceUsed"), usedValue) Then
                                strValue.AppendLine("<li>消费总额：" & CStr(usedValue / 10000.0R) & "元</li>")
                            End If
                            If result.ContainsKey("SmsSent") Then
                                strValue.AppendLine("<li>累计提交短信数量：" & result("SmsSent") & "</li>")
                            End If
                            If result.ContainsKey("LastDeliverTime") Then
                                strValue.AppendLine("<li>上次提交短信时间：" & result("LastDeliverTime") & "</li>")
                            End If
                            Response.Write(strValue.ToString() & "</ul>")
                        ElseIf result.ContainsKey("ResultStr") Then
                            Response.Write("<img src='images/info.gif' align='absmiddle' /> 查询账户信息失败：" & result("ResultStr"))
                        Else
                            Response.Write("<img src='images/info.gif' align='absmiddle' /> 查询账户信息失败！")
                        End If

                    End Using
                End Using
            End Using

        ElseIf plat = "B" Then
            'http://211.147.244.114:9801/CASServer/SmsAPI/QueryUserInfo.jsp?userid=****&password=****
            '返回为XML，格式为
            '<?xml version="1.0" encoding="utf-8"?>
            '<root return = "0"  info = "下发成功"  taskid="5555555555">
            '<USERID > 用户名称 </ USERID >
            '<NAME > 用户姓名 </ NAME >
            '<SIGN > 手机短信签名 </ SIGN >
            '<RICHES > 短信剩余数（个） </ RICHES >
            '<TOTALIN > 充值短信总数（个） </ TOTALIN >
            '<TOTALSEND > 已发送短信总数（个） </ TOTALSEND >
            '<maxchars_yd > 每条短信最大字符数 //  移动
            '</ maxchars_yd >
            '<maxchars_lt > 每条短信最大字符数 //  联通
            '</ maxchars_lt >
            '<maxchars_xlt > 每条短信最大字符数 //  小灵通
            '</ maxchars_xlt >
            '</root >
            Dim req As HttpWebRequest
            Dim url As String = "http://211.147.244.114:9801/CASServer/SmsAPI/QueryUserInfo.jsp?userid=" & HttpUtility.UrlEncode(uid, Encoding.UTF8) & "&password=" & HttpUtility.UrlEncode(pwd, Encoding.UTF8)

            req = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = "GET"

            Dim wr As HttpWebResponse = CType(req.GetResponse, HttpWebResponse)

            Dim xmlDoc As XmlDocument = New XmlDocument 'XmlDataDocument
            ' With no resolver, the parser will not fetch external DTDs or entities that the reply
            ' refers to.
            xmlDoc.XmlResolver = Nothing

            ' The response is not in a Using block, so the Finally closes it even when Load throws
            ' on malformed XML.
            Try
                xmlDoc.Load(wr.GetResponseStream())
            Finally
                wr.Close()
            End Try

            Try
                ' If root or any element below is missing, the indexer returns Nothing and the
                ' next member access throws. The Catch then writes the exception message instead
                ' of a partial list, because sb is only written once every field has been read.
                Dim root As XmlElement = CType(xmlDoc.GetElementsByTagName("root")(0), XmlElement)
                ' A return attribute of "0" means success. Any other value shows the provider's
                ' info attribute as the account status.
                If root.GetAttribute("return") = "0" Then
                    Dim sb As StringBuilder = New StringBuilder("<ul style='list-style-type:square;margin:0 0 0 22px'>")
                    Dim xmlelem As XmlElement = CType(root.GetElementsByTagName("NAME")(0), XmlElement)
                    sb.Append("<li>账户名：" & xmlelem.InnerText & "</li>")
                    xmlelem = CType(root.GetElementsByTagName("SIGN")(0), XmlElement)
                    sb.Append("<li>短信签名：" & xmlelem.InnerText & "</li>")
                    xmlelem = CType(root.GetElementsByTagName("RICHES")(0), XmlElement)
                    sb.Append("<li>剩余短信条数：" & xmlelem.InnerText & "</li>")
                    xmlelem = CType(root.GetElementsByTagName("TOTALIN")(0), XmlElement)
                    sb.Append("<li>累计充值短信条数：" & xmlelem.InnerText & "</li>")
                    xmlelem = CType(root.GetElementsByTagName("TOTALSEND")(0), XmlElement)
                    sb.Append("<li>累计发送短信条数：" & xmlelem.InnerText & "</li>")
                    xmlelem = CType(root.GetElementsByTagName("maxchars_yd")(0), XmlElement)
                    sb.Append("<li>移动单条字符数：" & xmlelem.InnerText & "</li>")
                    xmlelem = CType(root.GetElementsByTagName("maxchars_lt")(0), XmlElement)
                    sb.Append("<li>联通单条字符数：" & xmlelem.InnerText & "</li>")
                    xmlelem = CType(root.GetElementsByTagName("maxchars_xlt")(0), XmlElement)
                    sb.Append("<li>小灵通单条字符数：" & xmlelem.InnerText & "</li>")
                    Response.Write(sb.ToString & "</ul>")

                Else
                    Response.Write("<img src='images/info.gif' align='absmiddle' /> 账户状态：" & root.GetAttribute("info"))
                End If
            Catch ex As Exception
                Response.Write("解析查询结果时出错：" & ex.Message)
            End Try

        ElseIf plat = "C" Then
            'http://api.52ao.com/m/?user=****&pass=****&encode=GBK
            'HTTP 200 OK,剩余条数,总发送量,计费方式（条/元）
            ' 返回示例:200,777,97,元

            Dim req As HttpWebRequest
            Dim url As String = "http://api.52ao.com/m/?user=" & HttpUtility.UrlEncode(uid, Encoding.GetEncoding("GBK"))
            ' This provider receives the MD5 hash of the password, as uppercase hex from
            ' HashPasswordForStoringInConfigFile, rather than the password itself.
            url = url & "&pass=" & HttpUtility.UrlEncode(FormsAuthentication.HashPasswordForStoringInConfigFile(pwd, "MD5"), Encoding.GetEncoding("GBK"))
            url &= "&encode=GBK"

            req = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = "GET"

            Dim parts() As String
            Dim html As String
            Try
                Using wr As HttpWebResponse = CType(req.GetResponse, HttpWebResponse)
                    Using s As Stream = wr.GetResponseStream()
                        Using sr As StreamReader = New StreamReader(s, Encoding.Default)
                            html = sr.ReadToEnd
                            ' The comma-separated reply is split with empty fields dropped. For
                            ' example, "200,50,3,条" gives parts(0) = "200" and parts(1) = "50",
                            ' shown as 50条. An empty reply or a bare "200" leaves too few parts,
                            ' so the indexing throws and lands in the Catch below.
                            parts = html.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

                            ' "101" is reported as a wrong user name or password. Any other first
                            ' field echoes the whole raw reply as the error code.
                            Select Case parts(0)
                                Case "200"
                                    Response.Write("<ul style='list-style-type:square;margin:0 0 0 22px'><li>账户名：" & Server.HtmlEncode(uid) & "</li><li>短信余额：" & parts(1) & "条</li></ul>")
                                Case "101"
                                    Response.Write("用户名或密码错误！")
                                Case Else
                                    Response.Write("查询账户信息失败！错误代码：" & html)
                            End Select

                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Network failures, HTTP error statuses raised by GetResponse and short replies
                ' all end here with the exception message.
                Response.Write("查询账户状态出错：" & ex.Message)
            End Try
        ElseIf plat = "Z" Then
            ' Custom-built interfaces have no query API, so no remote call is made and the user is
            ' pointed to the provider's own client.
            Response.Write("<img src='images/info.gif' align='absmiddle' /> 您使用的是定制开发的短信接口，请使用短信服务商提供的客户端软件查询账户信息！")
        Else
            Response.Write("错误：无效的短信平台！")
        End If

        ' Flush sends the buffered fragment before Close ends the connection, so nothing else is
        ' appended after it.
        Response.Flush()
        Response.Close()

    End Sub

End Class
