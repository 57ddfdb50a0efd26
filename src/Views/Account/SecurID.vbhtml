@Code ViewBag.Title = "SecurID sign-in" End Code
<form id="login">
    <input name="Username" placeholder="SecurID username" />
    <input name="Passcode" type="password" placeholder="Passcode" />
    <button type="button" onclick="postForm('login', '/Account/LoginSecurID')">Sign in</button>
</form>
