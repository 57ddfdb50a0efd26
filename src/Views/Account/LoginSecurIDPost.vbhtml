@Code ViewBag.Title = "SecurID passcode" End Code
<form id="login">
    <input name="Username" value="@Session("SecurIDUserID")" placeholder="SecurID username" />
    <input name="Passcode" type="password" placeholder="Passcode" />
    <button type="button" onclick="postForm('login', '/Account/LoginSecurID')">Sign in</button>
</form>
