@Code ViewBag.Title = "SafeNet passcode" End Code
<form id="login">
    <input name="Username" value="@Session("SafeNetUserName")" placeholder="SafeNet username" />
    <input name="Passcode" type="password" placeholder="Passcode" />
    <button type="button" onclick="postForm('login', '/Account/LoginSafeNet')">Sign in</button>
</form>
