@Code
    ViewBag.Title = "Upgrade required"
End Code
<h1>Upgrade required</h1>
<p>The mobile client is older than the database. Please upgrade the mobile client.</p>
