@Code
    ViewBag.Title = "Sign in"
End Code
<h1>Sign in with your password</h1>
<form id="login" onsubmit="postForm('login', '/Account/FormLoginOnly'); return false;">
    <label>UserID <input name="UserID" autocomplete="username" /></label>
    <label>Password <input name="Password" type="password" /></label>
    <button type="submit">Sign in</button>
</form>
