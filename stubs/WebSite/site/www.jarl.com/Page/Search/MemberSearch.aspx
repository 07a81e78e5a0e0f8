<html>
<body>
<h1>会員局検索</h1>
<form method="get" action="MemberSearch.aspx">
<input type="text" name="txtCallSign" value="">
<input type="submit" name="btnSearch" value="検索">
</form>
</body>
</html>
