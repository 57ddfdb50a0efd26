@Code
    ViewBag.Title = "Temporary PIN"
End Code
<h1>Sign in with a PIN sent by e-mail</h1>
<form id="login" onsubmit="postForm('login', '/Account/LoginTempPinCode'); return false;">
    <label>UserID <input name="UserID" autocomplete="username" value="@Session("UserID")" /></label>
    <button type="button" onclick="postForm('login', '/Account/InitiateEmailPinCode')">E-mail me a PIN</button>
    <label>PIN <input name="PinNumber" type="password" inputmode="numeric" /></label>
    <button type="submit">Sign in</button>
    <button type="button" onclick="postForm('login', '/Account/ClearTempPinCode')">Clear the PIN</button>
</form>
