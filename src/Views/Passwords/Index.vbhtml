@Code
    ViewBag.Title = "Passwords"
End Code
<h1>Passwords</h1>
<p><a href="/Home/Index">Password lists</a> | <a href="/Passwords/Search">Search all passwords</a></p>
<form id="filter" onsubmit="load(); return false;">
    <input name="search" placeholder="Search this list (&quot;quotes&quot; for an exact value)" /> <button type="submit">Search</button>
</form>
<ul id="records"></ul>
<script>
    function load() {
        fetchList("/Passwords/QueryPasswords", document.forms.filter.search.value, showRecords);
    }
    function showRecords(records) {
        document.getElementById("records").innerHTML = records.map(function (r) {
            return '<li><a href="/Passwords/ViewPassword/' + r.PasswordListID + '?PasswordID=' + r.PasswordID + '">' + escapeHtml(r.Title) + '</a> ' +
                escapeHtml(r.Description) + ' <small>' + escapeHtml(r.CombinedTreePath || r.PasswordList) + '</small></li>';
        }).join("");
    }
    load();
</script>
