''' <summary>
''' The one row of the SystemSettings table, loaded by Common.QuerySystemSettings (at application
''' start and on the sign-in page). Each property is filled from the column of the same name.
''' </summary>
Public Class SystemSettings
    ''' <summary>
    ''' Shared, so every request sees the same values. Boolean and Integer settings stay False and 0
    ''' until Load fills them from a column that is present and not NULL.
    ''' </summary>
    Public Shared Property MobileAccessEnabled As Boolean
    Public Shared Property MobileBuildNo As String = ""
    Public Shared Property MobileAppBuildNo As String = ""
    Public Shared Property ForceSSL As Boolean
    Public Shared Property MobileBrutForceAttempts As Integer
    Public Shared Property MobileAuthenticationOption As Integer
    Public Shared Property FormsBasedAuthentication As Boolean
    Public Shared Property MaintenanceModeUserID As String = ""
    Public Shared Property MobileTheme As String = ""
    Public Shared Property SiteURL As String = ""
    Public Shared Property CultureInfo As String = ""
    Public Shared Property Version As String = ""
    Public Shared Property AuthAnvilURL As String = ""
    Public Shared Property AuthAnvilTokenType As Integer
    Public Shared Property AuthAnvilSiteID As Integer
    Public Shared Property HOTPLookAheadWindowSize As Integer
    Public Shared Property TOTPMaxClockDrift As Integer
    Public Shared Property TempPinCodeLength As Integer
    Public Shared Property TempPinCodeExpires As Integer
    Public Shared Property MailServer As String = ""
    Public Shared Property MailServerPort As Integer
    Public Shared Property MailTLS As Boolean
    Public Shared Property MB_SendViaMB As Boolean
    Public Shared Property MB_DomainName As String = ""
    Public Shared Property MB_UserName As String = ""
    Public Shared Property MB_Password As String = ""
    Public Shared Property MB_SMTPAddress As String = ""
    Public Shared Property FailedLoginAlertEmail As String = ""

    ''' <summary>
    ''' Copies each public property of this class through reflection, with Nothing as the target
    ''' because the properties are shared, from the row's column of the same name. A missing column
    ''' or a DBNull value leaves the property unchanged, so a later reload keeps the earlier value
    ''' instead of clearing it.
    ''' </summary>
    Friend Shared Sub Load(ByVal row As DataRow)
        For Each p In GetType(SystemSettings).GetProperties()
            If row.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(row(p.Name)) Then
                ' Convert.ChangeType turns, for example, a bit column into a Boolean or a number
                ' into a String. A value that cannot be converted throws and ends the loop, and
                ' the properties already set keep their new values.
                p.SetValue(Nothing, Convert.ChangeType(row(p.Name), p.PropertyType))
            End If
        Next
    End Sub
End Class
