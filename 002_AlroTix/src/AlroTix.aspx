<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>404</title></head>
<body>
<h1>404</h1>
<p>您访问的页面不存在！</p>
</body>
</html>
