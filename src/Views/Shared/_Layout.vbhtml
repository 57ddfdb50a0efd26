<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <title>@ViewBag.Title</title>
    <script src="@Url.Content("~/Scripts/site.js")"></script>
</head>
<body>
    <div id="message"></div>
    @RenderBody()
</body>
</html>
