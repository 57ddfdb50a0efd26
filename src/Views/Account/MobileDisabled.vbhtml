@Code
    ViewBag.Title = "Mobile access is disabled"
End Code
<h1>Mobile access is disabled</h1>
<p>Mobile access to the password vault has been disabled by your administrators.</p>
