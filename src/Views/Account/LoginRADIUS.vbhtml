@Code ViewBag.Title = "RADIUS" End Code
<form id="login">
    <input type="hidden" name="UserName" value="@Session("RADIUSUserName")" />
    <input type="password" name="Password" placeholder="RADIUS password" />
    <button type="button" onclick="postForm('login', '/Account/LoginRADIUS')">Sign in</button>
</form>
