@Code ViewBag.Title = "Google Authenticator" End Code
<form id="login">
    <input type="hidden" name="UserID" value="@Session("UserID")" />
    <input name="GoogleVerificationCode" placeholder="Verification code" autocomplete="off" />
    <button type="button" onclick="postForm('login', '/Account/LoginGoogle')">Sign in</button>
</form>
