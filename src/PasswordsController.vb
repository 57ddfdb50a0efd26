' Serves the mobile pages that browse, search and open stored password records, returning views or
' JSON built from SQL Server queries over password lists, password records and their
' access-control tables. Index and ViewPassword check list permission and save the chosen list and
' password ids in session. QueryPasswords and QueryPassword later read those session values, so
' each must follow its page action in the same session. QueryPasswords and SearchPasswords merge
' rows from list ACLs, group memberships and per-password ACLs into one DataTable keyed by
' PasswordID, then cap and sort them. Every action first stores the mobile theme and calls
' GetSkin.
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Data
Imports System.Configuration

''' <summary>
''' Each action carries the Authorize attribute, so an authenticated user is needed throughout. The
''' controller keeps no fields; theme, skin, list id, password id, user id and record cap all travel
''' between requests in Session, because ASP.NET MVC builds a new controller for each request.
''' </summary>
Public Class PasswordsController
     Inherits System.Web.Mvc.Controller

     '
     ' GET: /Passwords/Index
     <Authorize()>
     Function Index(ByVal id As Integer) As ActionResult
          ' Called when the user selects a password list
          Session("MobileTheme") = SystemSettings.MobileTheme
          ' GetSkin reads SystemSettings.MobileTheme itself rather than the session value just
          ' stored, so the two calls can run in either order; both session keys are set together
          ' for the views to use.
          GetSkin()

          ' The list id is saved before the permission check, so it stays in session even when the
          ' no-access view is shown; QueryPasswords later reads this key to decide which list to
          ' load.
          Session("PasswordListID") = id

          ' Common.QueryIfUserHasPermissions alone decides access for this list id; only a True
          ' result shows the list page.
          Dim PermissionsOK As Boolean = Common.QueryIfUserHasPermissions(id)

          If PermissionsOK = True Then
               Return View()
          Else
               ' A False result leads here, with the list id from above still left in session.
               Return View("NoAccessList")
          End If
     End Function

     '
     ' GET: /Passwords/Search
     <Authorize()>
     Public Function Search() As ActionResult
          ' This action only renders the page; the search itself runs when the page posts to
          ' SearchPasswords, which searches across lists and reads no list id from session.
          Session("MobileTheme") = SystemSettings.MobileTheme
          GetSkin()
          ' Called when the user clicks on the Search button from the Index screen
          Return View()
     End Function


     '
     ' GET: /Passwords/ViewPassword
     <Authorize()>
     Function ViewPassword(ByVal id As Integer, PasswordID As Integer) As ActionResult
          Session("MobileTheme") = SystemSettings.MobileTheme
          GetSkin()
          ' Id      = PasswordListID
          ' PasswordID = PasswordID

          Dim PermissionsOK As Boolean = Common.QueryIfUserHasPermissions(id)

          ' Unlike Index, both ids reach the session only after the permission check passes;
          ' QueryPassword, which reads them, still checks the list again before loading anything.
          If PermissionsOK = True Then
               Session("PasswordListID") = id
               Session("PasswordID") = PasswordID
               Return View()
          Else
               ' A denied request leaves any earlier PasswordListID and PasswordID values in
               ' session unchanged.
               Return View("NoAccess")
          End If
     End Function

     '
     ' POST: /Passwords/QueryPasswords
     <Authorize()>
     <ActionName("QueryPasswords")>
     Public Function QueryPasswords(ByVal filter As FilterContainer) As ActionResult
          ' Returns JSON rows for the passwords in the list held in Session("PasswordListID") that
          ' the user reaches on mobile, optionally narrowed by the grid's first filter value. It
          ' works in four passes on one open connection: fold the list ACL permission, add
          ' passwords from list ACLs, then merge per-password grants made to the user and to the
          ' user's groups, matching rows by PasswordID.
          Session("MobileTheme") = SystemSettings.MobileTheme
          GetSkin()

          ' Read as a String and bound as a SQL parameter in each pass; the value comes from
          ' Index, so Index must have run earlier in this session.
          Dim PasswordListID As String = Session("PasswordListID")

          ' Shared flag for both merge loops; each loop sets it on a PasswordID match and resets
          ' it after every reader row.
          Dim Found As Boolean = False

          Dim sSQL As String = ""
          ' Running list permission. It starts at "G" and is replaced only when
          ' Common.AccessPermissionGreater returns True for a row's value against it; the final
          ' value is written into every row the list-ACL passes add.
          Dim AccessLevel As String = "G"
          '--------------------------------------------
          Dim dt As New DataTable
          ' True when the search text was wrapped in double quotes; it switches every pass from
          ' word-by-word LIKE matching to exact equality on single fields.
          Dim SearchingPasswordNotes As Boolean = False
          '--------------------------------------------

          ' The logic here is to obtain all password records that the current user has access to, but we need to obtain the permissions from all the places they may exist, Password ACL, SecurityGroup ACL or in the PasswordList ACL.

          Dim SearchValue As String = ""

          ' A Nothing logic means the grid sent no filter, so no search clause is added and every
          ' accessible, undeleted password of the list comes back.
          If filter.logic IsNot Nothing Then
               ' Only the first filter entry is read; any further entries have no effect on the
               ' SQL.
               SearchValue = filter.filters(0).value.ToString
               ' Example: the text prod db inside double quotes stays whole as prod db and is
               ' compared with = against each field, while prod db without quotes splits into the
               ' words prod and db, each matched with LIKE.
               If Left(SearchValue, 1) = """" And Right(SearchValue, 1) = """" Then
                    SearchingPasswordNotes = True
                    ' TrimStart and TrimEnd strip every leading and trailing quote, not just one,
                    ' so text written with doubled quotes is also reduced to its inner words.
                    SearchValue = SearchValue.TrimStart("""")
                    SearchValue = SearchValue.TrimEnd("""")
               End If
          End If

          '----------------------------------------------------------------------------------------
          ' Used to pass back on to the calling screen above
          Dim TotalRecords As Integer
          '----------------------------------------------------------------------------------------

          Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
               ' One connection serves all four passes. Each reader is disposed before the next
               ' ExecuteReader, because a SqlConnection allows only one open reader unless
               ' multiple active result sets are enabled.
               sqlConn.Open()

               ' First branch of the union: list ACL rows naming the user directly, tagged with a
               ' NULL SecurityGroupID so the loop below can tell them from group rows.
               sSQL = "SELECT PasswordLists.PasswordListID, PasswordListsACL.Permissions, NULL AS SecurityGroupID "
               sSQL += "FROM [PasswordListsACL] "
               sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
               sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
               sSQL += "WHERE (PasswordListsACL.UserID = @UserID) AND (Passwords.PasswordListID = @PasswordListID) AND (PasswordListsACL.MobileAccess = 1) "
               sSQL += "GROUP BY PasswordLists.PasswordListID, PasswordListsACL.Permissions "
               ' UNION ALL keeps duplicate rows across the branches; the fold below reduces all of
               ' them to one value, so duplicates do no harm.
               sSQL += "UNION ALL "
               sSQL += "SELECT PasswordLists.PasswordListID, PasswordListsACL.Permissions, PasswordListsACL.SecurityGroupID "
               sSQL += "FROM [PasswordListsACL] "
               sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
               sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
               ' The WHERE on SecurityGroupsMembership.UserID drops rows with no matching
               ' membership, so this left join keeps only ACL rows given to groups the user
               ' belongs to.
               sSQL += "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
               sSQL += "WHERE (SecurityGroupsMembership.UserID = @UserID) AND (Passwords.PasswordListID = @PasswordListID) AND (PasswordListsACL.MobileAccess = 1) "
               sSQL += "GROUP BY PasswordLists.PasswordListID, PasswordListsACL.Permissions, PasswordListsACL.SecurityGroupID"
               Dim sqlComm1 As New SqlCommand(sSQL, sqlConn)
               ' Session("UserID") is passed as an Object, so AddWithValue infers the SQL type
               ' from whatever the session holds.
               sqlComm1.Parameters.AddWithValue("@UserID", Session("UserID"))
               sqlComm1.Parameters.AddWithValue("@PasswordListID", PasswordListID)
               Dim sqlReader1 As SqlDataReader = sqlComm1.ExecuteReader()
               Dim currentPermission As Boolean
               If sqlReader1.HasRows Then
                    While sqlReader1.Read()
                         ' A NULL column read through the reader is DBNull, and DBNull.ToString
                         ' gives an empty string, so this test picks out rows from the first
                         ' branch of the union.
                         If sqlReader1("SecurityGroupID").ToString() = "" Then ' Only want the ACL permissions from the Password List
                              ' No need to reconcille the different permission levels here, as there should be only one row returned from the SQL quert above
                              ' but we may as well handle this situation anyway
                              currentPermission = Common.AccessPermissionGreater(sqlReader1("Permissions"), AccessLevel)
                              ' Example: with AccessLevel at "G" and rows carrying values A then
                              ' B, AccessLevel becomes A if AccessPermissionGreater(A, "G") is
                              ' True, then B if AccessPermissionGreater(B, A) is True; with no
                              ' rows at all it stays "G".
                              If currentPermission Then AccessLevel = sqlReader1("Permissions")
                         Else
                              ' Otherwise we want the least permissions the user may have been given from either the SecurityGroup ACL or PasswordList ACL permissions
                              currentPermission = Common.AccessPermissionGreater(sqlReader1("Permissions"), AccessLevel)
                              ' Both branches run the same comparison, so direct and group-granted
                              ' list ACL rows count alike when settling AccessLevel.
                              If currentPermission Then AccessLevel = sqlReader1("Permissions")
                         End If
                    End While
               End If
               ' Closes this reader so the connection can run the next command.
               sqlReader1.Dispose()


               ' Query to add a recrod(s) from the Passwords table which the user has direct access to
               '-------------------------------------------------------------------------------------------------------
               dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
               ' PasswordID is typed Integer so the merge loops compare it with reader values as
               ' numbers.
               dt.Columns.Add("PasswordID").DataType = GetType(Integer)
               dt.Columns.Add("Title")
               dt.Columns.Add("Description")
               ' Filled from AccessLevel for rows found through list ACLs and from PasswordsACL
               ' for per-password rows, then replaced by the merge loops whenever
               ' AccessPermissionGreater returns True.
               dt.Columns.Add("Permissions")
               dt.Columns.Add("ImageFileName")
               ' Rows.Add below passes values by position, so the order of these columns must
               ' match the argument order of every Add call.
               dt.Columns.Add("PasswordList")
               '-------------------------------------------------------------------------------------------------------

               sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList "
               ' Second pass: passwords on the list reached through a list ACL row naming the user
               ' directly, with mobile access set, excluding deleted records and ACL rows whose
               ' Permissions is "G".
               sSQL += "FROM [PasswordListsACL] "
               sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
               sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
               ' The WHERE conditions on Passwords columns drop rows that exist only in
               ' AccountTypes, so this join keeps each password, and one with no account type gets
               ' a NULL ImageFileName, read back as an empty string.
               sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
               ' ADDomains and Hosts are joined so the search clauses can match their names; none
               ' of their columns is selected in this pass.
               sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
               sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
               sSQL += "WHERE (PasswordListsACL.UserID = @UserID) AND (Passwords.PasswordListID = @PasswordListID) AND (PasswordListsACL.Permissions <> 'G') AND (Passwords.Deleted = 0) AND (PasswordListsACL.MobileAccess = 1) "

               ' The same search clause is appended in all four passes, so each pass returns only
               ' records that match.
               If filter.logic IsNot Nothing Then
                    If SearchingPasswordNotes = True Then
                         ' Quoted search: each field is compared whole with =, so a Title of prod
                         ' db matches the search "prod db" but a Title of prod db server does not.
                         sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                    Else
                         ' BuildSearchPhrase writes only placeholder names such as @SearchValue0
                         ' and @SearchValue1 into the SQL; the words themselves are bound as
                         ' parameters below.
                         sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                    End If
               End If

               ' Grouping by every selected column collapses the duplicate rows produced when
               ' several ACL rows join to the same password.
               sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList "

               ' Parameters are added after the SQL text is final, and their names must match the
               ' placeholders that text contains.
               Dim sqlComm As New SqlCommand(sSQL, sqlConn)

               sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))
               sqlComm.Parameters.AddWithValue("@PasswordListID", PasswordListID)

               If filter.logic IsNot Nothing Then
                    If SearchingPasswordNotes = True Then
                         sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                    Else
                         ' This split must match BuildSearchPhrase's split exactly, same separator
                         ' and empty entries removed, so parameter i lines up with placeholder i.
                         ' Example: web  admin with two spaces gives the words web and admin,
                         ' bound as %web% and %admin%.
                         Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                         For i = 0 To SearchArray.Length - 1
                              Dim SearchValueIndex = ""
                              SearchValueIndex = "@SearchValue" & i.ToString
                              ' The % on each side lets LIKE find the word anywhere in the joined
                              ' fields; a word that itself contains % or _ acts as a LIKE
                              ' wildcard.
                              sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                         Next
                    End If
               End If

               Dim sqlReader As SqlDataReader = sqlComm.ExecuteReader()
               If sqlReader.HasRows Then
                    While sqlReader.Read()

                         ' Each row from this pass takes the list-wide AccessLevel from the first
                         ' pass, not a value of its own.
                         dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, AccessLevel, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString)

                    End While
               End If

               ' Closes the second-pass reader before the fallback or the per-password pass reuses
               ' the connection.
               sqlReader.Dispose()

               ' Added some code here to check for any rows in the datatable, and if there are none, then search the table again for records with NULL in the TreePath field, and move all the records to the root.
               ' Can happen when a user selects a password list, then moves that list to a new tree location, and the current users access is popped to the top of the tree.
               ' Introduced in version 7.4
               '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
               If dt.Rows.Count = 0 Then

                    ' Fallback pass, run only when the direct pass found nothing: same columns and
                    ' filters, but the list ACL row must belong to a security group the user is a
                    ' member of.
                    sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList "
                    sSQL += "FROM [PasswordListsACL] "
                    sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                    ' Joined before PasswordLists; the WHERE on SecurityGroupsMembership.UserID
                    ' again turns this left join into a membership requirement.
                    sSQL += "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                    sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                    sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
                    sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                    sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                    sSQL += "WHERE (SecurityGroupsMembership.UserID = @UserID) AND (Passwords.PasswordListID = @PasswordListID) AND (PasswordListsACL.Permissions <> 'G') AND (Passwords.Deleted = 0) AND (PasswordListsACL.MobileAccess = 1) "

                    If filter.logic IsNot Nothing Then
                         If SearchingPasswordNotes = True Then
                              sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                              sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                              sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                              sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                         Else
                              sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                         End If
                    End If


                    sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList "

                    ' A new SqlCommand is built because both the SQL text and the parameter set
                    ' differ from the previous command.
                    sqlComm = New SqlCommand(sSQL, sqlConn)

                    sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))
                    sqlComm.Parameters.AddWithValue("@PasswordListID", PasswordListID)

                    If filter.logic IsNot Nothing Then
                         If SearchingPasswordNotes = True Then
                              sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                         Else
                              Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                              For i = 0 To SearchArray.Length - 1
                                   Dim SearchValueIndex = ""
                                   SearchValueIndex = "@SearchValue" & i.ToString
                                   sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                              Next
                         End If
                    End If

                    sqlReader = sqlComm.ExecuteReader()
                    If sqlReader.HasRows Then
                         While sqlReader.Read()
                              ' As in the direct pass, rows take AccessLevel; this pass only runs
                              ' on an empty table, so nothing needs merging.
                              dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, AccessLevel, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString)
                         End While
                    End If
                    sqlReader.Dispose()
               End If
               ' -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

               ' Query to add a recrod(s) from the Passwords table which the user does not have direct access to, but their access was granted in the Password ACL
               ' -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
               sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList "
               ' Third pass: passwords the user holds a per-password ACL entry for, provided the
               ' user also has a mobile-enabled list ACL row of their own on the same list.
               sSQL += "FROM [PasswordsACL] "
               sSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
               sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
               ' Joining the list ACL and filtering it to the user's own row is what confines
               ' per-password grants to lists the user reaches directly; a password on a list
               ' reached only through a group is not returned by this pass.
               sSQL += "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
               sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
               sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
               sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
               sSQL += "WHERE (PasswordsACL.UserID = @UserID) AND (Passwords.PasswordListID = @PasswordListID) AND (Passwords.Deleted = 0) AND (PasswordListsACL.UserID = @UserID) AND (PasswordListsACL.MobileAccess = 1) "

               If filter.logic IsNot Nothing Then
                    If SearchingPasswordNotes = True Then
                         sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                    Else
                         sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                    End If
               End If

               ' PasswordsACL.Permissions is part of the grouping, so a password with two distinct
               ' per-password values returns two rows, and both go through the merge below.
               sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList "

               sqlComm = New SqlCommand(sSQL, sqlConn)

               sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))
               sqlComm.Parameters.AddWithValue("@PasswordListID", PasswordListID)

               If filter.logic IsNot Nothing Then
                    If SearchingPasswordNotes = True Then
                         sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                    Else
                         Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                         For i = 0 To SearchArray.Length - 1
                              Dim SearchValueIndex = ""
                              SearchValueIndex = "@SearchValue" & i.ToString
                              sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                         Next
                    End If
               End If


               ' Reuses the reader variable; the previous reader was disposed first.
               sqlReader = sqlComm.ExecuteReader()

               If sqlReader.HasRows Then
                    While sqlReader.Read()
                         ' When the end user has been granted access to a password record directly (ACL through Password Permissions screen), then they could be also be a member of a Security Group where they have been given less
                         ' permissions to the same password, so we need to make sure that we conform to the least permissions again.
                         For Each rowPermissions As DataRow In dt.Rows
                              ' Rows are matched by PasswordID; the reader gives an Object and the
                              ' table an Integer, and VB's late-bound = compares them as numbers.
                              If rowPermissions("PasswordID") = sqlReader("PasswordID") Then
                                   ' The stored permission is replaced only on a True result.
                                   ' Example: the list pass stored A and this row carries B; the
                                   ' table row becomes B only if AccessPermissionGreater(B, A)
                                   ' returns True.
                                   If Common.AccessPermissionGreater(sqlReader("Permissions"), rowPermissions("Permissions")) = True Then rowPermissions("Permissions") = sqlReader("Permissions")
                                   ' Every table row is checked, not just the first match, and
                                   ' Found stays True for the rest of the loop.
                                   Found = True
                              End If
                         Next
                         ' A password not yet in the table is added with its own PasswordsACL
                         ' permission instead of AccessLevel.
                         If Not Found Then
                              dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, sqlReader("Permissions").ToString, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString)
                         End If
                         ' The For Each over Rows has finished before any Add, so the loop never
                         ' alters the collection it walks; AcceptChanges then commits the edits
                         ' and additions.
                         dt.AcceptChanges()
                         ' Reset for the next reader row; left True, a later password missing from
                         ' the table would not be added.
                         Found = False
                    End While
               End If
               sqlReader.Dispose()
               ' ------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------


               ' Query to add a recrod(s) from the Passwords table which the user does not have direct access to, but their access was granted in the Security Group ACL
               ' -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
               sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, PasswordsACL.SecurityGroupID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList "
               ' Fourth pass: per-password ACL entries granted to security groups the user belongs
               ' to. There is no list ACL join, so each row is admitted or rejected by
               ' QuerySecurityGroupGuestMobileAccess below.
               sSQL += "FROM [PasswordsACL] "
               sSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
               ' Because the WHERE requires a SecurityGroupsMembership.UserID, every returned row
               ' carries a non-NULL PasswordsACL.SecurityGroupID, so the CInt below never sees
               ' DBNull.
               sSQL += "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
               sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
               sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
               sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
               sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
               ' This WHERE has no MobileAccess condition; the mobile check is made in code, one
               ' row at a time.
               sSQL += "WHERE (SecurityGroupsMembership.UserID = @UserID) AND (Passwords.PasswordListID = @PasswordListID) AND (Passwords.Deleted = 0) "

               If filter.logic IsNot Nothing Then
                    If SearchingPasswordNotes = True Then
                         sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                    Else
                         sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                    End If
               End If

               ' SecurityGroupID is grouped on as well, so the same password granted through two
               ' groups returns one row per group, each checked and merged.
               sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, PasswordsACL.SecurityGroupID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList "

               sqlComm = New SqlCommand(sSQL, sqlConn)

               sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))
               sqlComm.Parameters.AddWithValue("@PasswordListID", PasswordListID)

               If filter.logic IsNot Nothing Then
                    If SearchingPasswordNotes = True Then
                         sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                    Else
                         Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                         For i = 0 To SearchArray.Length - 1
                              Dim SearchValueIndex = ""
                              SearchValueIndex = "@SearchValue" & i.ToString
                              sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                         Next
                    End If
               End If

               sqlReader = sqlComm.ExecuteReader()

               If sqlReader.HasRows Then
                    While sqlReader.Read()
                         ' A row counts only when Common.QuerySecurityGroupGuestMobileAccess
                         ' returns True for the password's list and the granting group; a rejected
                         ' row neither adds a password nor changes a permission.
                         If Common.QuerySecurityGroupGuestMobileAccess(CInt(sqlReader("PasswordListID")), CInt(sqlReader("SecurityGroupID"))) = True Then
                              For Each row As DataRow In dt.Rows
                                   If row("PasswordID") = sqlReader("PasswordID") Then
                                        ' Check it there are less permissions on the Security Group ACL to this record, and adjust the permission if so
                                        If Common.AccessPermissionGreater(sqlReader("Permissions"), row("Permissions")) = True Then row("Permissions") = sqlReader("Permissions")
                                        ' A match records that the password is already listed, so
                                        ' the row below is not added a second time.
                                        Found = True
                                   End If
                              Next
                              If Not Found Then
                                   ' New passwords from this pass take the group's PasswordsACL
                                   ' permission.
                                   dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, sqlReader("Permissions").ToString, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString)
                              End If
                              dt.AcceptChanges()
                              ' Reset only inside the admitted branch; a rejected row never sets
                              ' it, so it is already False there.
                              Found = False
                         End If
                    End While
               End If
               sqlReader.Dispose()
               ' ---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------


          End Using

          ' Runs after the connection is closed; the table is only read from here on.
          dt.AcceptChanges()

          '----------------------------------------------------------------------------------------------------------------
          ' Used to pass back on to the calling screen above
          TotalRecords = 0

          ' Results are built in table order and capped before sorting, so the cap keeps rows in
          ' the order the passes added them: list-ACL rows first, then new per-password rows, then
          ' new group rows.
          Dim PasswordSearchList As New List(Of PasswordSearch)
          For Each row As System.Data.DataRow In dt.Rows
               '----------------------------------------------------------------------------------------------------------------
               ' Only display records up to the System setting of records to be returned

               If TotalRecords < Session("MobileMaxRecords") Then
                    ' Example: with Session("MobileMaxRecords") at 50 and 120 rows in the table,
                    ' the first 50 become results while TotalRecords still counts to 120. The
                    ' session value is compared late-bound, so it must convert to a number.
                    Dim PasswordSearch As New PasswordSearch()
                    PasswordSearch.PasswordListID = row("PasswordListID")
                    PasswordSearch.PasswordID = row("PasswordID")
                    PasswordSearch.Title = row("Title").ToString
                    PasswordSearch.Description = row("Description").ToString
                    PasswordSearch.ImageFileName = row("ImageFileName").ToString
                    PasswordSearch.PasswordList = row("PasswordList").ToString
                    ' This action stays within one list, so no tree path is shown; SearchPasswords
                    ' is the one that fills this field.
                    PasswordSearch.CombinedTreePath = ""

                    PasswordSearchList.Add(PasswordSearch)
               End If
               ' Counted for every row, including those past the cap.
               TotalRecords = TotalRecords + 1
               '----------------------------------------------------------------------------------------------------------------
          Next
          '----------------------------------------------------------------------------------------------------------------

          dt.Dispose()
          ' The result objects already hold copied integers and strings, so releasing the table
          ' does not affect them; the sort by Title then runs when Json serialises the sequence,
          ' and OrderBy keeps equal titles in their existing order.
          dt = Nothing

          '--------------------------------------------------------------------------------
          Dim sortedList = PasswordSearchList.OrderBy(Function(s) s.Title)
          '--------------------------------------------------------------------------------

          Return Json(sortedList, JsonRequestBehavior.AllowGet)
     End Function

     '
     ' POST: /Passwords/SearchPasswords
     <Authorize()>
     <ActionName("SearchPasswords")>
     Public Function SearchPasswords(ByVal filter As FilterContainer) As ActionResult
          ' Searches every list the user reaches on mobile, not just the list in session, and
          ' returns matches sorted by list path and then title. With no filter it skips the
          ' database and returns an empty JSON array.
          Session("MobileTheme") = SystemSettings.MobileTheme
          GetSkin()


          Dim sSQL As String = ""
          ' Here the first pass has no list filter, so this single value is folded from the user's
          ' mobile-enabled list ACL rows on all lists and then given to every row the list-ACL
          ' passes add.
          Dim AccessLevel As String = "G"
          ' Merge flag, set and reset exactly as in QueryPasswords.
          Dim Found As Boolean = False

          '---------------------------------------------------------------------------------------
          Dim PasswordSearchList As New List(Of PasswordSearch)
          '---------------------------------------------------------------------------------------

          ' The logic here is to obtain all password records that the current user has access to, but we need to obtain the permissions from all the places they may exist, Password ACL, SecurityGroup ACL or in the PasswordList ACL.

          If filter.logic IsNot Nothing Then
               ' Declared inside the If because the rest of the search runs only when a filter was
               ' sent.
               Dim SearchingPasswordNotes As Boolean = False
               Dim SearchValue As String = ""

               ' Same handling of quotes as QueryPasswords: a value in double quotes becomes an
               ' exact-match search on single fields.
               SearchValue = filter.filters(0).value.ToString
               If Left(SearchValue, 1) = """" And Right(SearchValue, 1) = """" Then
                    SearchingPasswordNotes = True
                    SearchValue = SearchValue.TrimStart("""")
                    SearchValue = SearchValue.TrimEnd("""")
               End If

               '--------------------------------------------
               Dim dt As New DataTable
               '--------------------------------------------

               '----------------------------------------------------------------------------------------
               ' Used to pass back on to the calling screen above
               Dim TotalRecords As Integer
               '----------------------------------------------------------------------------------------

               Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    ' One connection again serves every pass, with each reader disposed before the
                    ' next command.
                    sqlConn.Open()

                    ' First pass over all of the user's list ACL rows, direct and through groups,
                    ' with the same union layout as QueryPasswords but no list id condition.
                    sSQL = "SELECT PasswordLists.PasswordListID, PasswordListsACL.Permissions, NULL AS SecurityGroupID "
                    sSQL += "FROM [PasswordListsACL] "
                    sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                    sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                    sSQL += "WHERE (PasswordListsACL.UserID = @UserID) AND (PasswordListsACL.MobileAccess = 1) "
                    sSQL += "GROUP BY PasswordLists.PasswordListID, PasswordListsACL.Permissions "
                    sSQL += "UNION ALL "
                    sSQL += "SELECT PasswordLists.PasswordListID, PasswordListsACL.Permissions, PasswordListsACL.SecurityGroupID "
                    sSQL += "FROM [PasswordListsACL] "
                    sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                    sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                    sSQL += "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                    sSQL += "WHERE (SecurityGroupsMembership.UserID = @UserID) AND (PasswordListsACL.MobileAccess = 1) "
                    sSQL += "GROUP BY PasswordLists.PasswordListID, PasswordListsACL.Permissions, PasswordListsACL.SecurityGroupID"
                    Dim sqlComm1 As New SqlCommand(sSQL, sqlConn)
                    ' Only @UserID is bound here; none of this action's SQL uses @PasswordListID.
                    sqlComm1.Parameters.AddWithValue("@UserID", Session("UserID"))
                    Dim sqlReader1 As SqlDataReader = sqlComm1.ExecuteReader()
                    Dim currentPermission As Boolean
                    If sqlReader1.HasRows Then
                         While sqlReader1.Read()
                              If sqlReader1("SecurityGroupID").ToString() = "" Then ' Only want the ACL permissions from the Password List
                                   ' No need to reconcille the different permission levels here, as there should be only one row returned from the SQL quert above
                                   ' but we may as well handle this situation anyway
                                   currentPermission = Common.AccessPermissionGreater(sqlReader1("Permissions"), AccessLevel)
                                   ' AccessLevel changes only on a True result from
                                   ' AccessPermissionGreater, as in QueryPasswords.
                                   If currentPermission Then AccessLevel = sqlReader1("Permissions")
                              Else
                                   ' Otherwise we want the least permissions the user may have been given from either the SecurityGroup ACL or PasswordList ACL permissions
                                   currentPermission = Common.AccessPermissionGreater(sqlReader1("Permissions"), AccessLevel)
                                   If currentPermission Then AccessLevel = sqlReader1("Permissions")
                              End If
                         End While
                    End If
                    ' Disposed before the next command runs on the same connection.
                    sqlReader1.Dispose()

                    ' Query to add a record(s) from the Passwords table which the user has direct access to
                    '----------------------------------------------------------------------------------------------------------------------------------------------------------
                    dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
                    dt.Columns.Add("PasswordID").DataType = GetType(Integer)
                    dt.Columns.Add("Title")
                    dt.Columns.Add("Description")
                    dt.Columns.Add("Permissions")
                    dt.Columns.Add("ImageFileName")
                    dt.Columns.Add("PasswordList")
                    ' An extra column holds each password's list path; the final sort orders by it
                    ' before Title.
                    dt.Columns.Add("CombinedTreePath")

                    ' Second pass across all lists: passwords reached through a list ACL row
                    ' naming the user, with each list's TreePath selected so a display path can be
                    ' built per row.
                    sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList, CAST(CASE WHEN LEN(PasswordLists.TreePath) = 1 THEN '\' + PasswordLists.PasswordList ELSE PasswordLists.TreePath  END AS VARCHAR(MAX)) as CombinedTreePath, PasswordLists.TreePath "
                    sSQL += "FROM [PasswordListsACL] "
                    sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                    sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                    sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
                    sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                    sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                    sSQL += "WHERE (PasswordListsACL.UserID = @UserID) AND (PasswordListsACL.Permissions <> 'G') AND (Passwords.Deleted = 0) AND (PasswordListsACL.MobileAccess = 1) "
                    ' A quoted search here also compares PasswordLists.TreePath, which the
                    ' single-list QueryPasswords does not.
                    If SearchingPasswordNotes Then
                         sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (PasswordLists.TreePath = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                    Else
                         sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                    End If
                    ' TreePath is selected, so it also has to be in the grouping.
                    sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList, PasswordLists.TreePath "

                    Dim sqlComm As New SqlCommand(sSQL, sqlConn)

                    sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))
                    If SearchingPasswordNotes Then
                         sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                    Else
                         ' Same split as BuildSearchPhrase, so parameter i matches placeholder
                         ' @SearchValue i.
                         Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                         For i = 0 To SearchArray.Length - 1
                              Dim SearchValueIndex = ""
                              SearchValueIndex = "@SearchValue" & i.ToString
                              sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                         Next
                    End If

                    Dim sqlReader As SqlDataReader = sqlComm.ExecuteReader()
                    If sqlReader.HasRows Then
                         While sqlReader.Read()
                              Dim CombinedTreePath As String = ""
                              ' Example: TreePath \ with list Servers gives \Servers, while
                              ' TreePath \IT\Infra with list Servers gives \IT\Infra\Servers; the
                              ' root case skips the extra separator so the path never begins with
                              ' two backslashes.
                              If sqlReader("TreePath").ToString = "\" Then
                                   CombinedTreePath = sqlReader("TreePath").ToString & sqlReader("PasswordList").ToString
                              Else
                                   CombinedTreePath = sqlReader("TreePath").ToString & "\" & sqlReader("PasswordList").ToString
                              End If
                              ' Rows from this pass take AccessLevel, here a value folded across
                              ' all lists.
                              dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, AccessLevel, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString, CombinedTreePath)
                         End While
                    End If
                    sqlReader.Dispose()

                    ' Added some code here to check for any rows in the datatable, and if there are none, then search the table again for records with NULL in the TreePath field, and move all the records to the root.
                    ' Can happen when a user selects a password list, then moves that list to a new tree location, and the current users access is popped to the top of the tree.
                    ' Introduced in version 7.4
                    '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    If dt.Rows.Count = 0 Then

                         ' Fallback across all lists, run only when the direct pass found nothing:
                         ' the list ACL row must belong to one of the user's groups.
                         sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList, CAST(CASE WHEN LEN(PasswordLists.TreePath) = 1 THEN '\' + PasswordLists.PasswordList ELSE PasswordLists.TreePath  END AS VARCHAR(MAX)) as CombinedTreePath, PasswordLists.TreePath "
                         sSQL += "FROM [PasswordListsACL] "
                         sSQL += "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                         sSQL += "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                         sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                         sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
                         sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                         sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                         ' The membership condition in this WHERE makes the left join behave as a
                         ' requirement that the user be in the group.
                         sSQL += "WHERE (SecurityGroupsMembership.UserID = @UserID) AND (PasswordListsACL.Permissions <> 'G') AND (Passwords.Deleted = 0) AND (PasswordListsACL.MobileAccess = 1) "
                         If SearchingPasswordNotes Then
                              sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                              sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                              sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                              sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (PasswordLists.TreePath = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                         Else
                              sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                         End If
                         sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, AccountTypes.ImageFileName, PasswordLists.PasswordList, PasswordLists.TreePath "

                         sqlComm = New SqlCommand(sSQL, sqlConn)

                         sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))
                         If SearchingPasswordNotes Then
                              sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                         Else
                              Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                              For i = 0 To SearchArray.Length - 1
                                   Dim SearchValueIndex = ""
                                   SearchValueIndex = "@SearchValue" & i.ToString
                                   sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                              Next
                         End If

                         ' The earlier reader was disposed, so the connection is free for this
                         ' one.
                         sqlReader = sqlComm.ExecuteReader()
                         If sqlReader.HasRows Then
                              While sqlReader.Read()
                                   Dim CombinedTreePath As String = ""
                                   ' Builds the display path the same way as the direct pass.
                                   If sqlReader("TreePath").ToString = "\" Then
                                        CombinedTreePath = sqlReader("TreePath").ToString & sqlReader("PasswordList").ToString
                                   Else
                                        CombinedTreePath = sqlReader("TreePath").ToString & "\" & sqlReader("PasswordList").ToString
                                   End If
                                   dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, AccessLevel, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString, CombinedTreePath)
                              End While
                         End If
                         sqlReader.Dispose()
                    End If
                    ' -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------


                    ' Query to add a recrod(s) from the Passwords table which the user does not have direct access to, but their access was granted in the Password ACL
                    '----------------------------------------------------------------------------------------------------------------------------------------------------------

                    sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList, CAST(CASE WHEN LEN(PasswordLists.TreePath) = 1 THEN '\' + PasswordLists.PasswordList ELSE PasswordLists.TreePath  END AS VARCHAR(MAX)) as CombinedTreePath, PasswordLists.TreePath "
                    ' Third pass across all lists: per-password grants to the user, limited to
                    ' lists where the user also holds a mobile-enabled list ACL row of their own.
                    sSQL += "FROM [PasswordsACL] "
                    sSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                    sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                    sSQL += "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                    sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
                    sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                    sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                    ' No list id condition, so matches may come from any list meeting the ACL
                    ' conditions.
                    sSQL += "WHERE (PasswordsACL.UserID = @UserID) AND (Passwords.Deleted = 0) AND (PasswordListsACL.UserID = @UserID) AND (PasswordListsACL.MobileAccess = 1) "
                    If SearchingPasswordNotes Then
                         sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (PasswordLists.TreePath = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                    Else
                         sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                    End If
                    ' Per-password Permissions is part of the grouping, so differing values for
                    ' one password arrive as separate rows and are all merged.
                    sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList, PasswordLists.TreePath "

                    sqlComm = New SqlCommand(sSQL, sqlConn)

                    sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))
                    If SearchingPasswordNotes Then
                         sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                    Else
                         Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                         For i = 0 To SearchArray.Length - 1
                              Dim SearchValueIndex = ""
                              SearchValueIndex = "@SearchValue" & i.ToString
                              sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                         Next
                    End If


                    ' Reader for the per-password pass.
                    sqlReader = sqlComm.ExecuteReader()

                    If sqlReader.HasRows Then
                         While sqlReader.Read()

                              ' When the end user has been granted access to a password record directly (ACL through Password Permissions screen), then they could be also be a member of a Security Group where they have been given less
                              ' permissions to the same password, so we need to make sure that we conform to the least permissions again.
                              For Each rowPermissions As DataRow In dt.Rows
                                   ' Matching by PasswordID across the whole table, which here can
                                   ' hold passwords from many lists.
                                   If rowPermissions("PasswordID") = sqlReader("PasswordID") Then
                                        ' The stored permission is replaced only when
                                        ' AccessPermissionGreater(reader value, stored value)
                                        ' returns True.
                                        If Common.AccessPermissionGreater(sqlReader("Permissions"), rowPermissions("Permissions")) = True Then rowPermissions("Permissions") = sqlReader("Permissions")
                                        Found = True
                                   End If
                              Next
                              If Not Found Then
                                   ' The path is built only for a password not yet listed; one
                                   ' already in the table keeps the path it was given when first
                                   ' added.
                                   Dim CombinedTreePath As String = ""
                                   If sqlReader("TreePath").ToString = "\" Then
                                        CombinedTreePath = sqlReader("TreePath").ToString & sqlReader("PasswordList").ToString
                                   Else
                                        CombinedTreePath = sqlReader("TreePath").ToString & "\" & sqlReader("PasswordList").ToString
                                   End If
                                   ' Added with its per-password permission rather than
                                   ' AccessLevel.
                                   dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, sqlReader("Permissions").ToString, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString, CombinedTreePath)
                              End If
                              ' Commits the edits and additions made for this reader row.
                              dt.AcceptChanges()
                              ' Reset so the next reader row starts unmatched.
                              Found = False
                         End While
                    End If
                    sqlReader.Dispose()
                    ' ------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------


                    ' Query to add a recrod(s) from the Passwords table which the user does not have direct access to, but their access was granted in the Security Group ACL
                    ' -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    sSQL = "SELECT Passwords.PasswordListID, Passwords.PasswordID, PasswordsACL.SecurityGroupID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList, CAST(CASE WHEN LEN(PasswordLists.TreePath) = 1 THEN '\' + PasswordLists.PasswordList ELSE PasswordLists.TreePath  END AS VARCHAR(MAX)) as CombinedTreePath, PasswordLists.TreePath "
                    ' Fourth pass across all lists: per-password grants to the user's security
                    ' groups, admitted row by row in code.
                    sSQL += "FROM [PasswordsACL] "
                    sSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                    sSQL += "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                    sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                    sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
                    sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                    sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                    ' There is neither a list condition nor a MobileAccess condition;
                    ' QuerySecurityGroupGuestMobileAccess decides each row below.
                    sSQL += "WHERE (SecurityGroupsMembership.UserID = @UserID) AND (Passwords.Deleted = 0) "

                    If SearchingPasswordNotes Then
                         sSQL += "AND ((Passwords.Title = @SearchValue) OR (Passwords.UserName = @SearchValue) OR (Passwords.Description = @SearchValue) OR (Passwords.GenericField1 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField2 = @SearchValue) OR (Passwords.GenericField3 = @SearchValue) OR (Passwords.GenericField4 = @SearchValue) OR (Passwords.GenericField5 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField6 = @SearchValue) OR (Passwords.GenericField7 = @SearchValue) OR (Passwords.GenericField8 = @SearchValue) OR (Passwords.GenericField9 = @SearchValue) "
                         sSQL += "OR (Passwords.GenericField10 = @SearchValue) OR (Passwords.Notes = @SearchValue) OR (Passwords.URL = @SearchValue) OR (PasswordLists.TreePath = @SearchValue) OR (ADDomains.ADDomainNetBIOS = @SearchValue) OR (Hosts.HostName = @SearchValue)) "
                    Else
                         sSQL += "AND (" & BuildSearchPhrase(SearchValue) & ") "
                    End If

                    ' Grouping on SecurityGroupID gives one row per granting group, each checked
                    ' separately.
                    sSQL += "GROUP BY Passwords.PasswordListID, Passwords.PasswordID, PasswordsACL.SecurityGroupID, Passwords.Title, Passwords.Description, PasswordsACL.Permissions, AccountTypes.ImageFileName, PasswordLists.PasswordList, PasswordLists.TreePath "

                    sqlComm = New SqlCommand(sSQL, sqlConn)

                    sqlComm.Parameters.AddWithValue("@UserID", Session("UserID"))

                    If SearchingPasswordNotes Then
                         sqlComm.Parameters.AddWithValue("@SearchValue", SearchValue)
                    Else
                         Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                         For i = 0 To SearchArray.Length - 1
                              Dim SearchValueIndex = ""
                              SearchValueIndex = "@SearchValue" & i.ToString
                              sqlComm.Parameters.AddWithValue(SearchValueIndex, "%" + SearchArray(i).ToString + "%")
                         Next
                    End If

                    ' The membership condition guarantees a non-NULL SecurityGroupID in each row,
                    ' so the CInt conversion below does not meet DBNull.
                    sqlReader = sqlComm.ExecuteReader()

                    If sqlReader.HasRows Then
                         While sqlReader.Read()

                              ' Need to check that record is actually on a password list we were allowed direct access to in the permissions ACL
                              If Common.QuerySecurityGroupGuestMobileAccess(CInt(sqlReader("PasswordListID")), CInt(sqlReader("SecurityGroupID"))) = True Then
                                   ' Same merge as the per-password pass: a matching row takes the
                                   ' reader's permission on a True AccessPermissionGreater result,
                                   ' otherwise the password is added below.
                                   For Each row As DataRow In dt.Rows
                                        If row("PasswordID") = sqlReader("PasswordID") Then
                                             ' Check it there are less permissions on the Security Group ACL to this record, and adjust the permission if so
                                             If Common.AccessPermissionGreater(sqlReader("Permissions"), row("Permissions")) = True Then row("Permissions") = sqlReader("Permissions")
                                             Found = True
                                        End If
                                   Next
                                   If Not Found Then
                                        Dim CombinedTreePath As String = ""
                                        ' Same path rule as the other passes: no extra separator
                                        ' after a root TreePath.
                                        If sqlReader("TreePath").ToString = "\" Then
                                             CombinedTreePath = sqlReader("TreePath").ToString & sqlReader("PasswordList").ToString
                                        Else
                                             CombinedTreePath = sqlReader("TreePath").ToString & "\" & sqlReader("PasswordList").ToString
                                        End If
                                        ' A new password from this pass takes the group's
                                        ' PasswordsACL permission.
                                        dt.Rows.Add(sqlReader("PasswordListID"), sqlReader("PasswordID"), sqlReader("Title").ToString, sqlReader("Description").ToString, sqlReader("Permissions").ToString, sqlReader("ImageFileName").ToString, sqlReader("PasswordList").ToString, CombinedTreePath)
                                   End If
                                   dt.AcceptChanges()
                                   ' Reset inside the admitted branch; rejected rows never set the
                                   ' flag.
                                   Found = False
                              End If
                         End While
                    End If
                    sqlReader.Dispose()
                    ' ---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

               End Using

               ' The connection is closed; from here the table is only read.
               dt.AcceptChanges()

               '----------------------------------------------------------------------------------------------------------------
               ' Used to pass back on to the calling screen above
               TotalRecords = 0

               ' The cap applies in table order before sorting, as in QueryPasswords: rows past
               ' Session("MobileMaxRecords") are counted but not returned.
               For Each row As System.Data.DataRow In dt.Rows
                    '----------------------------------------------------------------------------------------------------------------
                    ' Only display records up to the System setting of records to be returned

                    If TotalRecords < Session("MobileMaxRecords") Then
                         Dim PasswordSearch As New PasswordSearch()
                         PasswordSearch.PasswordListID = row("PasswordListID")
                         PasswordSearch.PasswordID = row("PasswordID")
                         PasswordSearch.Title = row("Title").ToString
                         PasswordSearch.Description = row("Description").ToString
                         PasswordSearch.ImageFileName = row("ImageFileName").ToString
                         PasswordSearch.PasswordList = row("PasswordList").ToString
                         ' Carries the path built during the passes, which the final sort uses
                         ' first.
                         PasswordSearch.CombinedTreePath = row("CombinedTreePath").ToString

                         PasswordSearchList.Add(PasswordSearch)
                    End If
                    TotalRecords = TotalRecords + 1
                    '----------------------------------------------------------------------------------------------------------------
               Next

               dt.Dispose()
               ' PasswordSearchList now holds the capped results. The sort that follows orders
               ' them by CombinedTreePath and then Title, using the default culture-aware string
               ' comparer. With no filter the list is still empty and serialises as an empty
               ' array.
               dt = Nothing

          End If

          '--------------------------------------------------------------------------------
          Dim sortedList = PasswordSearchList.OrderBy(Function(s) s.CombinedTreePath).ThenBy(Function(s) s.Title)
          '--------------------------------------------------------------------------------

          Return Json(sortedList, JsonRequestBehavior.AllowGet)
     End Function

     '
     ' POST: /Passwords/QueryPassword
     <Authorize()>
     <ActionName("QueryPassword")>
     Public Function QueryPassword() As ActionResult
          ' Loads the single password whose ids ViewPassword saved in session, shapes it for
          ' display using the list's column settings, decrypts its password value and audits the
          ' opening. The result is a JSON array holding the record, or an empty array when the
          ' list permission check fails.
          Session("MobileTheme") = SystemSettings.MobileTheme
          GetSkin()

          ' The session values are converted to Integer; ViewPassword must have stored them first,
          ' because a missing key converts from Nothing to 0.
          Dim PasswordListID As Integer = Session("PasswordListID")
          Dim PasswordID As Integer = Session("PasswordID")

          ' Permission is checked again here so that no record data is returned for a list the
          ' user cannot open; failure gives an empty array, not an error view.
          If Common.QueryIfUserHasPermissions(PasswordListID) <> True Then
               Return Json(New List(Of Password), JsonRequestBehavior.AllowGet)
          End If

          Dim PasswordList As String = ""
          Dim sSQL As String = ""

          ' Get the System wide Culture Info settings for date and time
          Dim dtfi As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(SystemSettings.CultureInfo)
          ' The culture from SystemSettings.CultureInfo is the default, and a non-empty user
          ' culture in session replaces it. Session("UserCultureInfo") must be present because
          ' ToString is called on it directly, and both values must be culture names the
          ' CultureInfo constructor accepts.
          If Not Session("UserCultureInfo").ToString = "" Then
               dtfi = New System.Globalization.CultureInfo(Session("UserCultureInfo").ToString)
          End If

          ' Defaults used when the list has no settings row: seven empty parts for the fixed
          ' fields and eight for the generic fields, so indexes 2, 3 and 7 of a generic array
          ' exist even then.
          Dim UserName_Settings() As String = New String() {"", "", "", "", "", "", ""}
          Dim Description_Settings() As String = New String() {"", "", "", "", "", "", ""}
          Dim AccountType_Settings() As String = New String() {"", "", "", "", "", "", ""}
          Dim URL_Settings() As String = New String() {"", "", "", "", "", "", ""}
          Dim Password_Settings() As String = New String() {"", "", "", "", "", "", ""}
          Dim ExpiryDate_Settings() As String = New String() {"", "", "", "", "", "", ""}
          Dim Notes_Settings() As String = New String() {"", "", "", "", "", "", ""}
          Dim GenericField1_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField2_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField3_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField4_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField5_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField6_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField7_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField8_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField9_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
          Dim GenericField10_Settings() As String = New String() {"", "", "", "", "", "", "", ""}

          ' Logic to get all the Column Settings for the Password List, rather than pass them up from the View Password screen
          '-------------------------------------------------------------------------------------------------------------------
          Dim PasswordList_Record As New List(Of Password)
          Dim Password As New Password()

          ' The first connection reads the list's column settings. Each settings column is a
          ' semicolon-separated string: part 0 sets visibility, and for generic fields part 2 is
          ' the label, part 3 is tested for the date case and part 7 goes to
          ' ExtractGenericFieldValue.
          Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
               sqlConn.Open()

               sSQL = "SELECT * "
               sSQL += "FROM [PasswordListColumnSettings] "
               sSQL += "WHERE (PasswordListID = @PasswordListID)"

               Dim sqlComm As New SqlCommand(sSQL, sqlConn)
               sqlComm.Parameters.AddWithValue("@PasswordListID", PasswordListID)
               Dim sqlReader As SqlDataReader = sqlComm.ExecuteReader()
               If sqlReader.HasRows Then
                    While sqlReader.Read()
                         ' Each Split replaces a default array, so a stored generic-field string
                         ' needs at least eight parts for the index 7 read later, and each
                         ' fixed-field string at least one.
                         UserName_Settings = sqlReader("UserName_Settings").Split(New Char() {";"c})
                         Description_Settings = sqlReader("Description_Settings").Split(New Char() {";"c})
                         AccountType_Settings = sqlReader("AccountType_Settings").Split(New Char() {";"c})
                         URL_Settings = sqlReader("URL_Settings").Split(New Char() {";"c})
                         Password_Settings = sqlReader("Password_Settings").Split(New Char() {";"c})
                         ExpiryDate_Settings = sqlReader("ExpiryDate_Settings").Split(New Char() {";"c})
                         Notes_Settings = sqlReader("Notes_Settings").Split(New Char() {";"c})
                         GenericField1_Settings = sqlReader("GenericField1_Settings").Split(New Char() {";"c})
                         GenericField2_Settings = sqlReader("GenericField2_Settings").Split(New Char() {";"c})
                         GenericField3_Settings = sqlReader("GenericField3_Settings").Split(New Char() {";"c})
                         GenericField4_Settings = sqlReader("GenericField4_Settings").Split(New Char() {";"c})
                         GenericField5_Settings = sqlReader("GenericField5_Settings").Split(New Char() {";"c})
                         GenericField6_Settings = sqlReader("GenericField6_Settings").Split(New Char() {";"c})
                         GenericField7_Settings = sqlReader("GenericField7_Settings").Split(New Char() {";"c})
                         GenericField8_Settings = sqlReader("GenericField8_Settings").Split(New Char() {";"c})
                         GenericField9_Settings = sqlReader("GenericField9_Settings").Split(New Char() {";"c})
                         GenericField10_Settings = sqlReader("GenericField10_Settings").Split(New Char() {";"c})

                         ' Only the exact text True in part 0 maps to the CSS display value block;
                         ' any other text, including lower-case true or an empty part, maps to
                         ' none.
                         If UserName_Settings(0) = "True" Then
                              Password.UserName_Visible = "block"
                         Else
                              Password.UserName_Visible = "none"
                         End If
                         If Description_Settings(0) = "True" Then
                              Password.Description_Visible = "block"
                         Else
                              Password.Description_Visible = "none"
                         End If
                         If AccountType_Settings(0) = "True" Then
                              Password.AccountType_Visible = "block"
                         Else
                              Password.AccountType_Visible = "none"
                         End If
                         If URL_Settings(0) = "True" Then
                              Password.URL_Visible = "block"
                         Else
                              Password.URL_Visible = "none"
                         End If
                         If Password_Settings(0) = "True" Then
                              Password.Password_Visible = "block"
                         Else
                              Password.Password_Visible = "none"
                         End If
                         If ExpiryDate_Settings(0) = "True" Then
                              Password.ExpiryDate_Visible = "block"
                         Else
                              Password.ExpiryDate_Visible = "none"
                         End If
                         If Notes_Settings(0) = "True" Then
                              Password.Notes_Visible = "block"
                         Else
                              Password.Notes_Visible = "none"
                         End If
                         If GenericField1_Settings(0) = "True" Then
                              Password.GenericField1_Visible = "block"
                         Else
                              Password.GenericField1_Visible = "none"
                         End If
                         If GenericField2_Settings(0) = "True" Then
                              Password.GenericField2_Visible = "block"
                         Else
                              Password.GenericField2_Visible = "none"
                         End If
                         If GenericField3_Settings(0) = "True" Then
                              Password.GenericField3_Visible = "block"
                         Else
                              Password.GenericField3_Visible = "none"
                         End If
                         If GenericField4_Settings(0) = "True" Then
                              Password.GenericField4_Visible = "block"
                         Else
                              Password.GenericField4_Visible = "none"
                         End If
                         If GenericField5_Settings(0) = "True" Then
                              Password.GenericField5_Visible = "block"
                         Else
                              Password.GenericField5_Visible = "none"
                         End If
                         If GenericField6_Settings(0) = "True" Then
                              Password.GenericField6_Visible = "block"
                         Else
                              Password.GenericField6_Visible = "none"
                         End If
                         If GenericField7_Settings(0) = "True" Then
                              Password.GenericField7_Visible = "block"
                         Else
                              Password.GenericField7_Visible = "none"
                         End If
                         If GenericField8_Settings(0) = "True" Then
                              Password.GenericField8_Visible = "block"
                         Else
                              Password.GenericField8_Visible = "none"
                         End If
                         If GenericField9_Settings(0) = "True" Then
                              Password.GenericField9_Visible = "block"
                         Else
                              Password.GenericField9_Visible = "none"
                         End If
                         If GenericField10_Settings(0) = "True" Then
                              Password.GenericField10_Visible = "block"
                         Else
                              Password.GenericField10_Visible = "none"
                         End If

                         ' Get the Generic Field Names
                         If GenericField1_Settings(2) = "" Then
                              ' An empty part 2 falls back to the default label Generic Field N;
                              ' any other text is shown as the field's label.
                              Password.GenericField1_Label = "Generic Field 1"
                         Else
                              Password.GenericField1_Label = GenericField1_Settings(2)
                         End If
                         If GenericField2_Settings(2) = "" Then
                              Password.GenericField2_Label = "Generic Field 2"
                         Else
                              Password.GenericField2_Label = GenericField2_Settings(2)
                         End If
                         If GenericField3_Settings(2) = "" Then
                              Password.GenericField3_Label = "Generic Field 3"
                         Else
                              Password.GenericField3_Label = GenericField3_Settings(2)
                         End If
                         If GenericField4_Settings(2) = "" Then
                              Password.GenericField4_Label = "Generic Field 4"
                         Else
                              Password.GenericField4_Label = GenericField4_Settings(2)
                         End If
                         If GenericField5_Settings(2) = "" Then
                              Password.GenericField5_Label = "Generic Field 5"
                         Else
                              Password.GenericField5_Label = GenericField5_Settings(2)
                         End If
                         If GenericField6_Settings(2) = "" Then
                              Password.GenericField6_Label = "Generic Field 6"
                         Else
                              Password.GenericField6_Label = GenericField6_Settings(2)
                         End If
                         If GenericField7_Settings(2) = "" Then
                              Password.GenericField7_Label = "Generic Field 7"
                         Else
                              Password.GenericField7_Label = GenericField7_Settings(2)
                         End If
                         If GenericField8_Settings(2) = "" Then
                              Password.GenericField8_Label = "Generic Field 8"
                         Else
                              Password.GenericField8_Label = GenericField8_Settings(2)
                         End If
                         If GenericField9_Settings(2) = "" Then
                              Password.GenericField9_Label = "Generic Field 9"
                         Else
                              Password.GenericField9_Label = GenericField9_Settings(2)
                         End If
                         If GenericField10_Settings(2) = "" Then
                              Password.GenericField10_Label = "Generic Field 10"
                         Else
                              Password.GenericField10_Label = GenericField10_Settings(2)
                         End If
                    End While
               End If
               ' Settings are fully loaded before the record query, which reads the label and date
               ' settings set here.
               sqlReader.Dispose()
          End Using
          '-------------------------------------------------------------------------------------------------------------------


          ' Logic to obtain the Password List and Password records
          '----------------------------------------------------------------------------------------------------------------------
          Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
               ' The second connection fetches the record joined with its list, account type,
               ' column settings, domain and host.
               sqlConn.Open()

               sSQL = "SELECT Passwords.*, AccountTypes.AccountType, AccountTypes.ImageFileName, PasswordLists.PasswordList, PasswordListColumnSettings.GenericField1_Settings, PasswordListColumnSettings.GenericField2_Settings, PasswordListColumnSettings.GenericField3_Settings, "
               sSQL += "PasswordListColumnSettings.GenericField4_Settings, PasswordListColumnSettings.GenericField5_Settings, PasswordListColumnSettings.GenericField6_Settings, PasswordListColumnSettings.GenericField7_Settings, "
               sSQL += "PasswordListColumnSettings.GenericField8_Settings, PasswordListColumnSettings.GenericField9_Settings, PasswordListColumnSettings.GenericField10_Settings, ADDomains.ADDomainNetBIOS, Hosts.HostName "
               sSQL += "FROM [Passwords] "
               sSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
               ' The WHERE on the Passwords ids drops rows that exist only in the settings table,
               ' so a list without settings still returns the password, with NULL settings
               ' columns.
               sSQL += "FULL OUTER JOIN [PasswordListColumnSettings] ON PasswordListColumnSettings.PasswordListID = Passwords.PasswordListID "
               sSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
               sSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
               sSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
               sSQL += "WHERE (Passwords.PasswordListID = @PasswordListID) AND (Passwords.PasswordID = @PasswordID) "

               Dim sqlComm As New SqlCommand(sSQL, sqlConn)
               sqlComm.Parameters.AddWithValue("@PasswordListID", PasswordListID)
               sqlComm.Parameters.AddWithValue("@PasswordID", PasswordID)
               Dim sqlReader As SqlDataReader = sqlComm.ExecuteReader()
               If sqlReader.HasRows Then
                    ' One Password instance was created before this loop and is filled and added
                    ' for each row read; the WHERE on both ids narrows the read to the selected
                    ' record.
                    While sqlReader.Read()
                         PasswordList = sqlReader("PasswordList").ToString
                         ' Settings from this join overwrite the arrays only when non-empty, so
                         ' NULL columns keep whatever the first connection loaded, or the
                         ' defaults.
                         If sqlReader("GenericField1_Settings").ToString <> "" Then GenericField1_Settings = sqlReader("GenericField1_Settings").ToString.Split(";")
                         If sqlReader("GenericField2_Settings").ToString <> "" Then GenericField2_Settings = sqlReader("GenericField2_Settings").ToString.Split(";")
                         If sqlReader("GenericField3_Settings").ToString <> "" Then GenericField3_Settings = sqlReader("GenericField3_Settings").ToString.Split(";")
                         If sqlReader("GenericField4_Settings").ToString <> "" Then GenericField4_Settings = sqlReader("GenericField4_Settings").ToString.Split(";")
                         If sqlReader("GenericField5_Settings").ToString <> "" Then GenericField5_Settings = sqlReader("GenericField5_Settings").ToString.Split(";")
                         If sqlReader("GenericField6_Settings").ToString <> "" Then GenericField6_Settings = sqlReader("GenericField6_Settings").ToString.Split(";")
                         If sqlReader("GenericField7_Settings").ToString <> "" Then GenericField7_Settings = sqlReader("GenericField7_Settings").ToString.Split(";")
                         If sqlReader("GenericField8_Settings").ToString <> "" Then GenericField8_Settings = sqlReader("GenericField8_Settings").ToString.Split(";")
                         If sqlReader("GenericField9_Settings").ToString <> "" Then GenericField9_Settings = sqlReader("GenericField9_Settings").ToString.Split(";")
                         If sqlReader("GenericField10_Settings").ToString <> "" Then GenericField10_Settings = sqlReader("GenericField10_Settings").ToString.Split(";")

                         Password.PasswordID = sqlReader("PasswordID")
                         Password.Title = sqlReader("Title").ToString

                         ' Example: domain DOMAIN and user jsmith give DOMAIN\jsmith; with no
                         ' domain but host web01 the result is web01\jsmith; with neither it is
                         ' jsmith. A domain takes precedence when both are present.
                         If sqlReader("ADDomainNetBIOS").ToString <> "" Then
                              Password.UserName = sqlReader("ADDomainNetBIOS").ToString & "\" & sqlReader("UserName").ToString
                         ElseIf sqlReader("HostName").ToString <> "" Then
                              Password.UserName = sqlReader("HostName").ToString & "\" & sqlReader("UserName").ToString
                         Else
                              Password.UserName = sqlReader("UserName").ToString
                         End If

                         Password.Description = sqlReader("Description").ToString
                         ' Each generic field passes the record id, its raw stored text, a fixed
                         ' field name and part 7 of its settings to ExtractGenericFieldValue; the
                         ' returned value may be reformatted as a date further down.
                         Password.GenericField1 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField1").ToString, "Generic Field 1", GenericField1_Settings(7))
                         Password.GenericField2 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField2").ToString, "Generic Field 2", GenericField2_Settings(7))
                         Password.GenericField3 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField3").ToString, "Generic Field 3", GenericField3_Settings(7))
                         Password.GenericField4 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField4").ToString, "Generic Field 4", GenericField4_Settings(7))
                         Password.GenericField5 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField5").ToString, "Generic Field 5", GenericField5_Settings(7))
                         Password.GenericField6 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField6").ToString, "Generic Field 6", GenericField6_Settings(7))
                         Password.GenericField7 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField7").ToString, "Generic Field 7", GenericField7_Settings(7))
                         Password.GenericField8 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField8").ToString, "Generic Field 8", GenericField8_Settings(7))
                         Password.GenericField9 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField9").ToString, "Generic Field 9", GenericField9_Settings(7))
                         Password.GenericField10 = Common.ExtractGenericFieldValue(sqlReader("PasswordID"), sqlReader("GenericField10").ToString, "Generic Field 10", GenericField10_Settings(7))

                         Password.Notes = sqlReader("Notes").ToString
                         Password.URL = sqlReader("URL").ToString

                         ' AccountTypeID is compared as text; the value 0 leaves account type and
                         ' image blank instead of showing the joined columns.
                         If sqlReader("AccountTypeID").ToString <> "0" Then
                              Password.AccountType = sqlReader("AccountType").ToString
                              Password.ImageFileName = sqlReader("ImageFileName").ToString
                         Else
                              Password.AccountType = ""
                              Password.ImageFileName = ""
                         End If

                         ' An empty stored value skips decryption. Otherwise the raw value goes
                         ' through CheckNullByte, then AES_Decrypt, then ExtractPasswordValue,
                         ' which also receives the table name, key column, record id and column
                         ' name.
                         If sqlReader("Password").ToString <> "" Then
                              Password.Password = Common.ExtractPasswordValue("Passwords", "PasswordID", sqlReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(sqlReader("Password"))))
                         Else
                              Password.Password = ""
                         End If


                         ' Date Fields
                         If sqlReader("ExpiryDate").ToString <> "" Then
                              ' The expiry date goes from its text form to a DateTime and is then
                              ' written with the short date pattern "d" of the culture chosen
                              ' above.
                              Dim d As New DateTime

                              ' VB's String-to-Date conversion parses with the current thread
                              ' culture, while the output below uses the culture chosen above; the
                              ' two can differ.
                              d = sqlReader("ExpiryDate").ToString
                              Password.ExpiryDate = d.ToString("d", dtfi)
                         Else
                              Password.ExpiryDate = ""
                         End If
                         If sqlReader("GenericField1").ToString <> "" Then
                              ' Only when part 3 of the field's settings is the text 6 is the
                              ' value treated as a date; the text parsed is the value
                              ' ExtractGenericFieldValue returned, not the raw column.
                              If GenericField1_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField1
                                   Password.GenericField1 = d.ToString("d", dtfi)
                              End If
                         Else
                              ' An empty raw column clears the field, whatever
                              ' ExtractGenericFieldValue returned for it.
                              Password.GenericField1 = ""
                         End If
                         If sqlReader("GenericField2").ToString <> "" Then
                              If GenericField2_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField2
                                   Password.GenericField2 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField2 = ""
                         End If
                         If sqlReader("GenericField3").ToString <> "" Then
                              If GenericField3_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField3
                                   Password.GenericField3 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField3 = ""
                         End If
                         If sqlReader("GenericField4").ToString <> "" Then
                              If GenericField4_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField4
                                   Password.GenericField4 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField4 = ""
                         End If
                         If sqlReader("GenericField5").ToString <> "" Then
                              If GenericField5_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField5
                                   Password.GenericField5 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField5 = ""
                         End If
                         If sqlReader("GenericField6").ToString <> "" Then
                              If GenericField6_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField6
                                   Password.GenericField6 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField6 = ""
                         End If
                         If sqlReader("GenericField7").ToString <> "" Then
                              If GenericField7_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField7
                                   Password.GenericField7 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField7 = ""
                         End If
                         If sqlReader("GenericField8").ToString <> "" Then
                              If GenericField8_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField8
                                   Password.GenericField8 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField8 = ""
                         End If
                         If sqlReader("GenericField9").ToString <> "" Then
                              If GenericField9_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField9
                                   Password.GenericField9 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField9 = ""
                         End If
                         If sqlReader("GenericField10").ToString <> "" Then
                              If GenericField10_Settings(3).ToString = "6" Then
                                   Dim d As New DateTime
                                   d = Password.GenericField10
                                   Password.GenericField10 = d.ToString("d", dtfi)
                              End If
                         Else
                              Password.GenericField10 = ""
                         End If

                         ' The same instance is added once per row read, so a single matching row
                         ' gives a one-element array.
                         PasswordList_Record.Add(Password)
                    End While

               End If
          End Using

          ' Log in the Auditing section that we opened the View Password screen for this password
          '------------------------------------------------------------------------------------------
          Dim sAction As String = ""
          ' Audit values come from the Password instance after the loop; if no row was read they
          ' hold whatever a new Password starts with.
          Dim PasswordTitle As String = Password.Title
          Dim PasswordDescription As String = Password.Description
          Dim PasswordUserName As String = Password.UserName
          Dim sMessage As String = ""

          ' Example: a user named A B with id 5 opening Web Login on list Servers, with user name
          ' admin and no description, gets action text ending in (Title = Web Login, UserName =
          ' admin).
          sAction = Session("FirstName") & " " & Session("Surname") & " (" & Session("UserID") & ") opened the View Password screen for password '" & PasswordTitle & "' (" & PasswordList & ") - viewing the value of the password is possible on this screen. "
          sMessage = "(Title = " & PasswordTitle
          If PasswordUserName <> "" Then sMessage += ", UserName = " & PasswordUserName
          If PasswordDescription <> "" Then sMessage += ", Description = " & PasswordDescription
          sAction += sMessage & ")."

          ' The audit entry is written, subscribers are notified with the same text, then
          ' CheckIfOneTimeAccess runs for this password, all before the JSON is returned and on
          ' every call that passes the permission check.
          Common.AddAuditing("Password Screen Opened", sAction, PasswordListID, PasswordID, Common.ENM_AUDITPRIORITY.NORMAL)
          Common.NotifySubscribers("Password Viewed", PasswordListID, PasswordList, PasswordID, PasswordTitle, sAction)
          Common.CheckIfOneTimeAccess(PasswordID, PasswordTitle, PasswordListID, PasswordList)

          ' The record array is returned even when empty, so the caller always receives an array.
          Return Json(PasswordList_Record, JsonRequestBehavior.AllowGet)
     End Function

     Public Shared Function BuildSearchPhrase(ByVal SearchValue As String) As String
          Dim SearchPhrase As String = ""

          ' RemoveEmptyEntries drops runs of spaces, so a  b gives two words; callers split the
          ' same way when binding parameters, which keeps the names aligned.
          Dim SearchArray() As String = SearchValue.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
          For i = 0 To SearchArray.Length - 1
               ' Joining with spaces stops a word from matching across the boundary of two
               ' adjacent fields without a space. Title is used without ISNULL, so this clause
               ' expects Title to hold a value.
               SearchPhrase += "((Passwords.Title + ' ' + ISNULL(Passwords.UserName, '') + ' ' + ISNULL(Passwords.Description, '') + ' ' + ISNULL(Passwords.GenericField1, '') + ' ' + ISNULL(Passwords.GenericField2, '') + ' ' + ISNULL(Passwords.GenericField3, '') + ' ' + ISNULL(Passwords.GenericField4, '') + ' ' + ISNULL(Passwords.GenericField5, '') + ' ' + ISNULL(Passwords.GenericField6, '') + ' ' + ISNULL(Passwords.GenericField7, '') + ' ' "
               SearchPhrase += "+ ISNULL(Passwords.GenericField8, '') + ' ' + ISNULL(Passwords.GenericField9, '') + ' ' + ISNULL(Passwords.GenericField10, '') + ' ' + ISNULL(Passwords.Notes, '') + ' ' + ISNULL(Passwords.URL, '') + ' ' + ISNULL(PasswordLists.TreePath, '') + ' ' + ISNULL(AccountTypes.AccountType, '') + ' ' + ISNULL(ADDomains.ADDomainNetBIOS, '') + ' ' + ISNULL(Hosts.HostName, ''))  LIKE @SearchValue" & i.ToString & ")"
               ' AND goes between clauses but not after the last one.
               If i < SearchArray.Length - 1 Then SearchPhrase += " AND "
          Next

          ' With no words (a search of spaces only) every record matches.
          If SearchPhrase = "" Then SearchPhrase = "1 = 1"

          ' The returned text contains only column names and placeholders, never the search words
          ' themselves.
          Return SearchPhrase
     End Function

     ''' <summary>
     ''' Maps the configured mobile theme stylesheet file name to the short skin name stored in
     ''' Session("Skin"); any file name not listed, including an empty one, falls back to flat.
     ''' </summary>
     Sub GetSkin()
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
