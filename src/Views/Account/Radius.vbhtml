@Code ViewBag.Title = "RADIUS" End Code
<form id="login">
    <input name="UserName" placeholder="RADIUS username" />
    <input type="password" name="Password" placeholder="Password" />
    <button type="button" onclick="postForm('login', '/Account/LoginRADIUS')">Sign in</button>
</form>
