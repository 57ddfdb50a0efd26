' Serves the mobile home page and a JSON feed of the password lists that the signed-in user may
' open from a mobile device. Both actions first copy the configured mobile theme into session.
' They then call GetSkin, which derives a short skin name from that theme and stores it in
' Session("Skin") for the views to read. The list action reads the record limit and user ID from
' session, so those keys must already be set. It filters by one search term taken from the grid
' filter and returns the matching rows as JSON.
Imports System.Data.SqlClient
Imports System.Web.Mvc

Public Class HomeController
    Inherits System.Web.Mvc.Controller

    <Authorize()>
    Function Index() As ActionResult

        Session("MobileTheme") = SystemSettings.MobileTheme
        GetSkin()

        Return View()
    End Function

    <Authorize()>
    <ActionName("PasswordLists")>
    Function GetPasswordList(filter As FilterContainer) As ActionResult

        Session("MobileTheme") = SystemSettings.MobileTheme
        GetSkin()

        Dim SQL As String = ""
        Dim passwordLists As New List(Of PasswordList)

        Using sqlConnection1 As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            sqlConnection1.Open()

            Dim cmd As SqlCommand
            Dim reader As SqlDataReader

            cmd = New SqlCommand(SQL, sqlConnection1)

            ' A root TreePath of one character "\" becomes "\" plus the list name, so "\" with
            ' "Servers" sorts as "\Servers". A deeper path gets "\" and the list name too.
            SQL += "SELECT TOP (@MaxRecords) PasswordLists.PasswordListID, PasswordLists.PasswordList, CAST(CASE WHEN LEN(TreePath) = 1 THEN '\' + PasswordList ELSE TreePath + '\' + PasswordList END AS VARCHAR(MAX)) as CombinedTreePath, PasswordLists.TreePath, PasswordLists.Description, PasswordLists.ImageFileName "
            SQL += "FROM [PasswordListsACL] "
            SQL += "INNER JOIN PasswordLists ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
            SQL += "LEFT OUTER JOIN SecurityGroupsMembership ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            SQL += "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            ' The user can match either the ACL row's own UserID or a group membership's UserID.
            ' The LEFT joins keep direct grants that have no group attached.
            SQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.MobileAccess = 1) AND ((PasswordListsACL.UserID = @UserID) OR (SecurityGroupsMembership.UserID = @UserID)) "
            SQL += "AND ((PasswordLists.PasswordList LIKE @SearchValue) OR (PasswordLists.TreePath LIKE @SearchValue)) "
            ' Grouping collapses duplicate rows when the same list is reached through a direct
            ' grant and through one or more groups.
            SQL += "GROUP BY PasswordLists.PasswordListID, PasswordList, PasswordLists.TreePath, PasswordLists.Description, PasswordLists.ImageFileName "
            SQL += "ORDER BY CombinedTreePath"

            cmd = New SqlCommand(SQL, sqlConnection1)
            ' If the session value is missing, CInt gives 0, so TOP (0) returns no rows.
            cmd.Parameters.AddWithValue("@MaxRecords", CInt(Session("MobileMaxRecords")))
            cmd.Parameters.AddWithValue("@UserID", Session("UserID"))

            ' Only the first filter's value is used. A term "web" becomes "%web%", which matches
            ' the list name or tree path anywhere in the text. With no filter logic, "%%" matches
            ' every non-null name or path.
            If Not filter.logic Is Nothing Then
                cmd.Parameters.AddWithValue("@SearchValue", "%" & filter.filters(0).value.ToString() & "%")
            Else
                cmd.Parameters.AddWithValue("@SearchValue", "%%")
            End If

            reader = cmd.ExecuteReader()

            If reader.HasRows = True Then

                While reader.Read()

                    Dim passwordListItem As New PasswordList()
                    passwordListItem.PasswordListID = CInt(reader("PasswordListID"))
                    passwordListItem.PasswordList = reader("PasswordList").ToString()
                    passwordListItem.Description = reader("Description").ToString()
                    passwordListItem.CombinedTreePath = reader("CombinedTreePath").ToString()
                    passwordListItem.ImageFileName = reader("ImageFileName").ToString

                    passwordLists.Add(passwordListItem)

                End While 'While reader.Read()

            End If

            reader.Dispose()

        End Using 'sqlConnection1

        ' AllowGet is needed so the client can fetch the list with a GET request.
        Return Json(passwordLists, JsonRequestBehavior.AllowGet)

    End Function

    Public Sub GetSkin()
        ' Maps the theme stylesheet file name to the text between the fixed prefix and ".min.css".
        ' For example, "kendo.mobile.android.dark.min.css" gives "android.dark". Any unlisted
        ' theme falls back to "flat".
        Select Case SystemSettings.MobileTheme
            Case "kendo.mobile.flat.min.css"
                Session("Skin") = "flat"
            Case "kendo.mobile.fiori.min.css"
                Session("Skin") = "fiori"
            Case "kendo.mobile.ios.min.css"
                Session("Skin") = "ios"
            Case "kendo.mobile.wp8.min.css"
                Session("Skin") = "wp8"
            Case "kendo.mobile.office365.min.css"
                Session("Skin") = "office365"
            Case "kendo.mobile.nova.min.css"
                Session("Skin") = "nova"
            Case "kendo.mobile.meego.min.css"
                Session("Skin") = "meego"
            Case "kendo.mobile.blackberry.min.css"
                Session("Skin") = "blackberry"
            Case "kendo.mobile.material.min.css"
                Session("Skin") = "material"
            Case "kendo.mobile.android.dark.min.css"
                Session("Skin") = "android.dark"
            Case "kendo.mobile.android.light.min.css"
                Session("Skin") = "android.light"
            Case Else
                Session("Skin") = "flat"
        End Select
    End Sub


End Class
