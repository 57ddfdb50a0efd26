@Code
    ViewBag.Title = "Web server not registered"
End Code
<h1>Web server not registered</h1>
<p>This web server is not registered as an authorised web server.</p>
