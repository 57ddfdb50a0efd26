@Code
    ViewBag.Title = "Password lists"
End Code
<h1>Password lists</h1>
<p><a href="/Passwords/Search">Search all passwords</a> | <a href="/Account/LogOff">Sign out</a></p>
<form id="filter" onsubmit="load(); return false;">
    <input name="search" placeholder="Filter lists" /> <button type="submit">Filter</button>
</form>
<ul id="lists"></ul>
<script>
    function load() {
        fetchList("/Home/PasswordLists", document.forms.filter.search.value, function (lists) {
            document.getElementById("lists").innerHTML = lists.map(function (l) {
                return '<li><a href="/Passwords/Index/' + l.PasswordListID + '">' + escapeHtml(l.CombinedTreePath) + '</a> ' + escapeHtml(l.Description) + '</li>';
            }).join("");
        });
    }
    load();
</script>
