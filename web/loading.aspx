<%@ Page Language="C#" %>
<html>
<head><title></title></head>
<body>
<p>正在加载，请稍候…</p>
<script type="text/javascript">
var q = location.search;
location.replace(q.substring(q.indexOf('tourl=') + 6));
</script>
</body>
</html>
