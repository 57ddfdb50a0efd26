@Code
    ViewBag.Title = "Upgrade required"
End Code
<h1>Upgrade required</h1>
<p>The database is older than the mobile client. Please upgrade the main web site.</p>
