@Code ViewBag.Title = "Duo sign-in" End Code
<form id="duo">
    <input name="Username" value="@ViewData("DuoUserName")" placeholder="Duo username" />
    <input name="Passcode" autocomplete="off" placeholder="Passcode" />
    <input type="hidden" name="SelectedDeviceId" id="SelectedDeviceId" />
    <button type="button" onclick="duo('SendDuoPush')">Send me a push</button>
    <button type="button" onclick="duo('SendDuoCall')">Call me</button>
    <button type="button" onclick="duo('SendDuoSMS')">Text me a passcode</button>
    <button type="button" onclick="postForm('duo', '/Account/LoginDuoSMS')">Sign in with the texted passcode</button>
    <button type="button" onclick="postForm('duo', '/Account/SendPasscode')">Sign in with a passcode</button>
</form>
<script>
    // Push and call are answered on the phone: poll every 2 s while the answer says it is waiting.
    var duoPoll = { SendDuoPush: "/Account/LoginDuoPush", SendDuoCall: "/Account/LoginDuoCall" };
    function duo(action) {
        postForm("duo", "/Account/" + action, function (answer) { if (answer.Success && duoPoll[action]) duoWait(duoPoll[action]); });
        document.getElementById("SelectedDeviceId").value = "";
    }
    function duoWait(url) {
        setTimeout(function () { postForm("duo", url, function (answer) { if (/^Waiting/.test(answer.Message)) duoWait(url); }); }, 2000);
    }
    // Called by the buttons of the device list (_DevicesList).
    function UseThisDevice(deviceId, factor) {
        document.getElementById("SelectedDeviceId").value = deviceId;
        duo({ push: "SendDuoPush", sms: "SendDuoSMS", phone: "SendDuoCall" }[factor]);
    }
</script>
