@Code
    ViewBag.Title = "Sign in"
End Code
<h1>Sign in with your password</h1>
<form id="login" onsubmit="postForm('login', '/Account/FormLogin', null, secondStep(@ViewBag.AuthenticationOption)); return false;">
    <label>UserID <input name="UserID" autocomplete="username" /></label>
    <label>Password <input name="Password" type="password" /></label>
    <button type="submit">Next</button>
</form>
