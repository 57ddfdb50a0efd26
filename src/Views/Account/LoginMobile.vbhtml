@Code
    ViewBag.Title = "Mobile PIN"
End Code
<h1>Enter your mobile PIN</h1>
<form id="login" onsubmit="postForm('login', '/Account/LoginMobilePost'); return false;">
    <input type="hidden" name="UserID" value="@Session("UserID")" />
    <label>PIN <input name="PinNumber" type="password" inputmode="numeric" /></label>
    <button type="submit">Sign in</button>
</form>
