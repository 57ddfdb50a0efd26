@* The device table SendDuoPush / SendDuoSMS / SendDuoCall built; its buttons call UseThisDevice (Duo view). *@
@Html.Raw(ViewBag.Devices)
