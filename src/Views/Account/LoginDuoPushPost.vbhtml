@Code
    ViewBag.Title = "Duo sign-in"
    ViewData("DuoUserName") = Session("DuoUserName")
End Code
@Html.Partial("Duo")
