<%-- Stand-in for the larger program's sign-in: it is not the real sign-in and checks no password. --%>
<%@ Page Language="C#" AutoEventWireup="false" Inherits="StubLogin" %>
<!DOCTYPE html>
<html>
<head><title>Sign in (stand-in)</title></head>
<body>
    <form method="post">
        <label>User code <input type="text" name="UserCode" /></label>
        <label>Hospital code <input type="text" name="HoCode" /></label>
        <label>User name <input type="text" name="UserName" /></label>
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>
