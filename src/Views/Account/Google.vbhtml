@Code ViewBag.Title = "Google Authenticator" End Code
<form id="login">
    <input name="UserID" placeholder="UserID" />
    <input name="GoogleVerificationCode" placeholder="Verification code" autocomplete="off" />
    <button type="button" onclick="postForm('login', '/Account/LoginGoogle')">Sign in</button>
</form>
