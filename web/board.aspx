<%@ Page Language="C#" %>
<html>
<head><title></title>
<script type="text/javascript">
function detail(url) { frames['detailframe'].location = url; }
</script>
</head>
<frameset rows="55%,*">
<frame name="listframe" src="<%= HttpUtility.HtmlAttributeEncode(Request.QueryString["listUrl"]) %>" />
<frame name="detailframe" src="<%= HttpUtility.HtmlAttributeEncode(Request.QueryString["detailUrl"] ?? "about:blank") %>" />
</frameset>
</html>
