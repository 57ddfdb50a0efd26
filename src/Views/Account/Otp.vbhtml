@Code ViewBag.Title = "One-Time Password" End Code
<form id="login">
    <input name="UserID" placeholder="UserID" />
    <input name="OneTimePassword" placeholder="One-time password" autocomplete="off" />
    <button type="button" onclick="postForm('login', '/Account/LoginOtp')">Sign in</button>
</form>
