@Code
    ViewBag.Title = "No access"
End Code
<h1>No access</h1>
<p>You do not have mobile access to this password.</p>
<p><a href="/Home/Index">Password lists</a></p>
