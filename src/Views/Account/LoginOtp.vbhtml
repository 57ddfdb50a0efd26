@Code ViewBag.Title = "One-Time Password" End Code
<form id="login">
    <input type="hidden" name="UserID" value="@Session("UserID")" />
    <input name="OneTimePassword" placeholder="One-time password" autocomplete="off" />
    <button type="button" onclick="postForm('login', '/Account/LoginOtp')">Sign in</button>
</form>
