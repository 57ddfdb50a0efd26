@Code
    ViewBag.Title = "Search"
End Code
<h1>Search all passwords</h1>
<p><a href="/Home/Index">Password lists</a></p>
<form id="filter" onsubmit="fetchList('/Passwords/SearchPasswords', this.search.value, showRecords); return false;">
    <input name="search" placeholder="Search (&quot;quotes&quot; for an exact value)" /> <button type="submit">Search</button>
</form>
<ul id="records"></ul>
<script>
    function showRecords(records) {
        document.getElementById("records").innerHTML = records.map(function (r) {
            return '<li><a href="/Passwords/ViewPassword/' + r.PasswordListID + '?PasswordID=' + r.PasswordID + '">' + escapeHtml(r.Title) + '</a> ' +
                escapeHtml(r.Description) + ' <small>' + escapeHtml(r.CombinedTreePath || r.PasswordList) + '</small></li>';
        }).join("");
    }
</script>
