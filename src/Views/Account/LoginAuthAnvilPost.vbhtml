@Code ViewBag.Title = "AuthAnvil passcode" End Code
<form id="login">
    <input name="Username" value="@Session("AuthAnvilUsername")" placeholder="AuthAnvil username" />
    <input name="Passcode" type="password" autocomplete="off" placeholder="Passcode" />
    <button type="button" onclick="postForm('login', '/Account/LoginAuthAnvil')">Sign in</button>
</form>
