@Code ViewBag.Title = "AuthAnvil sign-in" End Code
<form id="login">
    <input name="Username" placeholder="AuthAnvil username" />
    <input name="Passcode" type="password" autocomplete="off" placeholder="Passcode" />
    <button type="button" onclick="postForm('login', '/Account/LoginAuthAnvil')">Sign in</button>
</form>
