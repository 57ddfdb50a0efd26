@Code
    ViewBag.Title = "Signed out"
End Code
<h1>Signed out</h1>
<p><a href="/Account/Login">Sign in again</a></p>
