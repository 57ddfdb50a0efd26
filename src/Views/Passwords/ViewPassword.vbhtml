@Code
    ViewBag.Title = "Password"
End Code
<p><a href="/Passwords/Index/@Session("PasswordListID")">Back to the list</a></p>
<h1 id="title"></h1>
<dl id="fields"></dl>
<script>
    // A list without column settings leaves the visibility unset: its fixed fields show, its generic fields don't.
    var fixedFields = [["UserName", "User name"], ["Description", "Description"], ["AccountType", "Account type"], ["URL", "URL"],
        ["Password", "Password"], ["ExpiryDate", "Expiry date"], ["Notes", "Notes"]];
    fetchList("/Passwords/QueryPassword", "", function (records) {
        if (records.length == 0) { document.getElementById("title").textContent = "Record not found"; return; }
        var p = records[0], html = "";
        fixedFields.forEach(function (f) { html += field(p[f[0] + "_Visible"] || "block", f[1], p[f[0]]); });
        for (var i = 1; i <= 10; i++) html += field(p["GenericField" + i + "_Visible"], p["GenericField" + i + "_Label"], p["GenericField" + i]);
        document.getElementById("title").textContent = p.Title;
        document.getElementById("fields").innerHTML = html;
    });
    function field(visible, label, value) {
        return visible == "block" ? "<dt>" + escapeHtml(label) + "</dt><dd>" + escapeHtml(value) + "</dd>" : "";
    }
</script>
