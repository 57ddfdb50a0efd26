@Code
    ViewBag.Title = "Locked out"
End Code
<h1>Locked out</h1>
<p>Too many failed sign-in attempts. Please try again later.</p>
