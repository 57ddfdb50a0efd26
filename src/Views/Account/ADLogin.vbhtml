@Code ViewBag.Title = "Active Directory sign-in" End Code
<form id="login">
    <input name="UserID" placeholder="DOMAIN\user or user@domain" />
    <input name="Password" type="password" placeholder="Password" />
    <button type="button" onclick="postForm('login', '/Account/LoginAD')">Sign in</button>
</form>
