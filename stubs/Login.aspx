<%-- Sign-in stand-in: the larger program's sign-in is not part of this project. No password, no users. --%>
<%@ Page AutoEventWireup="false" Inherits="Login" %>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form method="post">
        <label>User ID <input name="UserID" /></label>
        <button type="submit">Sign in</button>
    </form>
</body>
</html>
