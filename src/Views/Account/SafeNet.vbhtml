@Code ViewBag.Title = "SafeNet sign-in" End Code
<form id="login">
    <input name="Username" placeholder="SafeNet username" />
    <input name="Passcode" type="password" placeholder="Passcode" />
    <button type="button" onclick="postForm('login', '/Account/LoginSafeNet')">Sign in</button>
</form>
