@Code
    ViewBag.Title = "HTTPS required"
End Code
<h1>HTTPS required</h1>
<p>This site must be opened over a secure (https) connection.</p>
