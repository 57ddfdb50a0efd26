@Code
    ViewBag.Title = "Sign in"
End Code
<h1>Sign in with your mobile PIN</h1>
<form id="login" onsubmit="postForm('login', '/Account/Login'); return false;">
    <label>UserID <input name="UserID" autocomplete="username" /></label>
    <label>PIN <input name="PinNumber" type="password" inputmode="numeric" /></label>
    <button type="submit">Sign in</button>
</form>
