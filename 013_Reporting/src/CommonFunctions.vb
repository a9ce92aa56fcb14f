' Helpers for a SharePoint reporting tool. They check site URLs and their alternate-access zones,
' and load and decrypt credentials kept in the Windows credential store. They read group members
' and user attributes from Active Directory, turn date-range names into start and end times,
' describe change-log entries in words, measure site size from the content databases and bulk-copy
' web URLs into SQL Server. The directory methods share one pattern: bind to the global catalog
' RootDSE, read DefaultNamingContext, rebind at that base, search, then bind each hit.
' GetADUserPropertiesUsingLDAP fills gaps left by the others, and GetADGroupMembersTraversal
' recurses into nested groups. Many methods catch every exception, log it through
' ErrorLog.ActiveErrorLogWriter and return an empty, False, zero or DateTime.MinValue result, so
' callers see failures only through those values.
#Region " Imports "

Imports System.Data.SqlClient
Imports System.Threading
Imports System.Xml
Imports System.Runtime.InteropServices.Marshal
Imports System.DirectoryServices
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Windows.Management
Imports Pelvera.Windows.Application.Text
Imports Logging

#End Region

''' <summary>
''' The only instance state is the optional reportManager. The Shared members, such as the URL
''' checks, credential lookup, OpenQuery, GetGroupByID, GetUserByID and PopulateWebUrlsIntoDatabase,
''' need no instance. The instance members use reportManager only as a second log target, in
''' GetSiteGUIDs, GetSubSitesGUIDs and GetSubWebsCount.
''' </summary>
Public Class CommonFunctions

    'Reference of reportmanager from commonfunctions class
    Dim reportManager As IReportManager

    'Profile constans
    Private Const STORED_CRED_DESCRIPTION As String = "Pelvera Stored Profile"
    ''' <summary>
    ''' The entropy, salt key, iteration count, hash key and key size are passed together to
    ''' Cryptographer.RijndaelDecrypt in GetNetworkCredential. They must equal the values the stored
    ''' password was encrypted with, or that password cannot be recovered.
    ''' </summary>
    Private Const STORED_CRED_ENTROPY As String = "<STORED_CRED_PASSPHRASE>"
    Private Const STRONG_PWD_SALT_KEY As String = "storedcredential"
    Private Const STRONG_PWD_ITERATIONS As Integer = 1000
    Private Const STRONG_PWD_HASH_KEY As String = "<STORED_CRED_HASH_KEY>"
    Private Const STRONG_PWD_KEY_SIZE As Integer = 256

    ' This call modules a GUI private declaration that allows you to find
    ' the name of the account associated with a Globally Unique Identifier (GUID) 
    ' The GUID is known as a Security Identifier (SID) in Windows NT and up.
    Declare Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" _
      (ByVal systemName As String, _
       ByVal psid() As Byte, _
       ByVal accountName As String, _
       ByRef cbAccount As Integer, _
       ByVal domainName As String, _
       ByRef cbDomainName As Integer, _
       ByRef use As Integer) _
    As Boolean

    ''' <summary>
    ''' With this constructor reportManager stays Nothing, so GetSiteGUIDs, GetSubSitesGUIDs and
    ''' GetSubWebsCount log only through ErrorLog.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The manager passed here is used only for the extra _reportLogWriter entries written by the
    ''' GUID-collection and sub-web-count helpers.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        reportManager = manager
    End Sub

    ''' <summary>
    ''' Function for checking the valid URL
    ''' </summary>
    ''' <param name="url">URL to be checked</param>
    ''' <returns>Returns true is it is valid URL, else returns false</returns>
    ''' <remarks>Checking for the valid URL by checking the Template and the Configuration of the web.</remarks>
    Public Shared Function IsValidURL(ByVal url As String) As Boolean
        ' Stays False unless the checks below succeed. An exception while opening the site,
        ' looking up the web application or reading the web ends in the Catch, and the URL is then
        ' reported as invalid.
        Dim returnVal As Boolean
        Try
            ' VB's Trim turns both Nothing and an all-space string into "", so either is logged
            ' and rejected before any SharePoint object is opened.
            If Trim(url) = "" Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Please select or enter a valid URL." & url)
                Return False
            End If
            ' Only the http and https schemes pass. The test lower-cases and trims a copy, so a
            ' URL with leading spaces or an upper-case scheme is accepted here, while url itself
            ' keeps its case and spaces.
            If Not (LCase(Trim(url)).StartsWith("http://") Or LCase(Trim(url)).StartsWith("https://")) Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Invalid URI. The format of the URL could not be determined. - " & url)
                Return False
            End If
            ' One trailing slash is dropped so the text can be compared with web.Url and the
            ' alternate incoming URLs below; a URL that ends in two slashes keeps one of them.
            If url.EndsWith("/") Then
                url = Mid(url, 1, Len(url) - 1)
            End If
            Dim web As SPWeb
            ' SPSite is opened on the trimmed text. A URL that does not resolve to a site
            ' collection throws here, and the method returns False through the Catch.
            Dim site As New SPSite(Trim(url))
            web = site.OpenWeb
            ' The web application is looked up with the slash-stripped but untrimmed url. Its
            ' alternate URL collection is kept for the fallback match further down.
            Dim urlColl As SPAlternateUrlCollection = SPWebApplication.Lookup(New Uri(url)).AlternateUrls

            ' An empty WebTemplate or a Configuration of -1 rejects the opened web, unless the
            ' alternate URL fallback below matches the URL exactly.
            If (web.WebTemplate = "") OrElse (web.Configuration = -1) Then
                returnVal = False
            Else
                returnVal = True
            End If
            'Check for returnVal again and provide try on IncomingURL
            If returnVal Then
                ' A URL that opens a site but differs from the web's own reported Url, ignoring
                ' case, is logged as an internal address and rejected. An example is a URL that
                ' names the server directly, for a web whose Url reports another host name.
                If Not url.Equals(web.Url, StringComparison.InvariantCultureIgnoreCase) Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidUrl", "It seems to be an internal URL. Prefer using Public URL configured in AAM", url, web.Url)
                    returnVal = False
                End If
            End If
            ' Any rejection above, including the template test, is reversed when url equals one of
            ' the web application's incoming alternate URLs. This comparison is case-sensitive,
            ' unlike the web.Url test.
            If Not returnVal Then
                For Each altUrl As SPAlternateUrl In urlColl
                    If url.Equals(altUrl.IncomingUrl) Then
                        returnVal = True
                        Exit For
                    End If
                Next
            End If
            If Not (web Is Nothing) Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            site.Dispose()
            ' The failure message quotes the trimmed URL; when an exception occurs instead, only
            ' the exception message is logged.
            If Not returnVal Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Unable to connect to '" & Trim(url) & "'. Invalid URL.")
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", ex.Message)
        End Try

        Return returnVal
    End Function

    ''' <summary>
    ''' Finds the allowed UrlZone for a specific URL
    ''' </summary>
    ''' <param name="url">Url of the webapp</param>
    ''' <remarks>Returns the allowed UrlZone based on which the Report Creator offers the User to connect to the Site.</remarks>
    Public Shared Function FindUrlZone(ByVal url As String) As SPUrlZone
        ' Default is the answer for empty input, for "All", for an exception and for a URL that no
        ' alternate URL of its web application contains.
        Dim currentUrlZone As SPUrlZone = SPUrlZone.Default

        Try

            ' "All" is answered before any lookup because it is not an absolute URI, and New Uri
            ' would throw on it.
            If String.IsNullOrEmpty(url) OrElse url = "All" Then
                Return SPUrlZone.Default
            End If

            Dim webApp As SPWebApplication = SPWebApplication.Lookup(New Uri(url))
            Dim siteUri As New Uri(url)

            ' Alternate URLs are scanned in collection order. The first whose Uri is a base of the
            ' site URI decides the zone, so a site path reached through an extranet host name
            ' returns the zone mapped to that host.
            For Each alternateUrl As SPAlternateUrl In webApp.AlternateUrls
                If alternateUrl.Uri.IsBaseOf(siteUri) Then
                    Return alternateUrl.UrlZone
                End If
            Next
        Catch ex As Exception
            currentUrlZone = SPUrlZone.Default
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "FindUrlZone", url, ex.Message)
        End Try

        Return currentUrlZone
    End Function

    ''' <summary>
    ''' Check whether the given profile name exists in windows credential manager or not
    ''' </summary>
    ''' <param name="profileName">Name of the profile to be checked</param>
    ''' <returns>Returns true if this function found our profile in the windows credential management system, otherwise returns false</returns>
    ''' <remarks></remarks>
    Public Shared Function IsProfileExists(ByVal profileName As String) As Boolean
        ' Existence alone is not enough. The credential must also load, and its description must
        ' equal STORED_CRED_DESCRIPTION ignoring case, so a generic credential of the same name
        ' written by another program gives False.
        Dim isExists As Boolean = False
        If (StoredCredential.Exists(profileName, StoredCredentialType.Generic)) Then
            Dim strongCredential As StoredCredential = Nothing
            Try
                strongCredential = New StoredCredential(profileName, StoredCredentialType.Generic)
                strongCredential.Load()
                isExists = String.Equals(strongCredential.Description, STORED_CRED_DESCRIPTION, StringComparison.InvariantCultureIgnoreCase)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsProfileExists", profileName, ex.Message)
            Finally
                ' The credential is disposed in Finally whether Load and the comparison succeeded
                ' or threw; a load failure is logged and leaves the result False.
                If Not (strongCredential Is Nothing) Then
                    strongCredential.Dispose()
                    strongCredential = Nothing
                End If
            End Try
        End If
        Return isExists
    End Function

    ''' <summary>
    ''' Gets the icredentials based on the profile name
    ''' </summary>
    ''' <param name="profileName">profile Name</param>
    ''' <returns>Returns icredential for connecting with other sites for crawling</returns>
    ''' <remarks></remarks>
    Public Shared Function GetNetworkCredential(ByVal profileName As String) As System.Net.ICredentials
        ' Starts as the process's default credentials. These are returned unchanged when the
        ' profile is not recognized, or when loading, decrypting or splitting the stored entry
        ' throws.
        Dim strongCredential As StoredCredential = Nothing
        Dim appCredentials As System.Net.ICredentials = System.Net.CredentialCache.DefaultCredentials
        Dim userName As String
        Dim password As String
        Dim splitWord As String = ""
        ' IsProfileExists has already loaded the credential once to check its description; it is
        ' loaded again here to read the password and user name.
        If IsProfileExists(profileName) Then
            Try
                strongCredential = New StoredCredential(profileName, StoredCredentialType.Generic)
                strongCredential.Load()
                ' The SecureString is copied into an unmanaged BSTR so a plain string can be read.
                ' FreeBSTR in the inner Finally releases that copy even when decryption throws.
                Dim pwdPtr As IntPtr = SecureStringToBSTR(strongCredential.Password)
                Try
                    password = PtrToStringBSTR(pwdPtr)
                    ' The stored password text is decrypted with the class constants. If this
                    ' throws, the NetworkCredential below is never built and the default
                    ' credentials are returned.
                    password = Cryptographer.RijndaelDecrypt(password, STORED_CRED_ENTROPY, STRONG_PWD_SALT_KEY, STRONG_PWD_ITERATIONS, STRONG_PWD_HASH_KEY, STRONG_PWD_KEY_SIZE)
                Finally
                    FreeBSTR(pwdPtr)
                End Try

                userName = strongCredential.UserName

                ' Only the first backslash splits the name: "CORP\jdoe" gives domain "CORP" and
                ' user "jdoe". A name without a backslash is used whole, with splitWord as the
                ' empty domain.
                If userName.Contains("\") Then
                    splitWord = userName.Substring(0, userName.IndexOf("\"))
                    userName = userName.Substring(userName.IndexOf("\") + 1)
                End If

                appCredentials = New System.Net.NetworkCredential(userName, password, splitWord)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetNetworkCredential", profileName, ex.Message)
            Finally
                If Not (strongCredential Is Nothing) Then
                    strongCredential.Dispose()
                    strongCredential = Nothing
                End If
            End Try
        End If
        Return appCredentials
    End Function

    ''' <summary>
    ''' Gets the group of user names based upon the sid 
    ''' </summary>
    ''' <param name="GCName">Global Catalog Name of the Active Directory</param>
    ''' <param name="userName">User Name</param>
    ''' <param name="password">Password</param>
    ''' <param name="groupName">Group Name</param>
    ''' <param name="sidValue">SID value</param>
    ''' <param name="memberCollection">Group of user names</param>
    ''' <remarks>Based on the GC namings the function gets its members and store it in one list</remarks>
    Public Sub GetADGroupMembers(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal groupName As String, ByVal sidValue As String, ByRef memberCollection As List(Of String))

        ' Works in three binds. The global catalog RootDSE gives DefaultNamingContext, the catalog
        ' at that base is searched for the group, and each member's distinguished name is bound
        ' over LDAP for its name. Every stage logs its own errors, and only memberCollection
        ' carries results back.
        Dim rootDSE As DirectoryEntry = Nothing
        Dim groupSearch As DirectorySearcher = Nothing
        Dim strLdapPath As String = ""
        Dim strBasePath As String = ""
        Dim arrLdapUserProps() As String = {"name", "objectsid", "member"}
        ' The group is matched by objectSid, with sidValue inserted into the filter exactly as
        ' given. GetAccountType passes the SID text it read from user.Xml or LoginName.
        Dim strLdapFilter As String = "(&(ObjectClass=group)(objectSid=" & sidValue & "))"

        strLdapPath = "GC://" & GCName

        If GCName <> "" Then
            strLdapPath += "/"
        End If

        strLdapPath += "RootDSE"

        Try
            rootDSE = New DirectoryEntry(strLdapPath)
            Try
                ' If the naming context cannot be read, the error is logged but the search still
                ' runs, bound to the bare catalog path with no base DN.
                strBasePath = rootDSE.Properties("DefaultNamingContext").Value.ToString
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in retrieving naming context", ex.Message, strLdapPath)
            End Try

            strLdapPath = "GC://" & GCName

            If strBasePath <> "" Then
                If GCName <> "" Then
                    strLdapPath += "/"
                End If

                strLdapPath += strBasePath
            End If

            rootDSE = Nothing

            Try
                rootDSE = New DirectoryEntry(strLdapPath)
                Try
                    ' Subtree scope, with only name, objectsid and member loaded; the member
                    ' values are the distinguished names of the group's direct members.
                    groupSearch = New DirectorySearcher(rootDSE, strLdapFilter, arrLdapUserProps, SearchScope.Subtree)
                    Try
                        Dim results As SearchResultCollection = groupSearch.FindAll

                        ' groupName is used only in log messages here; a zero-result search is
                        ' logged under it.
                        If results.Count >= 1 Then
                            For Each result As SearchResult In results
                                'Here we want to get the members of user group so if we found more than one group we will process it one by one and 
                                'get the members and add it to the member collection
                                If result.Properties("member").Count >= 1 Then
                                    For Each memberValue As Object In result.Properties("member")
                                        Dim memberString As String = memberValue.ToString()
                                        Try
                                            rootDSE = Nothing
                                            strLdapPath = "LDAP://" & GCName

                                            If GCName <> "" Then
                                                strLdapPath += "/"
                                            End If

                                            strLdapPath += memberString

                                            rootDSE = New DirectoryEntry(strLdapPath)

                                            Try
                                                ' DirectoryEntry.Name is the relative name, such as
                                                ' "CN=Jane Doe". Starting after "CN=" and taking the
                                                ' length minus three gives "Jane Doe" when the name
                                                ' begins with "CN=".
                                                memberString = rootDSE.Name
                                                memberString = memberString.Substring(memberString.IndexOf("CN=") + 3, memberString.Length - 3)

                                                Dim objMember As Security.Principal.SecurityIdentifier
                                                Dim MemberTranslationType = GetType(System.Security.Principal.NTAccount)

                                                Try
                                                    ' A name that is a SID string, such as
                                                    ' "S-1-5-21-...", parses here and, for an account
                                                    ' SID, is translated to the DOMAIN\name form. An
                                                    ' ordinary name fails to parse, the error is logged,
                                                    ' and the name is kept as it is.
                                                    objMember = New System.Security.Principal.SecurityIdentifier(memberString)

                                                    If objMember.IsAccountSid() Then
                                                        memberString = objMember.Translate(MemberTranslationType).ToString
                                                    End If
                                                Catch ex As Exception
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in finding name of SID", ex.Message, memberString)
                                                End Try

                                                MemberTranslationType = Nothing
                                                objMember = Nothing

                                                rootDSE = Nothing
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in find of Native Path  to retrieve member properties", ex.Message, strLdapPath)
                                            End Try
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in find of ads path to retrieve member properties", ex.Message, strLdapPath)
                                        End Try
                                        ' The add runs after both handlers, so a member whose bind
                                        ' or parse failed still contributes whatever memberString
                                        ' last held: its DN, its short name or the translated
                                        ' account. Duplicates are not filtered here.
                                        memberCollection.Add(memberString)
                                    Next
                                Else
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "No members found for the given group", groupName)
                                End If
                            Next
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "No matching group found, since search result is zero", groupName)
                        End If
                        results.Dispose()
                        results = Nothing

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in find of ads path to retrieve properties", ex.Message, strLdapPath)
                    End Try
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in search of ads path to retrieve properties", ex.Message, strLdapPath)
                End Try
                groupSearch = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in binding to ads path to retrieve properties", ex.Message, strLdapPath)
            End Try
            rootDSE = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembers()", "Error in binding to ads path to retrieve naming context", ex.Message, strLdapPath)
        End Try

        rootDSE = Nothing
    End Sub

    ''' <summary>
    ''' Returns the user name in AD format
    ''' </summary>
    ''' <param name="userNameFormat">User Name format</param>
    ''' <param name="userNameinNTFormat">user name</param>
    ''' <returns>Returns the user name in AD format</returns>
    ''' <remarks></remarks>
    Public Function GetUserNameinADORNTFormat(ByVal userNameFormat As Integer, ByVal userNameinNTFormat As String) As String
        Try
            Dim returnvalue As String = ""
            If Not userNameinNTFormat = "" Then
                'Check the Format of the UserName provided
                If userNameFormat = 1 Then
                    returnvalue = userNameinNTFormat
                    ' IndexOf returns -1 when there is no backslash, which also differs from 0, so
                    ' any name that does not start with "\" is split. "CORP\jdoe" becomes
                    ' "cn=jdoe,dc=CORP,cn=admin", while "jdoe" has one part and comes back
                    ' unchanged.
                    If userNameinNTFormat.IndexOf("\") <> 0 Then
                        Dim userNameSplit As Object = userNameinNTFormat.Split("\"c)
                        If userNameSplit.length > 1 Then
                            returnvalue = "cn=" + userNameSplit(1) + ",dc=" + userNameSplit(0) & ",cn=admin"
                        End If
                    ElseIf userNameinNTFormat.IndexOf(",cn=admin") = 0 Then
                        returnvalue = userNameinNTFormat + ",cn=admin"
                    Else
                        returnvalue = userNameinNTFormat
                    End If
                ElseIf userNameFormat = 0 Then
                    returnvalue = userNameinNTFormat
                    ' Reverses format 1. From "cn=jdoe,dc=CORP,cn=admin" the text ",cn=admin",
                    ' "cn=" and "dc=" is removed, leaving "jdoe,CORP", and the two parts are
                    ' swapped into "CORP\jdoe". A name with no comma has no second part, so the
                    ' indexing throws and Nothing is returned.
                    If userNameinNTFormat.IndexOf(",cn=admin") <> 0 Then
                        userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "")
                        userNameinNTFormat = userNameinNTFormat.Replace("cn=", "")
                        userNameinNTFormat = userNameinNTFormat.Replace("dc=", "")
                        Dim userNameSplit As Object = userNameinNTFormat.Split(","c)
                        returnvalue = userNameSplit(1) & "\" & userNameSplit(0)
                    ElseIf userNameinNTFormat.IndexOf(",dc=") <> 0 Then
                        userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "")
                        userNameinNTFormat = userNameinNTFormat.Replace("cn=", "")
                        userNameinNTFormat = userNameinNTFormat.Replace("dc=", "")
                        Dim userNameSplit As Object = userNameinNTFormat.Split(","c)
                        returnvalue = userNameSplit(1) & "\" & userNameSplit(0)
                    Else
                        returnvalue = userNameinNTFormat
                    End If
                End If
            End If
            Return returnvalue
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUserNameinADORNTFormat()", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gets the user properties of the user from the Active Directory
    ''' </summary>
    ''' <param name="GCName">Name of the Global Catalog</param>
    ''' <param name="userName">User Name</param>
    ''' <param name="password">Password</param>
    ''' <param name="spuserName">SharePoint User</param>
    ''' <param name="sidValue">SID value</param>
    ''' <param name="fullname">Full Name</param>
    ''' <param name="name">Name</param>
    ''' <param name="designation">Designation</param>
    ''' <param name="companyname">Company Name</param>
    ''' <param name="isTraversal">Is Traversal</param>
    ''' <param name="department">Department</param>
    ''' <param name="office">Office</param>
    ''' <param name="firstName">First Name</param>
    ''' <param name="lastName">Last Name</param>
    ''' <param name="isSAMAccountRequired">Is SAM Account Required</param>
    ''' <param name="accountType">Account Type</param>
    ''' <remarks>Based on the GC naming the corresponding user properties of the particular user are obtained from the AD, this function is used to get the users who
    ''' are not in the User Information List in their webs</remarks>
    Public Sub GetADUserPropertiesUsingLDAP(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal spuserName As String, ByVal sidValue As String, ByRef fullname As String, ByRef name As String, ByRef designation As String, ByRef companyname As String, Optional ByVal isTraversal As Boolean = False, Optional ByRef department As String = "", Optional ByRef office As String = "", Optional ByRef firstName As String = "", Optional ByRef lastName As String = "", Optional ByVal isSAMAccountRequired As Boolean = False, Optional ByRef accountType As String = "")
        ' Fallback for GetADUserProperties and GetADGroupMembersTraversal. It binds with the
        ' supplied account when userName is not empty, searches once, and writes each ByRef output
        ' only while that output is still empty, so values the caller already holds are never
        ' overwritten.
        Dim rootDSE As DirectoryEntry = Nothing
        Dim searchSubtree As DirectorySearcher = Nothing
        Dim strLdapPath As String = String.Empty
        Dim strBasePath As String = ""
        Dim strLdapFilter As String = ""
        Dim arrLdapUserProps() As String = Nothing

        'traversal option
        If isTraversal Then
            arrLdapUserProps = {"name", "member", "sAMAccountName", "givenName", "sn", "department", "physicalDeliveryOfficeName", "objectCategory", "displayName"}
            If isSAMAccountRequired Then
                strLdapFilter = "(sAMAccountName=" + spuserName + ")"
            Else
                strLdapFilter = "(name=" + spuserName + ")"
            End If
        Else
            arrLdapUserProps = {"name", "displayName", "title", "company"}
            strLdapFilter = "(&(objectClass=user)(objectSid=" & sidValue & "))"
        End If

        strLdapPath = "GC://" & GCName

        If GCName <> "" Then
            strLdapPath += "/"
        End If

        strLdapPath += "RootDSE"

        Try
            rootDSE = New DirectoryEntry(strLdapPath)
            ' With a userName, the bind uses GetUserNameinADORNTFormat(1, ...), so "CORP\jdoe"
            ' becomes "cn=jdoe,dc=CORP,cn=admin", together with the password and Secure
            ' authentication. Without one, the process identity is used.
            If userName <> "" Then
                rootDSE.Username = GetUserNameinADORNTFormat(1, userName)
                rootDSE.Password = password
                rootDSE.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
            End If

            Try
                ' Unlike GetADGroupMembers, a naming context that cannot be read skips the search
                ' entirely and is logged further down. The second bind also switches from the GC
                ' provider to the LDAP provider.
                strBasePath = rootDSE.Properties("DefaultNamingContext").Value.ToString
                strLdapPath = "LDAP://" & GCName

                If strBasePath <> "" Then
                    If GCName <> "" Then
                        strLdapPath += "/"
                    End If

                    strLdapPath += strBasePath
                End If

                rootDSE = Nothing

                Try
                    rootDSE = New DirectoryEntry(strLdapPath)
                    If userName <> "" Then
                        rootDSE.Username = GetUserNameinADORNTFormat(1, userName)
                        rootDSE.Password = password
                        rootDSE.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
                    End If
                    Try
                        searchSubtree = New DirectorySearcher(rootDSE, strLdapFilter, arrLdapUserProps)
                        Try
                            Dim results As SearchResultCollection = Nothing
                            Try
                                results = searchSubtree.FindAll
                            Catch ex As Exception

                            End Try
                            If results.Count >= 1 Then
                                Try
                                    Dim currentUser As DirectoryEntry
                                    For Each result As SearchResult In results
                                        currentUser = result.GetDirectoryEntry()
                                        If isTraversal Then
                                            ' In VB a Nothing string equals "", so an attribute
                                            ' missing on one result leaves the output open for the
                                            ' next result. With several matches, the first
                                            ' non-empty value of each attribute wins.
                                            If firstName = "" Then
                                                firstName = currentUser.Properties("givenName").Value
                                            End If
                                            If lastName = "" Then
                                                lastName = currentUser.Properties("sn").Value
                                            End If
                                            If department = "" Then
                                                department = currentUser.Properties("department").Value
                                            End If
                                            If office = "" Then
                                                office = currentUser.Properties("physicalDeliveryOfficeName").Value
                                            End If
                                            If fullname = "" Then
                                                fullname = currentUser.Properties("displayName").Value
                                            End If

                                            If accountType = "" Then
                                                ' objectCategory is a DN such as
                                                ' "CN=Person,CN=Schema,CN=Configuration,DC=corp,DC=local".
                                                ' The part before the first comma is kept;
                                                ' "CN=Person" becomes "Person", "CN=Group" becomes
                                                ' "DomainGroup", and any other category keeps its
                                                ' "CN=..." text.
                                                accountType = currentUser.Properties("objectCategory").Value
                                                If accountType <> "" Then
                                                    accountType = accountType.Substring(0, accountType.IndexOf(","))
                                                    If accountType = "CN=Group" Then
                                                        accountType = "DomainGroup"
                                                    ElseIf accountType = "CN=Person" Then
                                                        accountType = "Person"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' This branch fills only the four values that the
                                            ' non-traversal property list asked for; firstName,
                                            ' lastName, department, office and accountType are
                                            ' left as they were.
                                            If fullname = "" Then
                                                fullname = currentUser.Properties("displayName").Value
                                            End If
                                            If name = "" Then
                                                name = currentUser.Properties("name").Value
                                            End If
                                            If designation = "" Then
                                                designation = currentUser.Properties("title").Value
                                            End If
                                            If companyname = "" Then
                                                companyname = currentUser.Properties("company").Value
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserPropertiesUsingLDAP()", "Error while retrieving properties", ex.Message, spuserName)
                                End Try
                            End If
                            results.Dispose()
                            results = Nothing
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserPropertiesUsingLDAP()", "Error in find of ads path to retrieve properties", ex.Message, strLdapPath)
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserPropertiesUsingLDAP()", "Error in search of ads path to retrieve properties", ex.Message, strLdapPath)
                    End Try
                    searchSubtree = Nothing
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserPropertiesUsingLDAP()", "Error in binding to ads path to retrieve properties", ex.Message, strLdapPath)
                End Try
                rootDSE = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserPropertiesUsingLDAP()", "Error in retrieving naming context", ex.Message, strLdapPath)
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserPropertiesUsingLDAP()", "Error in binding to ads path to retrieve naming context", ex.Message, strLdapPath)
        End Try
        rootDSE = Nothing

    End Sub

    ''' <summary>
    ''' Converts the sid value to the account name
    ''' </summary>
    ''' <param name="SID">Security identifier</param>
    ''' <param name="ServerName">Server Name</param>
    ''' <param name="strAccountName">Account Name</param>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <returns>Returns account name for the SID</returns>
    ''' <remarks></remarks>
    Public Function ConvertSIDToAccountName(ByVal SID As System.Security.Principal.SecurityIdentifier, ByVal ServerName As String, ByRef strAccountName As String, Optional ByRef strDomainName As String = "") As Boolean
        'looks up the account of the SID on the given server

        Dim strFullAccountName As String = ""
        ' Dim (100) gives 101 bytes, more than a binary SID occupies; GetBinaryForm writes the SID
        ' at offset 0, and LookupAccountSid resolves it against ServerName.
        Dim md5SIDBytes(100) As Byte
        Dim bRtnBool As Boolean
        Dim iRtn As Int16

        Try
            bRtnBool = False
            SID.GetBinaryForm(md5SIDBytes, 0)
            'Now we have the users SID interogate the system for the rest
            LookupAccountSid(ServerName, md5SIDBytes, strFullAccountName, Len(strFullAccountName), strDomainName, Len(strDomainName), iRtn)
            ' Both output buffers are preset to 255 spaces and their lengths passed as the buffer
            ' sizes. The API ends each result with Chr(0), and only the text before that character
            ' is kept below.
            strFullAccountName = StrDup(255, " ")
            strDomainName = StrDup(255, " ")
            If LookupAccountSid(ServerName, md5SIDBytes, strFullAccountName, Len(strFullAccountName), strDomainName, Len(strDomainName), iRtn) Then
                'Tidy the return from LookupAccountSid by finding the terminating Chr(0)
                strDomainName = Left(strDomainName, InStr(strDomainName, Chr(0)) - 1)
                strFullAccountName = Left(strFullAccountName, InStr(strFullAccountName, Chr(0)) - 1)
                ' A result with a domain becomes "CORP\jdoe". An account that comes back with an
                ' empty domain, as some built-in accounts do, is returned as the bare name.
                If Not String.IsNullOrEmpty(strDomainName) Then
                    strAccountName = strDomainName & "\" & strFullAccountName
                Else
                    strAccountName = strFullAccountName
                End If
                bRtnBool = True
            Else
                'error looking up the account in the domain or active Dir
                strAccountName = "Account Unknown(" + SID.Value + ")"
                bRtnBool = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ConvertSIDToAccountName()", ex.Message)
            bRtnBool = False
        Finally
            ' Assigning the function name in Finally sets the return value on every path,
            ' including after the Catch.
            ConvertSIDToAccountName = bRtnBool
        End Try

    End Function

    ''' <summary>
    ''' Gets group of object users for the given name of the ad group by executing traversal algorithm
    ''' </summary>
    ''' <param name="GCName">Name of Global Catalog</param>
    ''' <param name="userName">UserName</param>
    ''' <param name="password">Password</param>
    ''' <param name="groupName">Group Name</param>
    ''' <param name="sidValue">SID Value</param>
    ''' <param name="memberCollection">Represents the collection of members</param>
    ''' <param name="isDataTableRequired">Is Datatable required</param>
    ''' <param name="dTable">Datatable</param>
    ''' <param name="isDomainGroup">Is Domain Group</param>
    ''' <remarks>This function is the main function that gives the corresponding users of the particular group by traversing through the AD and SPgroups of members</remarks>
    Public Sub GetADGroupMembersTraversal(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal groupName As String, ByVal sidValue As String, ByRef memberCollection As List(Of String), _
                                          ByVal isDataTableRequired As Boolean, Optional ByRef dTable As DataTable = Nothing, Optional ByVal isDomainGroup As Boolean = False)

        ' Finds a group by name and collects each direct member's login name and attributes. It
        ' then calls itself with each member's short name, so nested groups are expanded. A member
        ' that is a plain user is found again by that call and, having no members, becomes a table
        ' row in the Else branch below.
        Dim rootDSE As DirectoryEntry = Nothing
        Dim groupSearch As DirectorySearcher = Nothing
        ' "CORP\Sales" is searched as "Sales" because the filter matches the name attribute, which
        ' holds no domain.
        If groupName.Contains("\") Then
            Dim index As Integer = groupName.IndexOf("\")
            groupName = groupName.Substring(index + 1)
        End If
        Dim firstName As String = ""
        Dim lastName As String = ""
        Dim department As String = ""
        Dim office As String = ""
        Dim strLDAPPath As String = ""
        Dim strBasePath As String = ""
        ' objectCategory is requested so each member can be tagged as a group or a person in the
        ' Account Type column.
        Dim arrLdapUserProps() As String = {"name", "member", "sAMAccountName", "givenName", "sn", "department", "physicalDeliveryOfficeName", "objectCategory"}
        Dim strLdapFilter As String = "(name=" + groupName + ")"
        Dim loginName As String = ""

        strLDAPPath = "GC://" & GCName
        If GCName <> "" Then
            strLDAPPath += "/"
        End If

        strLDAPPath += "RootDSE"

        Try
            ' As in GetADGroupMembers, a naming context that cannot be read is logged, and the
            ' search falls back to the bare catalog path.
            rootDSE = New DirectoryEntry(strLDAPPath)
            Try
                strBasePath = rootDSE.Properties("DefaultNamingContext").Value.ToString
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembersTraversal()", "Error in retrieving naming context", ex.Message, strLDAPPath)
            End Try

            strLDAPPath = "GC://" & GCName

            If strBasePath <> "" Then
                If GCName <> "" Then
                    strLDAPPath += "/"
                End If

                strLDAPPath += strBasePath
            End If

            rootDSE = Nothing

            Try
                rootDSE = New DirectoryEntry(strLDAPPath)
                Try
                    groupSearch = New DirectorySearcher(rootDSE, strLdapFilter, arrLdapUserProps, SearchScope.Subtree)
                    Try
                        Dim results As SearchResultCollection = groupSearch.FindAll
                        Dim member As String = ""
                        Dim objectCategory As String = ""
                        If results.Count >= 1 Then
                            For Each result As SearchResult In results
                                If result.Properties("member").Count >= 1 Then
                                    For Each memberValue As Object In result.Properties("member")
                                        Dim memberString As String = memberValue.ToString()
                                        Try
                                            rootDSE = Nothing
                                            ' Members are bound through the catalog here, unlike
                                            ' GetADGroupMembers, which uses LDAP. Attributes that
                                            ' come back empty are filled by the LDAP fallback
                                            ' below.
                                            strLDAPPath = "GC://" & GCName

                                            If GCName <> "" Then
                                                strLDAPPath += "/"
                                            End If

                                            strLDAPPath += memberString

                                            rootDSE = New DirectoryEntry(strLDAPPath)

                                            memberString = rootDSE.Name
                                            Dim sidByteArray As Byte() = DirectCast(rootDSE.Properties("objectSid").Value, Byte())
                                            ' The binary objectSid is wrapped in a
                                            ' SecurityIdentifier so that ConvertSIDToAccountName
                                            ' can produce the DOMAIN\name login. That login is
                                            ' used both as the table key and as the collection
                                            ' entry.
                                            Dim mySID As New System.Security.Principal.SecurityIdentifier(DirectCast(rootDSE.Properties("ObjectSid").Value, Byte()), 0)
                                            member = rootDSE.Properties("sAMAccountName").Value

                                            ' As in GetADGroupMembers, "CN=Jane Doe" is cut to
                                            ' "Jane Doe". This short name is both the Display Name
                                            ' value and the name searched by the recursive call.
                                            memberString = memberString.Substring(memberString.IndexOf("CN=") + 3, memberString.Length - 3)

                                            firstName = rootDSE.Properties("givenName").Value
                                            lastName = rootDSE.Properties("sn").Value
                                            department = rootDSE.Properties("department").Value
                                            office = rootDSE.Properties("physicalDeliveryOfficeName").Value

                                            objectCategory = rootDSE.Properties("objectCategory").Value
                                            ' "CN=Person,CN=Schema,..." is cut after the first
                                            ' "CN=" to "Person,CN=Schema,...". The loop below
                                            ' keeps only the first comma-separated piece,
                                            ' "Person"; it exits on its first pass, so it simply
                                            ' takes split(0).
                                            objectCategory = objectCategory.Substring(objectCategory.IndexOf("CN=") + 3, objectCategory.Length - 3)
                                            Dim split() As String = Nothing

                                            split = objectCategory.Split(","c)

                                            Dim ItemNumbers As Integer = split.Length - 1
                                            Dim i As Integer = 0
                                            Do While i <= ItemNumbers
                                                objectCategory = split(i)
                                                Exit Do
                                            Loop
                                            'We are checking the firstname, lastname, department and office properties of the member. If missed we are calling GetADUserPropertiesUsingLDAP() 
                                            'function for getting the values for those properties

                                            If department = "" Or office = "" Or firstName = "" Or lastName = "" Then
                                                Dim fullname As String = ""
                                                Dim name As String = ""
                                                Dim designation As String = ""
                                                Dim compny As String = ""
                                                Dim accountType As String = ""
                                                GetADUserPropertiesUsingLDAP(GCName, userName, password, memberString, "", fullname, name, designation, compny, True, department, office, firstName, lastName, False, accountType)
                                                firstName = firstName
                                                lastName = lastName
                                                department = department
                                                office = office
                                            End If

                                            Dim objMember As Security.Principal.SecurityIdentifier = Nothing
                                            Dim MemberTranslationType = GetType(System.Security.Principal.NTAccount)
                                            Try
                                                ' The same SID-string translation as in
                                                ' GetADGroupMembers, but a name that does not parse
                                                ' is ignored here without logging.
                                                objMember = New System.Security.Principal.SecurityIdentifier(memberString)

                                                If objMember.IsAccountSid() Then
                                                    memberString = objMember.Translate(MemberTranslationType).ToString
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            ' loginName receives the DOMAIN\name form, or "Account
                                            ' Unknown(...)" when the lookup fails.
                                            ConvertSIDToAccountName(mySID, GCName, loginName)

                                            MemberTranslationType = Nothing
                                            objMember = Nothing
                                            rootDSE = Nothing
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembersTraversal()", "Error in find of ads path to retrieve member properties", ex.Message, strLDAPPath)
                                        End Try

                                        ' member holds the sAMAccountName; only members that have
                                        ' one are added to the collection and the table.
                                        If member <> "" Then
                                            Try
                                                ' The collection is kept free of duplicates,
                                                ' ignoring case, so a user reached through two
                                                ' nested groups appears once.
                                                If Not memberCollection.Exists(Function(value As String) String.Equals(value, loginName, StringComparison.InvariantCultureIgnoreCase)) Then
                                                    memberCollection.Add(loginName)
                                                End If
                                            Catch ex As Exception

                                            End Try

                                            'If the group contains some users we need to add those users to the table is datatable is not null
                                            If isDataTableRequired AndAlso Not dTable.Rows.Contains(loginName) Then
                                                Dim dr As DataRow = dTable.NewRow()
                                                dr("Display Name") = memberString
                                                dr("First Name") = firstName
                                                dr("Last Name") = lastName
                                                dr("Login Name") = loginName
                                                dr("Department") = department
                                                dr("Office") = office
                                                Try
                                                    'Based on the object category find whether its group or not
                                                    dr("Account Type") = IIf(objectCategory = "Group", "DomainGroup", "Person")
                                                Catch ex As Exception

                                                End Try
                                                dTable.Rows.Add(dr)
                                                dr = Nothing
                                            End If
                                        End If

                                        'Below recursive call is required while we crawl the group of users to check for other groups within the collection of group
                                        'If it contains another sub-groups then we will check its member until we find the exact group of users
                                        If isDataTableRequired Then
                                            ' The member's short name becomes the next group name
                                            ' and the SID is left empty. Both calls share the same
                                            ' memberCollection and dTable with every level of the
                                            ' recursion and differ only in the isDataTableRequired
                                            ' flag they pass on.
                                            GetADGroupMembersTraversal(GCName, userName, password, memberString, "", memberCollection, True, dTable)
                                        Else
                                            GetADGroupMembersTraversal(GCName, userName, password, memberString, "", memberCollection, False, dTable)
                                        End If

                                    Next
                                Else
                                    ' Reached when the object found has no member values. That
                                    ' covers a user found by the recursive call as well as an
                                    ' empty group, and the object itself becomes the row.
                                    Dim adUser As DirectoryEntry = result.GetDirectoryEntry
                                    Dim memberString As String = ""

                                    firstName = adUser.Properties("givenName").Value
                                    lastName = adUser.Properties("sn").Value
                                    department = adUser.Properties("department").Value
                                    office = adUser.Properties("physicalDeliveryOfficeName").Value

                                    Try
                                        objectCategory = adUser.Properties("objectCategory").Value
                                        objectCategory = objectCategory.Substring(objectCategory.IndexOf("CN=") + 3, objectCategory.Length - 3)
                                    Catch ex As Exception
                                    End Try

                                    ' memberString, written to Display Name below, is filled only
                                    ' through this fallback's fullname output.
                                    If department = "" Or office = "" Or firstName = "" Or lastName = "" Then
                                        Dim name As String = ""
                                        Dim designation As String = ""
                                        Dim compny As String = ""
                                        Dim accountType As String = ""
                                        GetADUserPropertiesUsingLDAP(GCName, userName, password, groupName, "", memberString, name, designation, compny, True, department, office, firstName, lastName, False, accountType)
                                        firstName = firstName
                                        lastName = lastName
                                        department = department
                                        office = office
                                    End If

                                    Dim MemberTranslationType = GetType(System.Security.Principal.NTAccount)
                                    Dim sidByteArray As Byte() = DirectCast(adUser.Properties("objectSid").Value, Byte())
                                    Dim mySID As New System.Security.Principal.SecurityIdentifier(DirectCast(adUser.Properties("ObjectSid").Value, Byte()), 0)
                                    member = adUser.Properties("sAMAccountName").Value

                                    ConvertSIDToAccountName(mySID, GCName, loginName)

                                    ' The same primary-key check as above keeps a user who is
                                    ' reached along several paths to a single row.
                                    If isDataTableRequired AndAlso Not dTable.Rows.Contains(loginName) Then
                                        Dim objDataRow As DataRow
                                        objDataRow = dTable.NewRow()
                                        objDataRow("Display Name") = memberString
                                        objDataRow("First Name") = firstName
                                        objDataRow("Last Name") = lastName
                                        objDataRow("Login Name") = loginName
                                        objDataRow("Department") = department
                                        objDataRow("Office") = office
                                        Try
                                            objDataRow("Account Type") = IIf(objectCategory = "Group", "DomainGroup", "Person")
                                        Catch ex As Exception

                                        End Try
                                        dTable.Rows.Add(objDataRow)
                                        objDataRow = Nothing
                                    End If
                                End If
                            Next
                        End If
                        results.Dispose()
                        results = Nothing
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembersTraversal()", "Error in find of ads path to retrieve properties", ex.Message, strLDAPPath)
                    End Try
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembersTraversal()", "Error in search of ads path to retrieve properties", ex.Message, strLDAPPath)
                End Try
                groupSearch = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembersTraversal()", "Error in binding to ads path to retrieve properties", ex.Message, strLDAPPath)
            End Try
            rootDSE = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADGroupMembersTraversal()", "Error in binding to ads path to retrieve naming context", ex.Message, strLDAPPath)
        End Try
        rootDSE = Nothing

    End Sub


    ''' <summary>
    ''' Checks whether the Directory Service Naming Context is Obtained or not
    ''' </summary>
    ''' <param name="gcname">GC Name</param>
    ''' <param name="userName">User Name</param>
    ''' <param name="password">Password</param>
    ''' <param name="callingFunction">Calling Function</param>
    ''' <returns>Returns true or false for whether its valid or not</returns>
    ''' <remarks></remarks>
    Public Function IsDirectoryServiceNamingContextValid(ByVal gcname As String, ByVal userName As String, ByVal password As String, ByVal callingFunction As String) As Boolean
        Try
            Dim strLdapPath As String = ""
            Dim rootDSE As DirectoryEntry = Nothing
            strLdapPath = "GC://" & gcname
            If gcname <> "" Then
                strLdapPath += "/"
            End If

            strLdapPath += "RootDSE"
            rootDSE = New DirectoryEntry(strLdapPath)
            Try
                ' The value is read only to raise an error when no naming context is available;
                ' ToString on a missing value throws.
                rootDSE.Properties("DefaultNamingContext").Value.ToString()
                Return True
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsDirectoryServiceNamingContextValid()", "Error in retrieving naming context", ex.Message, strLdapPath & " - Calling Function - " & callingFunction)
                Return False
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsDirectoryServiceNamingContextValid()", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gets the month name
    ''' </summary>
    ''' <param name="Monthvalue">Month value based on which the name of the month is selected</param>
    ''' <returns>Returns the month name</returns>
    ''' <remarks></remarks>
    Public Function SelectMonthName(ByVal Monthvalue As String) As String
        ' Only the two-digit strings "01" to "12" match; "1", "13" or Nothing give the empty
        ' string. Each name ends in a space, so "03" gives "March ".
        Dim strMonthName As String = System.String.Empty
        Select Case Monthvalue
            Case "01"
                strMonthName = "January "
            Case "02"
                strMonthName = "February "
            Case "03"
                strMonthName = "March "
            Case "04"
                strMonthName = "April "
            Case "05"
                strMonthName = "May "
            Case "06"
                strMonthName = "June "
            Case "07"
                strMonthName = "July "
            Case "08"
                strMonthName = "August "
            Case "09"
                strMonthName = "September "
            Case "10"
                strMonthName = "October "
            Case "11"
                strMonthName = "November "
            Case "12"
                strMonthName = "December "
        End Select

        Return strMonthName
    End Function

    ''' <summary>
    ''' Opens the query to get the datatable based on the query 
    ''' </summary>
    ''' <param name="query">query</param>
    ''' <param name="objCn">Sql connection object</param>
    ''' <param name="callingFunction">Calling Function</param>
    ''' <param name="Success">Success</param>
    ''' <returns>Returns the datatable</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenQuery(ByVal query As String, ByRef objCn As SqlConnection, Optional ByVal callingFunction As String = "", Optional ByRef Success As Boolean = False) As System.Data.DataTable
        ' A closed connection is opened here and left open for the caller. When objCn is Nothing
        ' the table comes back empty and Success is not touched, so the caller's variable keeps
        ' whatever it held.
        Dim datatable As DataTable = New DataTable()
        Dim dataAdapter As SqlDataAdapter = Nothing
        Try
            If Not objCn Is Nothing Then
                If Not (objCn.State = ConnectionState.Open) Then
                    objCn.Open()
                End If
                ' The query text runs exactly as passed; callingFunction appears only in the log
                ' entry.
                dataAdapter = New SqlDataAdapter(query, objCn)
                dataAdapter.Fill(datatable)
                Success = True
            End If
        Catch ex As Exception
            ' The table is returned even after a failure, so callers must check Success rather
            ' than the row count to tell an empty result from an error.
            Success = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "OpenQuery()", ex.Message & " - " & query, "Calling Function-" & callingFunction)
        Finally
            If Not (dataAdapter Is Nothing) Then
                dataAdapter.Dispose()
                dataAdapter = Nothing
            End If
        End Try
        Return datatable
    End Function

#Region "Site Usage Functions"
    ''' <summary>
    ''' Gets first date of change log
    ''' </summary>
    ''' <param name="list">SPList object</param>
    ''' <returns>Returns the first date of the change log</returns>
    ''' <remarks></remarks>
    Public Function GetFirstDateOfChangeLog(ByVal list As SPList) As DateTime
        ' SPChangeQuery(True, True) selects every object type and every change type, so the first
        ' change of any kind in the list's log is used. An error or an empty log gives
        ' DateTime.MinValue.
        Try
            'Get the first from spweb changes collection - it would be the first date from which change log is enabled

            Dim query As SPChangeQuery = New SPChangeQuery(True, True)
            Dim changeCollection As SPChangeCollection = list.GetChanges(query)
            Return GetFirstChangeTime(changeCollection)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetFirstDateOfChangeLog()", "Unable to get token for " + list.Title.ToString(), ex.Message)
        End Try

        Return DateTime.MinValue

    End Function

    ''' <summary>
    ''' Gets first date of change log
    ''' </summary>
    ''' <param name="web">SPWeb object</param>
    ''' <returns>Returns the first date of the change log</returns>
    ''' <remarks></remarks>
    Public Function GetFirstDateOfChangeLog(ByVal web As SPWeb) As DateTime
        ' Same as the list overload but over the web's change log; the log message names the web
        ' by Name rather than by Title.
        Try
            'Get the first from spweb changes collection - it would be the first date from which change log is enabled

            Dim query As SPChangeQuery = New SPChangeQuery(True, True)
            Dim changeCollection As SPChangeCollection = web.GetChanges(query)
            Return GetFirstChangeTime(changeCollection)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetFirstDateOfChangeLog()", "Unable to get token for " + web.Name.ToString(), ex.Message)
        End Try

        Return DateTime.MinValue

    End Function

    ''' <summary>
    ''' Gets the first change time
    ''' </summary>
    ''' <param name="changes">SPChangeCollection objects</param>
    ''' <returns>Returns the first change time</returns>
    ''' <remarks></remarks>
    Public Function GetFirstChangeTime(ByVal changes As SPChangeCollection) As DateTime
        Try
            If Not changes Is Nothing AndAlso changes.Count > 0 Then
                ' The change token text is split on semicolons, and its fourth field (index 3) is
                ' read as a tick count, so "a;b;c;T;d" gives New DateTime(T). Only the first entry
                ' of the collection is examined.
                Dim strTokens As String() = changes(0).ChangeToken.ToString().Split(New Char() {";"c})
                Return New DateTime(Convert.ToInt64(strTokens(3)))
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetFirstChangeTime", ex.Message)
        End Try

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Catalog templates and template number 212 are ruled out first. After that, a list counts as
    ''' a library when its template is DocumentLibrary, XMLForm or PictureLibrary, or when its
    ''' runtime type name contains SPDocumentLibrary or SPPictureLibrary. InStr returns a position,
    ''' and any non-zero position counts as True.
    ''' </summary>
    Public Function IsLibrary(ByVal list As SPList) As Boolean
        Try
            If list.BaseTemplate = SPListTemplateType.ListTemplateCatalog Or list.BaseTemplate = SPListTemplateType.WebPartCatalog Or list.BaseTemplate = SPListTemplateType.WebTemplateCatalog Then
                Return False
            ElseIf CInt(list.BaseTemplate) = 212 Then
                Return (False)
            ElseIf (list.BaseTemplate = SPListTemplateType.DocumentLibrary Or list.BaseTemplate = SPListTemplateType.XMLForm) Or InStr(list.GetType().ToString(), "SPDocumentLibrary") Or list.BaseTemplate = SPListTemplateType.PictureLibrary Or InStr(list.GetType().ToString(), "SPPictureLibrary") Then
                Return True
            Else
                Return (False)
            End If
        Catch ex As Exception
            ' On an exception the list title is logged, and the function ends without a Return,
            ' giving False.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsLibrary()", list.Title)
        End Try

    End Function

    ''' <summary>
    ''' Returns the library name of the internal name, if the list is a library
    ''' </summary>
    ''' <param name="list">SP List object</param>
    ''' <returns>Returns the library name</returns>
    ''' <remarks></remarks>
    Public Function GetListInternalName(ByVal list As SPList) As String
        Dim libraryName As String = ""
        Try
            'Picture library is a custom list with user defined type/SPListTemplateType.GenericList/100, we can't limit
            'the report only for documentlibrary and pictureLibrary, need to retreive items from the custom list that 
            'represents PictureLibrary(PictureLibrary's a/c to definition is list that contains picture)
            'As of now there is no way to differentiate custom 
            'doc library from pic lib so for this one empty check is used for defaultViewUrl property
            If list.DefaultViewUrl <> "" Then
                libraryName = list.DefaultViewUrl
                ' InStrRev finds the last slash, and Mid keeps everything before it.
                libraryName = Mid(libraryName, 1, InStrRev(libraryName, "/") - 1)
                'DefaultViewURL seems to filter None content internal items like forms, so There are substantially large number of forms under the url of the list
                'forms are picked up as items for the list-thanks to camlreturns-the following code helps to filtering out items
                Dim itemInForms As String = libraryName & "/"
                ' The appended "/" makes the test match only a whole trailing "Forms" segment, not
                ' a folder name that merely ends in "Forms".
                If (itemInForms.EndsWith("/Forms/")) Then
                    libraryName = Mid(libraryName, 1, InStrRev(libraryName, "/") - 1)
                End If
                libraryName = Mid(libraryName, InStrRev(libraryName, "/") + 1)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetListInternalName()", list.RootFolder.Url, ex.Message)
        End Try
        Return libraryName
    End Function

    ''' <summary>
    ''' Adds one for the folder and recurses into its subfolders. A folder named Forms, _t or _w,
    ''' trimmed and in any case, is skipped together with everything below it. Starting from 0, a
    ''' root with subfolders A (holding A1), B and Forms gives 4.
    ''' </summary>
    Public Sub GetFolderCount(ByVal folder As SPFolder, ByRef folderCount As Integer)
        Try
            If folder.Name.ToString().Trim().ToUpper() <> "FORMS" And folder.Name.ToString().Trim().ToUpper() <> "_T" And folder.Name.ToString().Trim().ToUpper() <> "_W" Then
                folderCount = folderCount + 1
                Dim oFolders As SPFolderCollection = folder.SubFolders
                Dim oFolder As SPFolder
                If (Not IsNothing(oFolders)) Then
                    For Each oFolder In oFolders
                        GetFolderCount(oFolder, folderCount)
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetFolderCount()", folder.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Counts every folder visited, Forms included, and adds each file's TotalLength and each entry
    ''' of its Versions divided by 1024. Each term is formatted with "#.00" and converted back, so
    ''' it is rounded to two decimals before being added: 1536 bytes adds 1.5 and 100 bytes adds
    ''' 0.1.
    ''' </summary>
    Public Sub GetListSize(ByVal folder As SPFolder, ByRef folderCount As Long, ByRef listSize As Double)
        Try
            Dim file As SPFile
            folderCount = folderCount + 1
            'Folder Files
            For Each file In folder.Files
                listSize = listSize + Format(file.TotalLength / 1024, "#.00")
                Dim i As Integer
                For i = 0 To file.Versions.Count - 1
                    listSize = listSize + Format(file.Versions(i).Size / 1024, "#.00")
                Next

            Next

            'Folder SubFolders
            Dim subFolder As SPFolder

            For Each subFolder In folder.SubFolders
                GetListSize(subFolder, folderCount, listSize)
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetListSize()", folder.Name)
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' The listed types are never reported. Calculated and User fields are accepted even when
    ''' read-only or hidden; any other type only when it is neither. VB evaluates Not and And before
    ''' Or, so the test reads Calculated Or User Or (Not ReadOnly And Not Hidden). A field that
    ''' fails it reaches the end and gives False.
    ''' </summary>
    Public Function IsProperField(ByVal Field As SPField) As Boolean
        Try
            Select Case Field.Type
                Case SPFieldType.Invalid, SPFieldType.Integer, SPFieldType.Counter, SPFieldType.Computed, SPFieldType.Threading, SPFieldType.Guid, SPFieldType.GridChoice, SPFieldType.File, SPFieldType.Attachments, SPFieldType.ModStat, SPFieldType.Error
                    Return (False)
                Case Else
                    If Field.Type = SPFieldType.Calculated Or Field.Type = SPFieldType.User Or Not Field.ReadOnlyField And Not Field.Hidden Then
                        Return (True)
                    End If
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsProperField()", ex.Message)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Measures only this web, without its sub-sites, through the content database query. A
    ''' positive result is rounded to two decimals, so 12.3456 becomes 12.35. A zero, negative or
    ''' failed measurement reaches the end without a Return and gives 0.
    ''' </summary>
    Public Function GetWebSiteSize(ByVal web As SPWeb) As Double
        Dim tSize As Decimal = Nothing
        Dim roundValue As Decimal = Nothing
        tSize = GetWebSizeFromContentDatabase(web, False)

        If tSize > 0 Then
            roundValue = tSize
            If roundValue > 0 Then
                roundValue = Decimal.Round(roundValue, 2)
            End If
            Return roundValue
        End If

    End Function

    ''' <summary>
    ''' Gets the AD group members of the particular AD group
    ''' </summary>
    ''' <param name="user">SPUser object</param>
    ''' <param name="directoryServerName">Directory Server Name</param>
    ''' <param name="memberCollection">Represents the member collection object</param>
    ''' <returns>Returns the account type of the particular user</returns>
    ''' <remarks></remarks>
    Public Function GetAccountType(ByVal user As SPUser, ByVal directoryServerName As String, ByRef memberCollection As List(Of String)) As String
        ' Domain groups report "AD group" and, when a directory server is given, have their
        ' members appended to memberCollection; every other SPUser reports "User". accountType is
        ' set before the lookup, so a failure while parsing the XML or querying the directory is
        ' logged and still returns "AD group".
        Dim accountType As String = ""
        Try
            If (user.IsDomainGroup) Then
                accountType = "AD group"
                Dim userName As String = ""
                Dim password As String = ""

                ' for domain users and groups we need to check xml or loginname to get the sid
                If (directoryServerName <> "") Then
                    Dim sid As String

                    Dim xmlAcoountDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()

                    xmlAcoountDoc.LoadXml(user.Xml)
                    If (xmlAcoountDoc Is Nothing) Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetAccountType()", "Error in loading xml data")
                    Else

                        ' The SID is read from the Sid attribute of the first element in user.Xml;
                        ' a missing attribute throws and is logged. When the attribute is empty,
                        ' the second "|"-separated segment of LoginName is used instead, so "a|b"
                        ' yields "b".
                        sid = xmlAcoountDoc.FirstChild.Attributes("Sid").Value.ToString()
                        If String.IsNullOrEmpty(sid) Then
                            ' incase of user.Xml is empty Item("Sid") fails to retun a value so 
                            ' instaed of User.Xml parsing we have retrieved sid from user.LoginName
                            sid = user.LoginName.Split("|"c)(1)
                        End If

                        ' in ROlE report if the DomainGroup specified to crawl for all users
                        ' in this case we cannot get the all users based in higher level dommain group
                        ' so we are using groupName(user.Name) calling function to get all the users, even AD it self has user under system group
                        ' so once users are queried from DB now to get the users in ALL{user.Name} groups
                        ' data from sub site reporst need to consider
                        ' this is the limitation in DB MIning approach
                        GetADGroupMembers(directoryServerName, userName, password, user.Name, sid, memberCollection)
                    End If

                    xmlAcoountDoc = Nothing
                End If
            Else
                accountType = "User"
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetAccountType()", ex.Message & " - " & user.Name)
        End Try
        Return accountType
    End Function
    Public Shared Function GetSharePointLocaleID(ByRef localeId As Integer) As Boolean
        Try
            ' The farm's global server language LCID is returned through localeId. On failure
            ' localeId is reset to 0, and False tells the caller not to use it.
            localeId = SPRegionalSettings.GlobalServerLanguage.LCID
            Return True
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSharePointLocaleID()", ex.Message)
            localeId = 0
            Return False
        End Try
    End Function
#Region "Get SPChanges Description"

    ''' <summary>
    ''' Gets the object of the changes
    ''' </summary>
    ''' <param name="web">SPWeb object</param>
    ''' <param name="change">SPChange object that represents the changeSet</param>
    ''' <param name="list">SP List object </param>
    ''' <param name="objectName">Object Name</param>
    ''' <param name="objectURL">Object URL</param>
    ''' <param name="ModifiedBy">ModiFied By user name</param>
    ''' <param name="transaction">Transaction value type</param>
    ''' <remarks></remarks>
    Public Sub GetSPChangesDescription(ByVal web As SPWeb, ByVal change As SPChange, ByVal list As SPList, ByRef objectName As String, ByRef objectURL As String, ByRef ModifiedBy As String, ByRef transaction As String)
        ' transaction is set first from the change's runtime type name and ChangeType. objectName,
        ' objectURL and ModifiedBy are written only by the branch for that type and only in the
        ' cases it handles, so the caller's earlier values survive otherwise and must be reset by
        ' the caller between changes.
        Try
            Dim sChangeObjectType As String = ""

            Dim spchangeItem As SPChangeItem = Nothing
            Dim spchangeFile As SPChangeFile = Nothing
            Dim spchangeFolder As SPChangeFolder = Nothing
            Dim spchangeAlert As SPChangeAlert = Nothing
            Dim spchangeField As SPChangeField = Nothing
            Dim spchangeView As SPChangeView = Nothing
            Dim spchangeGroup As SPChangeGroup = Nothing
            Dim spchangeUser As SPChangeUser = Nothing
            Dim spcontentType As SPChangeContentType = Nothing

            Dim spchangeType As SPChangeType = change.ChangeType
            spchangeType.ToString()
            ' Dispatch uses the full type name string, so only these exact SharePoint classes are
            ' recognized. Any other class leaves the outputs untouched, and transaction becomes
            ' "".
            sChangeObjectType = change.[GetType]().ToString()
            transaction = GetActivityDescription(sChangeObjectType, change.ChangeType)
            Select Case sChangeObjectType
                Case "Microsoft.SharePoint.SPChangeWeb"
                    Try
                        ' For a web change only creation yields a user, the web's author; updates
                        ' and deletions leave ModifiedBy as it was.
                        If change.ChangeType = SPChangeType.Add Then
                            ModifiedBy = web.Author.LoginName
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeWeb ", web.Url, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeList"

                    Try
                        ' A list addition reports the list author; every other list change reports
                        ' the vti_modifiedby property of the list's root folder.
                        If change.ChangeType = SPChangeType.Add Then
                            ModifiedBy = list.Author.LoginName
                        Else
                            ModifiedBy = list.RootFolder.Properties("vti_modifiedby")
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeList ", list.ParentWebUrl, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeItem"

                    Try
                        spchangeItem = DirectCast(change, SPChangeItem)

                        ' Deleted items can no longer be fetched, so GetItemById is skipped for
                        ' them and only transaction is reported.
                        If change.ChangeType <> SPChangeType.Delete Then
                            Dim tempitem As SPListItem = list.GetItemById(spchangeItem.Id)
                            objectName = tempitem.Name
                            objectURL = tempitem.Url
                            If change.ChangeType = SPChangeType.Add Then
                                ' Author and Editor values look like "12;#Jane Doe", and Mid from
                                ' the character after "#" yields "Jane Doe". A value with no "#"
                                ' is returned whole, because InStr then gives 0.
                                ModifiedBy = Mid((tempitem("Author")).ToString, InStr((tempitem("Author")).ToString, "#") + 1)
                            Else
                                ModifiedBy = Mid((tempitem("Editor")).ToString, InStr((tempitem("Editor")).ToString, "#") + 1)
                            End If
                            tempitem = Nothing
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeItem ", spchangeItem.Id.ToString(), ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeFile"

                    Try
                        spchangeFile = DirectCast(change, SPChangeFile)
                        ' The file is fetched from the web by its UniqueId. A deletion sets no
                        ' name, URL or user; an addition reports the author, and other changes
                        ' report ModifiedBy.
                        Dim File As SPFile = web.GetFile(spchangeFile.UniqueId)
                        If Not File Is Nothing Then
                            If change.ChangeType <> SPChangeType.Delete Then
                                objectName = File.Name
                                objectURL = File.Url
                            End If

                            If change.ChangeType = SPChangeType.Add Then
                                ModifiedBy = File.Author.LoginName
                            ElseIf change.ChangeType <> SPChangeType.Delete Then
                                ModifiedBy = File.ModifiedBy.LoginName
                            End If
                        End If

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeFile ", web.Url, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeFolder"

                    Try
                        spchangeFolder = DirectCast(change, SPChangeFolder)
                        ' Folders fill name and URL for every change type, deletion included. The
                        ' creator is parsed from the folder item's Author field and later changes
                        ' from vti_modifiedby, both cut after "#" as for items.
                        Dim folder As SPFolder = web.GetFolder(spchangeFolder.UniqueId)
                        If Not folder Is Nothing Then
                            objectName = folder.Name
                            objectURL = folder.Url
                            If change.ChangeType = SPChangeType.Add Then
                                ModifiedBy = Mid((folder.Item("Author")).ToString, InStr((folder.Item("Author")).ToString, "#") + 1)
                            Else
                                ModifiedBy = Mid((folder.Properties("vti_modifiedby")).ToString, InStr((folder.Properties("vti_modifiedby")).ToString, "#") + 1)
                            End If

                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeFolder ", web.Url, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeField"
                    Try
                        spchangeField = DirectCast(change, SPChangeField)

                        ' Only columns held in web.Fields can be found; a column that is not in
                        ' that collection raises an error, which is logged.
                        Dim Field As SPField = web.Fields(spchangeField.Id)
                        objectName = Field.Title

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeField ", web.Url, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeAlert"
                    Try
                        spchangeAlert = DirectCast(change, SPChangeAlert)
                        ' Alerts are looked up in the list's parent web, so this branch needs a
                        ' list that is not Nothing.
                        Dim alert As SPAlert = list.ParentWeb.Alerts(spchangeAlert.Id)
                        If Not alert Is Nothing Then
                            objectName = alert.Title
                            objectName = alert.Item.Name
                            objectURL = alert.Item.Url
                            ModifiedBy = alert.User.LoginName
                        End If

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeAlert ", list.ParentWebUrl, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeView"
                    Try
                        spchangeView = DirectCast(change, SPChangeView)
                        ' Views are resolved in the given list, and ModifiedBy comes from the
                        ' list's root folder, as for list updates.
                        Dim view As SPView = list.Views(spchangeView.Id)
                        objectName = view.Title
                        objectURL = view.Url
                        ModifiedBy = list.RootFolder.Properties("vti_modifiedby")
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeView ", list.ParentWebUrl, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeUser"
                    Try
                        spchangeUser = DirectCast(change, SPChangeUser)
                        ' For user changes, the affected account's login name goes into
                        ' objectName, not into ModifiedBy.
                        objectName = web.SiteUsers(spchangeUser.Id).LoginName
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeUser ", web.Url, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeContentType"
                    Try
                        spcontentType = DirectCast(change, SPChangeContentType)
                        Dim contentType As SPContentType = web.ContentTypes(spcontentType.Id)
                        objectName = contentType.Name
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeContentType ", web.Url, ex.Message)
                    End Try

                Case "Microsoft.SharePoint.SPChangeGroup"
                    Try
                        spchangeGroup = DirectCast(change, SPChangeGroup)
                        Dim group As SPGroup = web.Groups(spchangeGroup.Id)
                        objectName = group.Name
                        ' The group owner's ID is looked up in SiteUsers to obtain its login name.
                        ModifiedBy = web.SiteUsers(group.Owner.ID).LoginName
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeGroup ", web.Url, ex.Message)
                    End Try


            End Select

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", web.Url, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks through the web application's timer jobs for the one named "job-change-log-expiration"
    ''' and stops at the first match. If no job has that name, every output keeps its incoming
    ''' value.
    ''' </summary>
    Public Sub GetLastRunTimeOfChangeLogJob(ByVal webUrl As String, ByRef lastRunTime As DateTime, ByRef isJobNeverRunYet As Boolean, Optional ByVal addRetentionPeriod As Boolean = False, Optional ByRef startTimeBasedOnlastRunTime As DateTime = Nothing)
        Dim webApp As SPWebApplication
        Dim jobDef As SPJobDefinitionCollection
        Try

            webApp = Nothing
            jobDef = Nothing
            Using oSPSiteCollection As SPSite = New SPSite(webUrl)
                If (oSPSiteCollection IsNot Nothing) Then
                    webApp = oSPSiteCollection.WebApplication
                    If webApp IsNot Nothing Then
                        jobDef = webApp.JobDefinitions
                        If (jobDef IsNot Nothing) And jobDef.Count > 0 Then
                            For Each spjobDefinition As SPJobDefinition In jobDef
                                If spjobDefinition.Name = "job-change-log-expiration" Then
                                    lastRunTime = spjobDefinition.LastRunTime
                                    ' A LastRunTime equal to Nothing, that is DateTime.MinValue,
                                    ' means the job has never run. The start time then falls back
                                    ' to the creation time of the web that webUrl points to.
                                    If lastRunTime = Nothing Then
                                        isJobNeverRunYet = True
                                        Using oSPWebCollection As SPWeb = oSPSiteCollection.OpenWeb()
                                            If oSPWebCollection IsNot Nothing Then
                                                startTimeBasedOnlastRunTime = oSPWebCollection.Created
                                            End If
                                        End Using
                                    Else
                                        isJobNeverRunYet = False

                                        ' With addRetentionPeriod, enabled expiration puts the
                                        ' start one retention period before the last run, so a
                                        ' 60-day retention gives 60 days before it; disabled
                                        ' expiration falls back to the web's creation time.
                                        ' Without addRetentionPeriod, startTimeBasedOnlastRunTime
                                        ' is left as passed.
                                        If addRetentionPeriod Then
                                            If webApp.ChangeLogExpirationEnabled Then
                                                If (IsDate(lastRunTime.Subtract(webApp.ChangeLogRetentionPeriod))) Then
                                                    startTimeBasedOnlastRunTime = lastRunTime.Subtract(webApp.ChangeLogRetentionPeriod)
                                                End If
                                            Else
                                                Using oSPWebCollection As SPWeb = oSPSiteCollection.OpenWeb()
                                                    If oSPWebCollection IsNot Nothing Then
                                                        startTimeBasedOnlastRunTime = oSPWebCollection.Created
                                                    End If
                                                End Using
                                            End If
                                        End If

                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetLastRunTimeOfChangeLogJob()", ex.Message)
        End Try


    End Sub

#End Region

    ''' <summary>
    ''' Gets the activity description for the corresponding changeObject and ChangeType. 
    ''' </summary>
    ''' <param name="changeObject">ChangeObject</param>
    ''' <param name="changetype">Type of the change</param>
    ''' <returns>Returns the correct description as opposted by the changeObject and ChangeType</returns>
    ''' <remarks></remarks>
    Public Function GetActivityDescription(ByVal changeObject As String, ByVal changetype As SPChangeType) As String
        ' Routes by the change's full type name; views share the list texts, and an unrecognized
        ' type returns the empty string.
        Dim strReturn As String = ""
        Select Case changeObject
            Case "Microsoft.SharePoint.SPChangeWeb"
                strReturn = GetSPWebActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeList"
                strReturn = GetSPListActivityDescription(changetype)
            Case "Microsoft.SharePoint.SPChangeItem"
                strReturn = GetSPListItemActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeFile"
                strReturn = GetSPFileActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeFolder"
                strReturn = GetSPFolderActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeField"
                strReturn = GetSPFieldActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeAlert"
                strReturn = GetSPAlertActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeView"
                strReturn = GetSPListActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeUser"
                strReturn = GetSPUserActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeContentType"
                strReturn = GetSPContentTypeActivityDescription(changetype)

            Case "Microsoft.SharePoint.SPChangeGroup"
                strReturn = GetSPGroupActivityDescription(changetype)

        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' Change types with a fixed sentence return it. The others append the enum name to the prefix,
    ''' so MemberAdd gives "Manage SharePoint site - MemberAdd", and an unlisted change type returns
    ''' the bare prefix.
    ''' </summary>
    Private Function GetSPWebActivityDescription(ByVal changetype As SPChangeType) As String
        Dim strReturn As String = ""
        strReturn = "Manage SharePoint site - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = "A SharePoint site is created"
            Case SPChangeType.AssignmentAdd
                strReturn = "A Role Assignment is added to SharePoint site"
            Case SPChangeType.AssignmentDelete
                strReturn = "A Role Assignment is deleted to SharePoint site"
            Case SPChangeType.Delete
                strReturn = "A SharePoint site is deleted"
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = "SharePoint site is restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = "Permisssion level is added to SharePoint site"
            Case SPChangeType.RoleDelete
                strReturn = "Permisssion level is deleted from SharePoint site"
            Case SPChangeType.RoleUpdate
                strReturn = "Permisssion level is updated from SharePoint site"
            Case SPChangeType.SystemUpdate
                strReturn = "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = "SharePoint site is updated"

        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' Gets the SP List Activity description
    ''' </summary>
    ''' <param name="changetype">changetype</param>
    ''' <returns>Returns the SPlist Activity Description</returns>
    ''' <remarks></remarks>
    Public Function GetSPListActivityDescription(ByVal changetype As SPChangeType) As String
        ' Same scheme as the web texts with the prefix "Manage list - ". Role changes here use the
        ' enum name, so RoleAdd gives "Manage list - RoleAdd".
        Dim strReturn As String = ""

        strReturn = "Manage list - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = "List is added"
            Case SPChangeType.AssignmentAdd
                strReturn = "A Role Assignment is added to list"
            Case SPChangeType.AssignmentDelete
                strReturn = "A Role Assignment is deleted from list"
            Case SPChangeType.Delete
                strReturn = "List is deleted"
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = "List is restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = "List is updated"

        End Select
        Return strReturn

    End Function


    ''' <summary>
    ''' Gets the SP List Item activity description
    ''' </summary>
    ''' <param name="changetype">change type</param>
    ''' <returns>Returns the List Item activity description</returns>
    ''' <remarks></remarks>
    Public Function GetSPListItemActivityDescription(ByVal changetype As SPChangeType) As String
        ' "List item - " is used for the enum-name cases, and Case Else returns "List is updated",
        ' so this function never returns the bare prefix.
        Dim strReturn As String = ""

        strReturn = "List Item - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = "List item is added"
            Case SPChangeType.AssignmentAdd
                strReturn = "A Role Assignment is added to list item"
            Case SPChangeType.AssignmentDelete
                strReturn = "A Role Assignment is deleted from list item."
            Case SPChangeType.Delete
                strReturn = "List item is deleted"
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = "List item is renamed"
            Case SPChangeType.Restore
                strReturn = "List item is restored from a backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = "List item modification executed by the system"
            Case SPChangeType.Update
                strReturn = "List item is updated"
            Case Else
                strReturn = "List is updated"

        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' Gets the activity description of the particular SP file
    ''' </summary>
    ''' <param name="changetype">Represents the changetype of the file</param>
    ''' <returns>Returns the file activity description</returns>
    ''' <remarks></remarks>
    Public Function GetSPFileActivityDescription(ByVal changetype As SPChangeType) As String
        ' Add, Delete and Update are worded as attachment events, and Restore gives "File -
        ' Restored from backup". The other listed types give "File - " plus the enum name, and an
        ' unlisted type gives the bare "File - ".
        Dim strReturn As String = ""

        strReturn = "File - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = "Attachment is added"
            Case SPChangeType.AssignmentAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Delete
                strReturn = "Attachment is deleted"
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = strReturn & "Restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = "Attachment is updated"

        End Select
        Return strReturn
    End Function


    ''' <summary>
    ''' Gets the activity description of the particular SP folder
    ''' </summary>
    ''' <param name="changetype">Represents the changetype of the folder</param>
    ''' <returns>Returns the folder activity description</returns>
    ''' <remarks></remarks>
    Public Function GetSPFolderActivityDescription(ByVal changetype As SPChangeType) As String
        ' Every listed type gives "Folder - " plus either the enum name or, for Restore and
        ' SystemUpdate, a fixed phrase, as in "Folder - Add" or "Folder - Modification executed by
        ' the system".
        Dim strReturn As String = ""
        strReturn = "Folder - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Delete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = strReturn & "Restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = strReturn & "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = strReturn & changetype.ToString()

        End Select
        Return strReturn
    End Function


    ''' <summary>
    ''' Gets the activity description of the particular SP Field
    ''' </summary>
    ''' <param name="changetype">Represents the changetype of the field</param>
    ''' <returns>Returns the field activity description</returns>
    ''' <remarks></remarks>
    Public Function GetSPFieldActivityDescription(ByVal changetype As SPChangeType) As String
        ' Add, Delete and Update are worded as site-column events, and Restore gives "Site column
        ' - Restored from backup". The other listed types give "Site column - " plus the enum
        ' name.
        Dim strReturn As String = ""

        strReturn = "Site column - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = "Site column is created"
            Case SPChangeType.AssignmentAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Delete
                strReturn = "Site column is deleted"
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = strReturn & "Restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = "Site column is updated"

        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' True only when at least one binding exists and every binding of every role assignment has
    ''' the role definition Id held in id. The first binding with another Id returns False at once,
    ''' and an empty collection or an error also gives False.
    ''' </summary>
    Public Function DoesSPHasLimitedAccessRoles(ByVal roleAssignCol As SPRoleAssignmentCollection) As Boolean
        Dim flag As Boolean = False
        Dim id As Integer = 1073741825
        Try
            For Each roleAssignment As SPRoleAssignment In roleAssignCol
                Dim rolebindcoll As SPRoleDefinitionBindingCollection = roleAssignment.RoleDefinitionBindings
                For Each spdefinition As SPRoleDefinition In rolebindcoll
                    If spdefinition.Id = id Then
                        flag = True
                        Continue For
                    Else
                        Return False
                    End If
                Next
            Next
        Catch ex As Exception
            flag = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "DoesSPHasLimitedAccessRoles()", ex.Message)
        End Try
        Return (flag)
    End Function

    ''' <summary>
    ''' Gets the user details of the particular user by crawling through the Active Directory. 
    ''' </summary>
    ''' <param name="user">SPUser object</param>
    ''' <param name="directoryServerName">Name of the Directory Server</param>
    ''' <param name="fullname">Full Name</param>
    ''' <param name="name">Name</param>
    ''' <param name="designation">Designation</param>
    ''' <param name="companyname">Company Name</param>
    ''' <param name="errorFlag">Error Flag</param>
    ''' <remarks>Based on the Directory Server Name the UserDetails from the AD will be obtained</remarks>
    Public Sub GetADUserDetails(ByVal user As SPUser, ByVal directoryServerName As String, ByRef fullname As String, ByRef name As String, ByRef designation As String, ByRef companyname As String, ByRef errorFlag As Boolean)

        ' Reads the SID from the Sid attribute of the first element of user.Xml. It passes that
        ' SID, empty credentials and the user's name to GetADUserProperties in non-traversal mode.
        ' Nothing is looked up when directoryServerName or the SID is empty, and only that call
        ' sets errorFlag.
        Try
            Dim password As String = ""
            Dim userName As String = ""
            If Not (directoryServerName = "") Then
                Dim sidValue As String
                Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
                xmlDoc.LoadXml(user.Xml)
                If (xmlDoc Is Nothing) Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserDetails()", Err.Number & vbTab & Err.Description & vbTab & "Error in loading xml data")
                Else
                    sidValue = xmlDoc.FirstChild.Attributes("Sid").Value.ToString()
                    If Not (sidValue = "") Then
                        GetADUserProperties(directoryServerName, userName, password, user.Name, sidValue, fullname, name, designation, companyname, errorFlag)
                    End If
                End If
                xmlDoc = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserDetails()", ex.Message & " - " & user.Name)
        End Try

    End Sub


    ''' <summary>
    ''' Gets the AD user properties 
    ''' </summary>
    ''' <param name="GCName">Global Catalog name</param>
    ''' <param name="userName">User Name</param>
    ''' <param name="password">Password</param>
    ''' <param name="spuserName">Sharepoint User name</param>
    ''' <param name="sidValue">Sid value</param>
    ''' <param name="fullName">Full Name</param>
    ''' <param name="name">Name</param>
    ''' <param name="designation">Designation</param>
    ''' <param name="companyName">Company Name</param>
    ''' <param name="errorFlag">Error Flag</param>
    ''' <param name="isTraversal">Is Traversal</param>
    ''' <param name="firstName">First Name</param>
    ''' <param name="lastName">Last Name</param>
    ''' <param name="department">Department</param>
    ''' <param name="office"> Office</param>
    ''' <param name="isSAMAccountRequired"> Is sAMAccount Required</param>
    ''' <param name="accountType">Account Type</param>
    ''' <remarks></remarks>
    Public Sub GetADUserProperties(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal spuserName As String, ByVal sidValue As String, ByRef fullName As String, ByRef name As String, ByRef designation As String, ByRef companyName As String, ByRef errorFlag As Boolean, _
                                      Optional ByVal isTraversal As Boolean = False, Optional ByRef firstName As String = "", Optional ByRef lastName As String = "", Optional ByRef department As String = "", Optional ByRef office As String = "", _
                                      Optional ByVal isSAMAccountRequired As Boolean = False, Optional ByRef accountType As String = "")

        ' The first pass reads the catalog without the supplied credentials and overwrites every
        ' output from each result, so the last match wins. Whenever a value is still empty it
        ' calls GetADUserPropertiesUsingLDAP, which retries over LDAP with the credentials and
        ' fills only the gaps.
        Dim rootDSE As DirectoryEntry = Nothing
        Dim searchSubtree As DirectorySearcher = Nothing
        Dim strLdapPath As String = ""
        Dim strBasePath As String = ""
        Dim arrLdapUserProps() As String = Nothing
        Dim strLdapFilter As String = Nothing

        ' Traversal mode looks the object up by name or sAMAccountName and asks for the name,
        ' department, office and category attributes. The default mode asks for the display name,
        ' name, title and company of the user with that objectSid.
        If (isTraversal) Then
            arrLdapUserProps = {"name", "member", "sAMAccountName", "givenName", "sn", "department", "physicalDeliveryOfficeName", "displayName", "objectCategory"}
            If (isSAMAccountRequired) Then
                strLdapFilter = "(sAMAccountName=" + spuserName + ")"
            Else
                strLdapFilter = "(name=" + spuserName + ")"
            End If
        Else
            arrLdapUserProps = {"name", "displayName", "title", "company"}
            strLdapFilter = "(&(objectClass=user)(objectSid=" & sidValue & "))"
        End If

        strLdapPath = "GC://" & GCName

        If GCName <> "" Then
            strLdapPath += "/"
        End If

        strLdapPath += "RootDSE"

        Try
            'Failsafe here, so that in case of failure condition the exception is handled and execution continues
            'Earlier, execution was being aborted in the first call rootDSE.Properties

            rootDSE = New DirectoryEntry(strLdapPath)

            Try
                strBasePath = rootDSE.Properties("DefaultNamingContext").Value.ToString
                strLdapPath = "GC://" & GCName

                If strBasePath <> "" Then
                    If GCName <> "" Then
                        strLdapPath += "/"
                    End If

                    strLdapPath += strBasePath
                End If

                rootDSE = Nothing

                Try
                    rootDSE = New DirectoryEntry(strLdapPath)
                    Try
                        searchSubtree = New DirectorySearcher(rootDSE, strLdapFilter, arrLdapUserProps)
                        Try
                            Dim results As SearchResultCollection = Nothing
                            'Extra Overhead for this exception, which is triggering frequently
                            Try
                                results = searchSubtree.FindAll
                            Catch ex As Exception

                            End Try


                            If results.Count >= 1 Then
                                Try
                                    Dim currentUser As DirectoryEntry
                                    For Each result As SearchResult In results
                                        currentUser = result.GetDirectoryEntry()
                                        If (isTraversal) Then
                                            firstName = currentUser.Properties("givenName").Value
                                            lastName = currentUser.Properties("sn").Value
                                            department = currentUser.Properties("department").Value
                                            office = currentUser.Properties("physicalDeliveryOfficeName").Value
                                            fullName = currentUser.Properties("displayName").Value
                                            accountType = currentUser.Properties("objectCategory").Value

                                            ' The category text is reduced exactly as in
                                            ' GetADUserPropertiesUsingLDAP: "CN=Person" becomes
                                            ' "Person" and "CN=Group" becomes "DomainGroup".
                                            If (accountType <> "") Then
                                                accountType = accountType.Substring(0, accountType.IndexOf(","))
                                                If (accountType = "CN=Group") Then
                                                    accountType = "DomainGroup"
                                                ElseIf (accountType = "CN=Person") Then
                                                    accountType = "Person"
                                                End If
                                            End If

                                            ' The fallback always searches by sAMAccountName,
                                            ' whatever isSAMAccountRequired was, and uses the same
                                            ' spuserName.
                                            If fullName = "" Or department = "" Or office = "" Or firstName = "" Or lastName = "" Or accountType = "" Then
                                                GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName, name, designation, companyName, True, department, office, firstName, lastName, True, accountType)
                                            End If

                                        Else
                                            fullName = currentUser.Properties("displayName").Value
                                            name = currentUser.Properties("name").Value
                                            designation = currentUser.Properties("title").Value
                                            companyName = currentUser.Properties("company").Value

                                            ' The non-traversal fallback keeps the SID filter, so
                                            ' it looks up the same user over LDAP with the
                                            ' credentials; that mode does not write the traversal
                                            ' outputs passed with it.
                                            If fullName = "" Or name = "" Or designation = "" Or companyName = "" Then
                                                GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName, name, designation, companyName, False, department, office, firstName, lastName, True, "")
                                            End If
                                        End If
                                        currentUser = Nothing
                                    Next
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserProperties()", "Error while retrieving properties", ex.Message, spuserName)
                                End Try
                            Else
                                ' No catalog match also triggers the fallback. In the default
                                ' mode, throwaway variables stand in for the traversal outputs, so
                                ' the caller's department, office and names are not passed on.
                                If (isTraversal) Then
                                    If fullName = "" Or name = "" Or designation = "" Or companyName = "" Or department = "" Or office = "" Or firstName = "" Or lastName = "" Then
                                        GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName, name, designation, companyName, True, department, office, firstName, lastName, True, accountType)
                                    End If
                                Else
                                    If fullName = "" Or name = "" Or designation = "" Or companyName = "" Then
                                        Dim temp As String = ""
                                        Dim temp2 As String = ""
                                        Dim temp3 As String = ""
                                        Dim temp4 As String = ""

                                        GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName, name, designation, companyName, False, temp, temp2, temp3, temp4, False, "")
                                    End If
                                End If
                            End If
                            results.Dispose()
                            results = Nothing
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserProperties()", "Error in find of ads path to retrieve properties", ex.Message, strLdapPath)
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserProperties()", "Error in search of ads path to retrieve properties", ex.Message, strLdapPath)
                    End Try
                    searchSubtree = Nothing
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserProperties()", "Error in binding to ads path to retrieve properties", ex.Message, strLdapPath)
                End Try
                rootDSE = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserProperties()", "Error in retrieving naming context", ex.Message, strLdapPath)
                ' Only this failure reaches the caller through errorFlag; the other failures are
                ' only logged.
                errorFlag = True
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetADUserProperties()", "Error in binding to ads path to retrieve naming context", ex.Message, strLdapPath)
        End Try
        rootDSE = Nothing
    End Sub

#Region "Get SPChanges Activity Description"
    ''' <summary>
    ''' Only Add, Delete, SystemUpdate and Update are told apart. Every other change type is
    ''' reported as "Alert is updated", so the "Alert - " prefix is never returned.
    ''' </summary>
    Public Function GetSPAlertActivityDescription(ByVal changetype As SPChangeType) As String
        Dim strReturn As String = ""
        strReturn = "Alert - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = "Alert is added"
            Case SPChangeType.Delete
                strReturn = "Alert is deleted"
            Case SPChangeType.SystemUpdate
                strReturn = "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = "Alert is updated"
            Case Else
                strReturn = "Alert is updated"

        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' Every listed type gives "User - " plus the enum name, except Restore and SystemUpdate, which
    ''' append a fixed phrase; an unlisted type returns "User - ".
    ''' </summary>
    Public Function GetSPUserActivityDescription(ByVal changetype As SPChangeType) As String
        Dim strReturn As String = ""
        strReturn = "User - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Delete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = strReturn & "Restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = strReturn & "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = strReturn & changetype.ToString()

        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' Add, Delete and Update are worded as content-type events. The other listed types give
    ''' "ContentType - " plus the enum name or, for Restore, "Restored from backup".
    ''' </summary>
    Public Function GetSPContentTypeActivityDescription(ByVal changetype As SPChangeType) As String
        Dim strReturn As String = ""
        strReturn = "ContentType - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = "Content type is created"
            Case SPChangeType.AssignmentAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Delete
                strReturn = "Content type is deleted"
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = strReturn & "Restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = "Content Type is updated"

        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' Every listed type gives "Group - " plus the enum name, except Restore and SystemUpdate,
    ''' which append a fixed phrase; an unlisted type returns "Group - ".
    ''' </summary>
    Public Function GetSPGroupActivityDescription(ByVal changetype As SPChangeType) As String
        Dim strReturn As String = ""
        strReturn = "Group - "
        Select Case changetype
            Case SPChangeType.Add
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.AssignmentDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Delete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MemberDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveAway
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.MoveInto
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Navigation
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Rename
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.Restore
                strReturn = strReturn & "Restored from backup"
            Case SPChangeType.RoleAdd
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleDelete
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.RoleUpdate
                strReturn = strReturn & changetype.ToString()
            Case SPChangeType.SystemUpdate
                strReturn = strReturn & "Modification executed by the system"
            Case SPChangeType.Update
                strReturn = strReturn & changetype.ToString()

        End Select
        Return strReturn
    End Function

#End Region

#Region "Common Functions"
    ''' <summary>
    ''' Returns the size of the sharepoint from contentdatabase.
    ''' </summary>
    ''' <param name="web">SPWeb object</param>
    ''' <param name="calculateSubWebs">Boolean value to specify whether to calculate the web size of sub sites also</param>
    ''' <returns>Returns size of the site in one large decimal value</returns>
    ''' <remarks>calculating size of the web based on SIZE value in AllDocs table for given web guid 
    ''' or all sites combined along with all the versions</remarks>
    Function GetWebSizeFromContentDatabase(ByVal web As SPWeb, Optional ByVal calculateSubWebs As Boolean = False) As Decimal
        ' Sums document sizes and version sizes from the AllDocs and AllDocVersions tables of
        ' every content database of the web's application. It covers the web alone or, with
        ' calculateSubWebs, its whole sub-tree. An exception is logged, and the function ends
        ' without a Return, giving 0.
        Dim cQuery As String = ""
        Dim siteGUIDs As String = ""
        Dim conStr As String = ""
        Dim vQuery As String = ""
        Dim SQLcmd As SqlCommand = Nothing
        Dim objSQLCon As SqlConnection = Nothing
        Dim spWebApp As SPWebApplication = Nothing
        Dim dt As New DataTable
        Dim sqlsize As Decimal = 0
        Dim corequeryexecuted As Decimal = 0
        Try

            spWebApp = web.Site.WebApplication
            'sql command to query Sum of Size of all docs and versions 
            'sql command generated from DB does not limits for duplicate occurrences of documents so following query used

            siteGUIDs = GetSiteGUIDs(web, calculateSubWebs)
            ' Size/1048576.0 divides by 1024 × 1024, so sizes stored in bytes are summed as
            ' megabytes with a fraction. Only rows of the listed webs that have a Size and a
            ' DeleteTransactionId equal to the empty binary 0x are counted; with one web the
            ' filter reads "(WebID='<guid>')".
            cQuery = "Select sum(Size/1048576.0) from AllDocs where (" & siteGUIDs & ") and Size is not null and DeleteTransactionId=0x "
            ' Only versions whose document passes the same web and deletion filter are counted, so
            ' versions of deleted documents are left out.
            vQuery = "SELECT sum(Size/1048576.0) FROM AllDocVersions WHERE DeleteTransactionId =0x and id IN (SELECT id FROM AllDocs WHERE (" & siteGUIDs & ") and DeleteTransactionId =0x and Size is not null)"

            If spWebApp.ContentDatabases.Count > 0 Then
                ' Every content database of the application is queried, because the code does not
                ' determine which one holds the web. Databases without its rows return NULL and
                ' add nothing.
                For Each contentDatabase As SPDatabase In spWebApp.ContentDatabases
                    conStr = contentDatabase.DatabaseConnectionString
                    'SPContentDatabase can't able to get connection property of the database,using this way to get connection string of the database.
                    objSQLCon = New SqlConnection(conStr)
                    objSQLCon.Open()
                    If (Not objSQLCon Is Nothing) And objSQLCon.State = ConnectionState.Open Then
                        ' With no WebID filter both queries are skipped, so an empty WHERE clause
                        ' is never sent.
                        If Not (String.IsNullOrEmpty(siteGUIDs)) Then
                            SQLcmd = New SqlCommand(cQuery, objSQLCon)
                            If Not IsDBNull(SQLcmd.ExecuteScalar()) Then
                                ' ExecuteScalar runs twice: once for the DBNull test and once for
                                ' the value.
                                sqlsize = SQLcmd.ExecuteScalar()
                            End If
                            'populate the size result to read and aceesed while collecting the sizes from all the content DB's
                            corequeryexecuted = corequeryexecuted + sqlsize
                            SQLcmd = Nothing
                            'Add the size of all documents versions
                            corequeryexecuted = corequeryexecuted + GetWebSizeForVersionsHistory(objSQLCon, vQuery)
                            ' Resetting sqlsize stops one database's sum from being added again
                            ' when the next database returns NULL and the assignment above is
                            ' skipped.
                            sqlsize = Nothing
                        End If
                        objSQLCon.Close()
                        objSQLCon = Nothing
                    End If
                    conStr = ""
                Next
            End If
            cQuery = ""
            siteGUIDs = ""
            Return corequeryexecuted
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetWebSizeFromContentDatabase()", web.Url)
        End Try

    End Function

    ''' <summary>
    ''' Fetches the web size for versions history of all the documents.
    ''' </summary>
    ''' <param name="sqlConn">SQLConnection object </param>
    ''' <param name="query">SQL Query</param>
    ''' <returns>Returns the web size for versions history of all the documents.</returns>
    ''' <remarks></remarks>
    Private Function GetWebSizeForVersionsHistory(ByRef sqlConn As SqlClient.SqlConnection, ByVal query As String) As Decimal
        ' Runs the versions query on the caller's open connection. It returns 0 when the sum is
        ' NULL or the query fails, and it fetches the scalar twice, once for the NULL test.
        Dim vhSize As Decimal = 0
        Dim cmd As SqlClient.SqlCommand = Nothing
        Try
            cmd = New SqlClient.SqlCommand(query, sqlConn)
            If Not (IsDBNull(cmd.ExecuteScalar) = True) Then
                vhSize = cmd.ExecuteScalar()
            End If
            query = ""
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetWebSizeForVersionsHistory()", ex.Message)
        Finally
            If Not cmd Is Nothing Then
                cmd = Nothing
            End If
        End Try
        Return vhSize
    End Function


    ''' <summary>
    ''' Populates the siteGUIDs for generating the query for fetching the website size from the content database.
    ''' </summary>
    ''' <param name="web">SPWeb object</param>
    ''' <param name="calculateSubWebs">Boolean value to specify whether to calculate the web size of sub sites also</param>
    ''' <returns>Return the site guids</returns>
    ''' <remarks></remarks>
    Private Function GetSiteGUIDs(ByVal web As SPWeb, Optional ByVal calculateSubWebs As Boolean = False) As String
        ' Builds the OR-joined WebID filter. A web A with sub-site B gives " WebID='A' OR ", then,
        ' after GetSubSitesGUIDs, "WebID='A' OR  WebID='B' OR". The trailing "OR" is cut, leaving
        ' "WebID='A' OR  WebID='B' ", and a web of Nothing gives "".
        Dim iQueryStr As String = ""
        Try
            If Not web Is Nothing Then
                iQueryStr = iQueryStr & " WebID='" & web.ID.ToString & "'" & " OR "
                If (calculateSubWebs) Then
                    If (web.Webs.Count > 0) Then
                        iQueryStr = GetSubSitesGUIDs(web, iQueryStr)
                    End If
                End If
                iQueryStr = Trim(iQueryStr)
                If iQueryStr.StartsWith(",") Then
                    iQueryStr.Remove(0, 1)
                End If
                If iQueryStr.EndsWith("OR") Then
                    iQueryStr = iQueryStr.Remove(iQueryStr.Length - 2, 2)
                End If
                web = Nothing
            End If
        Catch ex As Exception
            If (Not reportManager Is Nothing) Then
                reportManager._reportLogWriter.WriteToLog("CommonFunctions", "GetSiteGUIDs()", ex.Message)
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSiteGUIDs()", ex.Message)
        End Try

        Return iQueryStr
    End Function

    ''' <summary>
    ''' Fetches the subsites GUIDs for generating the query for fetching the website size from the content database.
    ''' </summary>
    ''' <param name="web">SPWeb object</param>
    ''' <param name="previousSubSiteGUID">Already calculated sub site GUIDs</param>
    ''' <returns>Returns the subsite GUID for the web</returns>
    ''' <remarks></remarks>
    Private Function GetSubSitesGUIDs(ByVal web As SPWeb, ByVal previousSubSiteGUID As String) As String
        ' Appends each descendant depth-first, so a child's own sub-sites come right after it and
        ' before its next sibling. The string is trimmed after each addition, so it ends in "OR"
        ' for GetSiteGUIDs to cut.
        Dim webColl As SPWebCollection = Nothing
        Try
            webColl = web.Webs
            If Not webColl Is Nothing Then
                If (webColl.Count > 0) Then
                    For Each subSite As SPWeb In webColl
                        If Not subSite Is Nothing Then
                            previousSubSiteGUID = previousSubSiteGUID & " WebID='" & subSite.ID.ToString & "'" & " OR "
                            previousSubSiteGUID = Trim(previousSubSiteGUID)
                            If (subSite.Webs.Count > 0) Then
                                previousSubSiteGUID = GetSubSitesGUIDs(subSite, previousSubSiteGUID)
                            End If
                        End If
                    Next
                End If
                webColl = Nothing
            End If
            previousSubSiteGUID = Trim(previousSubSiteGUID)
        Catch ex As Exception
            If (Not reportManager Is Nothing) Then
                reportManager._reportLogWriter.WriteToLog("CommonFunctions", "GetSubSitesGUID()", ex.Message)
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSubSitesGUID()", ex.Message)
        End Try
        Return previousSubSiteGUID
    End Function

    ''' <summary>
    ''' Executes a valid SQL command on an open connection
    ''' </summary>
    ''' <param name="query">SQL Query</param>
    ''' <param name="objcn">SQL connection object</param>
    ''' <param name="callingFunction">calling function</param>
    ''' <returns>Returns true or false </returns>
    ''' <remarks></remarks>
    Public Function ExecuteQuery(ByVal query As String, ByRef objcn As SqlConnection, Optional ByVal callingFunction As String = "") As Boolean
        ' Runs a non-query only on a connection that is already open. Nothing or a closed
        ' connection returns False without a log entry. A SQL error is logged with the query text
        ' and callingFunction, and also returns False.
        Dim status As Boolean = False
        Dim sqlcom As New SqlCommand()
        Try
            If Not objcn Is Nothing Then
                If (objcn.State = ConnectionState.Open) Then
                    sqlcom.CommandText = query
                    sqlcom.Connection = objcn
                    sqlcom.ExecuteNonQuery()
                    status = True
                    sqlcom.CommandText = ""
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ExecuteQuery()", ex.Message & "-" & query, "Calling Function-" & callingFunction)
        Finally
            If Not (sqlcom Is Nothing) Then
                sqlcom.Dispose()
                sqlcom = Nothing
            End If
        End Try

        Return status
    End Function
    ''' <summary>
    ''' Gets sub webs count 
    ''' </summary>
    ''' <param name="web">SPWeb object</param>
    ''' <param name="count">Count</param>
    ''' <remarks></remarks>
    Public Sub GetSubWebsCount(ByVal web As SPWeb, ByRef count As Long)
        ' Adds one for this web and recurses into every child, disposing each child once its own
        ' sub-tree is counted. Starting from 0, a root with two sub-sites, one of which has its
        ' own sub-site, gives 4.
        Dim tweb As SPWeb
        Try
            count = count + 1
            For Each tweb In web.Webs
                GetSubWebsCount(tweb, count)
                If Not web Is Nothing Then
                    tweb.Close()
                    tweb.Dispose()
                    tweb = Nothing
                End If
            Next
        Catch ex As Exception
            If (Not reportManager Is Nothing) Then
                reportManager._reportLogWriter.WriteToLog("CommonFunctions", "GetSubWebsCount()", web.Url, ex.Message)
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSubWebsCount()", web.Url, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the null values of the datatable
    ''' </summary>
    ''' <param name="connection">Sql connection </param>
    ''' <param name="ColumnList">List of the column name</param>
    ''' <param name="TableName">Name of the table</param>
    ''' <remarks>Updates the null values to zero in the temp table by sql connection command</remarks>
    Public Sub UpdateTableNullValuesToZero(ByVal connection As SqlConnection, ByVal ColumnList As List(Of String), ByVal TableName As String)
        ' Each column name is bracket-quoted with any "]" doubled, so "a]b" becomes "[a]]b]";
        ' TableName is inserted unquoted as given. The connection must already be open, and the
        ' first column that fails stops the rest, because the Try surrounds the whole loop.
        Try
            For Each columnName As String In ColumnList
                Dim safeColumnName As String = Replace(columnName, "]", "]]")
                Using cmd As SqlCommand = New SqlCommand("  update " & TableName & " set [" & safeColumnName & "] = 0 where [" & safeColumnName & "]is null", connection)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateTableNullValuesToZero()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Find whether the sharepoint site is a valid web
    ''' </summary>
    ''' <param name="URL"></param>
    ''' <returns>Returns true or false</returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidWeb(ByVal URL As String) As Boolean
        ' Applies only the template and configuration test of IsValidURL, with no scheme check and
        ' no alternate URL matching. An empty URL, a site that cannot be opened or any exception
        ' gives False.
        Dim web As SPWeb
        Try
            If URL = "" Then
                Return False
            End If
            Dim site As New SPSite(URL)
            web = site.OpenWeb
            If (web.WebTemplate = "") OrElse (web.Configuration = -1) Then
                If Not web Is Nothing Then
                    web.Close()
                    web.Dispose()
                    web = Nothing
                End If
                site.Dispose()
                Return False
            End If
            If Not web Is Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            site.Dispose()
            Return True
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWeb()", URL, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Populates the URL, ID and absolute URL into one table based on non-deprecated webs
    ''' </summary>
    ''' <param name="application">web application object</param>
    ''' <param name="Manager">Report Manager</param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateWebUrlsIntoDatabase(ByVal application As SPWebApplication, ByVal Manager As IReportManager)
        ' Walks every web of every site collection in the application and bulk-copies rows of id,
        ' server-relative URL and absolute URL into ReportListOfURL. Each site is opened in the
        ' zone of Manager.Url, so the absolute URL is the address seen through that zone.
        Dim recCount As Integer
        Dim dt As DataTable
        Dim sc As SPSiteCollection
        Dim s As SPSite
        Dim w As SPWeb
        Dim wc As SPWebCollection
        Dim zone As SPUrlZone
        Try

            dt = New DataTable("URLData")

            Dim id As DataColumn = dt.Columns.Add("id", System.Type.GetType("System.Int32"))
            ' The auto-increment id is filled locally, starting at 1, whenever a row is added with
            ' Nothing in its place.
            id.AutoIncrement = True
            id.AutoIncrementSeed = 1
            id.AutoIncrementStep = 1

            dt.Columns.Add("URL", System.Type.GetType("System.String"))
            dt.Columns.Add("AbsoluteUrl", System.Type.GetType("System.String"))

            sc = application.Sites
            s = Nothing
            ' The zone is resolved once from the manager's URL and reused for every site; a URL
            ' that cannot be resolved gives the Default zone.
            zone = FindUrlZone(Manager.Url)

            For Each s In sc
                Try
                    ' Each site collection is reopened by its ID in that zone, so w.Url is built
                    ' from that zone's URL, while ServerRelativeUrl does not depend on the zone.
                    Using oSPSiteCollection As SPSite = New SPSite(s.ID, zone)
                        wc = oSPSiteCollection.AllWebs
                        w = Nothing
                        recCount = 0
                        For Each w In wc
                            Try
                                dt.Rows.Add(New Object() {Nothing, w.ServerRelativeUrl, w.Url})
                                recCount = recCount + 1
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "PopulateWebUrlsIntoDatabase", "Web enumeration", ex.Message)
                            Finally
                                ' Each web is disposed in Finally as soon as its row is added,
                                ' because AllWebs opens a new SPWeb for each item.
                                If Not (w Is Nothing) Then
                                    w.Dispose()
                                    w = Nothing
                                End If
                                ' recCount is reset for each site collection but dt is not, so a
                                ' flush carries rows left over from earlier sites: 600 webs in one
                                ' site followed by 1000 in the next sends 1600 rows at once. The
                                ' table is cleared after each flush whether or not the copy
                                ' succeeded.
                                If recCount = 1000 Then

                                    BulkCopyToSql(dt, recCount, "ReportListOfURL", Manager)

                                    dt.Rows.Clear()
                                    recCount = 0
                                End If
                            End Try
                        Next
                    End Using
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "PopulateWebUrlsIntoDatabase", "Site enumeration", ex.Message)
                Finally

                    If Not (s Is Nothing) Then
                        s.Dispose()
                        s = Nothing
                    End If

                End Try
            Next

            ' The remaining rows are sent at the end. If none remain, BatchSize is 0, which
            ' SqlBulkCopy treats as a single batch.
            BulkCopyToSql(dt, dt.Rows.Count, "ReportListOfURL", Manager)

            dt.Rows.Clear()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "PopulateWebUrlsIntoDatabase", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a fresh connection from Manager.ConnectionString on each call and copies every row of
    ''' dt into dbTable with no timeout. With no column mappings, columns are matched by position,
    ''' so the destination's columns must line up with dt's. Errors are logged and not rethrown, so
    ''' the caller cannot tell that a batch failed.
    ''' </summary>
    Private Shared Sub BulkCopyToSql(ByVal dt As DataTable, ByVal batchSize As Integer, ByVal dbTable As String, ByVal Manager As IReportManager)
        Try
            Using sqlcon As SqlConnection = New SqlConnection(Manager.ConnectionString)
                sqlcon.Open()

                Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(sqlcon)
                    bulkCopy.BulkCopyTimeout = 0 '0= no timeout needed
                    bulkCopy.BatchSize = batchSize
                    bulkCopy.DestinationTableName = dbTable
                    bulkCopy.WriteToServer(dt)
                    bulkCopy.Close()
                End Using
                sqlcon.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "BulkCopyToSql", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queries sys.tables of the connection's current database with tableName as a parameter, then
    ''' compares the first column, the table name, with tableName ignoring case. Tables in any
    ''' schema match, a Nothing name is sent as an empty string, and a closed or missing connection
    ''' returns False.
    ''' </summary>
    Public Function DoesTableExistsInDatabase(ByRef connection As SqlConnection, ByVal tableName As String, Optional ByVal callingFunction As String = "") As Boolean
        Dim SqlDRCmd As SqlCommand = Nothing
        Dim SqlDataReader As SqlDataReader = Nothing
        Dim exists As Boolean = False
        Try
            If Not connection Is Nothing Then
                If (connection.State = ConnectionState.Open) Then
                    SqlDRCmd = New SqlCommand
                    SqlDRCmd.CommandText = "SELECT * FROM SYS.TABLES where name=@tableName"
                    SqlDRCmd.Parameters.AddWithValue("@tableName", If(tableName, String.Empty))
                    SqlDRCmd.Connection = connection
                    SqlDataReader = SqlDRCmd.ExecuteReader()
                    If Not SqlDataReader Is Nothing Then
                        While SqlDataReader.Read()
                            If UCase(SqlDataReader(0).ToString()) = UCase(tableName) Then
                                exists = True
                                Exit While
                            End If
                        End While
                    End If
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "DoesTableExistsInDatabase()", ex.Message, "CallingFunction: " & callingFunction)
        Finally
            If Not SqlDataReader Is Nothing Then
                SqlDataReader.Close()
                SqlDataReader = Nothing
            End If
            If Not SqlDRCmd Is Nothing Then
                SqlDRCmd.Dispose()
                SqlDRCmd = Nothing
            End If
        End Try
        Return exists
    End Function

    ''' <summary>
    ''' Returns the Central admin name based on the url
    ''' </summary>
    ''' <param name="url">Url of the central admin</param>
    ''' <returns>Returns the Central admin name based on the url</returns>
    ''' <remarks></remarks>
    Public Function GetCentralAdminName(ByVal url As String) As String
        ' Returns the title of the web that the URL opens. An empty URL returns Nothing, and an
        ' exception is logged and returns whatever caName held by then, which is Nothing unless
        ' the title had been read.
        Dim caName As String = Nothing
        Dim web As SPWeb
        Try
            If url <> "" Then
                Err.Clear()
                Dim site As New SPSite(url)
                web = site.OpenWeb
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", Err.Number & vbTab & Err.Description & vbTab & url)
                    Return ""
                End If
                Err.Clear()
                caName = web.Title
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", Err.Number & vbTab & Err.Description & vbTab & url)
                    caName = ""
                End If
                If Not web Is Nothing Then
                    web.Close()
                    web.Dispose()
                    web = Nothing
                End If
                site.Dispose()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", url, ex.Message)
        End Try
        Return caName
    End Function

    ''' <summary>
    ''' Finds the start and end date of the range
    ''' </summary>
    ''' <param name="manager">Represents the instance of the Report Manager</param>
    ''' <param name="StartDate">Start Date</param>
    ''' <param name="EndDate">End Date</param>
    ''' <remarks></remarks>
    Public Sub FindStartAndEndDate(ByVal manager As IReportManager, ByRef StartDate As DateTime, ByRef EndDate As DateTime)

        ' Turns manager.DateRange into a start and end time. An unrecognized DateRange leaves both
        ' ByRef values as the caller passed them, and N for the "Last N" ranges comes from
        ' manager.Days.
        Try


            ' Today runs from midnight to 23:59:59; Yesterday is the same span one day earlier.
            If manager.DateRange = "Today" Then
                StartDate = DateTime.Now.Date
                EndDate = StartDate.AddDays(1).AddSeconds(-1)
            ElseIf manager.DateRange = "Yesterday" Then
                StartDate = DateTime.Now.Date.AddDays(-1)
                EndDate = StartDate.AddDays(1).AddSeconds(-1)
            ElseIf manager.DateRange = "This Week" Then
                ' The week starts on the current culture's FirstDayOfWeek. On a Wednesday with
                ' Sunday as the first day, StartDate steps back three days to Sunday midnight, and
                ' EndDate is now.
                StartDate = DateAndTime.Now.Date
                Dim startDay As DayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                While (StartDate.DayOfWeek <> startDay)
                    StartDate = StartDate.AddDays(-1)
                End While
                EndDate = DateTime.Now
            ElseIf manager.DateRange = "Last Week" Then
                StartDate = DateAndTime.Now.Date
                Dim startDay As DayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                While (StartDate.DayOfWeek <> startDay)
                    StartDate = StartDate.AddDays(-1)
                End While
                ' Last Week is the seven days before that start: from Sunday midnight of the
                ' previous week to Saturday 23:59:59.
                StartDate = StartDate.AddDays(-7)
                EndDate = StartDate.AddDays(7)
                EndDate = EndDate.AddSeconds(-1)
            ElseIf manager.DateRange = "Custom Date" Or manager.DateRange = "Custom" Then
                ' Custom ranges extend EndDate by one day less one second, so an end date given at
                ' midnight covers that whole day until 23:59:59.
                StartDate = manager.StartDate
                EndDate = manager.EndDate
                EndDate = EndDate.AddDays(1).AddSeconds(-1)
            ElseIf manager.DateRange = "Last N Days" Then
                ' With Days = 7 the range starts at midnight seven days ago and ends now, so it
                ' spans today plus the seven days before it.
                StartDate = DateTime.Now.Date.AddDays(-(manager.Days))
                EndDate = DateTime.Now
            ElseIf manager.DateRange = "This Month" Then
                EndDate = DateTime.Now
                ' Stepping back Day - 1 days lands on the first of the month; on day 15 that is 14
                ' days back, taken at midnight.
                StartDate = EndDate.AddDays(-(EndDate.Day - 1)).Date
                EndDate = DateTime.Now
            ElseIf manager.DateRange = "Last Month" Then
                EndDate = DateTime.Now
                ' Subtracting the day number reaches the last day of the previous month (on day
                ' 15, 15 days back) and keeps the current clock time. The start is the first of
                ' that month at midnight.
                EndDate = EndDate.AddDays(-(EndDate.Day))
                Dim lastMonthsDays As Integer = DateTime.DaysInMonth(EndDate.Year, EndDate.Month)
                StartDate = EndDate.AddDays(-(lastMonthsDays - 1)).Date
            ElseIf manager.DateRange = "Last N Weeks" Then
                StartDate = DateAndTime.Now.Date
                Dim startDay As DayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                While (StartDate.DayOfWeek <> startDay)
                    StartDate = StartDate.AddDays(-1)
                End While
                Dim Days As Integer
                ' With Days = 2 on a Wednesday, with Sunday as the first day, Days becomes 7 + 3 =
                ' 10. The start is midnight ten days ago, the Sunday of the previous week.
                Days = (7 * (manager.Days - 1))
                Days = Days + (DateTime.Now.Date - StartDate.Date).TotalDays
                EndDate = DateTime.Now
                StartDate = EndDate.AddDays(-(Days)).Date
            ElseIf (manager.DateRange = "Last N Months") Then
                EndDate = DateTime.Now
                Dim totaldays As Integer = 0
                ' With Days = 3 on day 20, the lengths of the previous two months are added up and
                ' a further 20 - 1 days subtracted. This gives midnight on the first day of the
                ' month two months back.
                For i As Integer = 1 To manager.Days - 1
                    totaldays += Date.DaysInMonth(EndDate.Year, EndDate.AddMonths(-i).Month)
                Next
                StartDate = EndDate.AddDays(-(totaldays + DateTime.Now.Day) + 1).Date
                EndDate = DateTime.Now()
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "FindStartAndEndDate()", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Gets the name of the group with the given ID
    ''' </summary>
    ''' <param name="groups">Group Collection</param>
    ''' <param name="groupID">Group ID</param>
    ''' <returns>Returns the group name, or the ID when the group is not found</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGroupByID(ByRef groups As SPGroupCollection, ByRef groupID As String) As String
        ' On Error Resume Next lets a failed lookup fall through to the Err check. An unknown or
        ' non-numeric ID returns the ID itself and logs it, and a collection of Nothing or an
        ' empty name also returns the ID.
        On Error Resume Next
        Dim groupname As String = ""
        If Not groups Is Nothing Then
            groupname = groups.GetByID(groupID).Name
        End If
        If Err.Number <> 0 Then
            groupname = groupID
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetGroupByID() - Get group using ID : " & groupID)
        End If
        If groupname = "" Then
            groupname = groupID
        End If
        Return groupname
    End Function
    ''' <summary>
    ''' Get User from Site Collection User by passing the ID and identify the System Account
    ''' </summary>
    ''' <param name="users">SPUserCollection object</param>
    ''' <param name="userID">User ID</param>
    ''' <returns>Returns user name</returns>
    ''' <remarks>Get the user name using ID passed, if Error identified, return the ID
    ''' The name is returned as 'System Account' instead of 'System', when user ID is -1</remarks>
    Public Shared Function GetUserByID(ByRef users As SPUserCollection, ByRef userID As String) As String
        ' Err.Clear ensures that only an error from this lookup is tested. An unknown or
        ' non-numeric ID, a collection of Nothing or an empty name all return the ID itself.
        On Error Resume Next
        Dim username As String = ""
        Err.Clear()
        If Not users Is Nothing Then
            username = users.GetByID(userID).Name
        End If
        'If Not so, return the same ID for the user
        If Err.Number <> 0 Then
            username = userID
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUserByID() - Get User using ID : " & userID)
        End If
        If username = "" Then
            'UNRESOLVED USERS HANDLING
            username = userID
        End If
        ' "-1" is reached when that ID was returned because no name was resolved for it, and it is
        ' shown as "System Account".
        If username = "-1" Then 'Please do not translate this phrase
            username = "System" + " " + "Account"
        End If
        Return username
    End Function

    ''' <summary>
    ''' Reads the list's Update audit entries. It returns one row per distinct local occurrence time
    ''' for item entries whose time matches a list-level entry, pairing the item's ItemId with the
    ''' name taken from that list entry's event data. web and list are typed Object, so their
    ''' members are bound at run time.
    ''' </summary>
    Public Function getItemName(ByVal web As Object, ByVal list As Object) As DataTable
        Dim retDataTable As New DataTable
        Try
            Dim audit As SPAudit = Nothing
            Dim auditEntryColl As SPAuditEntryCollection = Nothing
            Dim auditEntry As SPAuditEntry = Nothing
            Dim spQuery As SPAuditQuery = Nothing
            Dim userColl As SPUserCollection = Nothing
            Dim xmlDoc As New System.Xml.XmlDocument

            retDataTable.Columns.Add("Occurred")
            retDataTable.Columns.Add("ItemName")
            retDataTable.Columns.Add("GUID")

            If Not web Is Nothing AndAlso Not list Is Nothing Then
                userColl = web.SiteUsers
                audit = list.Audit
                spQuery = New SPAuditQuery(web.Site)
                If Not spQuery Is Nothing Then
                    spQuery.AddEventRestriction(SPAuditEventType.Update)
                    spQuery.RestrictToList(list)
                    If Not audit Is Nothing Then
                        auditEntryColl = audit.GetEntries(spQuery)
                        Dim returnTable As DataTable = GetItemNamesFromAuditEntries(web, list, auditEntryColl)
                        If Not auditEntryColl Is Nothing Then
                            For Each auditEntry In auditEntryColl
                                ' Only entries under the list's root folder count. "/" is put in
                                ' front so DocLocation compares as a server-relative path, and the
                                ' appended "/" keeps a sibling such as ".../Docs2" from matching
                                ' ".../Docs".
                                If ("/" + auditEntry.DocLocation).StartsWith(list.RootFolder.ServerRelativeUrl + "/", StringComparison.InvariantCultureIgnoreCase) Then
                                    ' Times are converted to the web's time zone and then compared
                                    ' as ToString text, so matches are only as precise as that
                                    ' text.
                                    Dim occurred As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                                    Dim itemId = auditEntry.ItemId
                                    Select Case auditEntry.ItemType
                                        ' List-level entries serve only as the name source built
                                        ' by GetItemNamesFromAuditEntries and produce no rows
                                        ' themselves.
                                        Case SPAuditItemType.List
                                        Case Else
                                            ' A row is produced only when a list-level entry
                                            ' exists for the same time text, and only the first
                                            ' item entry for a given time is kept.
                                            Dim existingRows As DataRow() = returnTable.Select("Occurred='" + occurred.ToString() + "'")
                                            If Not (existingRows Is Nothing) And existingRows.Length > 0 Then
                                                Dim existingRow As DataRow = existingRows(0)
                                                Dim existingNewRow As DataRow() = retDataTable.Select("Occurred='" + occurred.ToString() + "'")
                                                If Not (existingNewRow Is Nothing) And existingNewRow.Length > 0 Then
                                                Else
                                                    Dim row As DataRow = retDataTable.NewRow()
                                                    row("Occurred") = occurred.ToString()
                                                    row("ItemName") = existingRow("ItemName")
                                                    row("GUID") = auditEntry.ItemId.ToString()
                                                    retDataTable.Rows.Add(row)
                                                    If Not row Is Nothing Then
                                                        row = Nothing
                                                    End If
                                                End If
                                            End If
                                    End Select

                                End If
                            Next auditEntry
                        End If
                    End If
                End If
            End If

            If Not list Is Nothing Then
                list = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "getItemName()", web.Url, ex.Message)
        End Try
        Return retDataTable
    End Function

    ''' <summary>
    ''' Builds the lookup from time to name that getItemName uses. Only list-level entries under the
    ''' list's root folder are read, and only the first name for each time text is kept.
    ''' </summary>
    Private Function GetItemNamesFromAuditEntries(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntryColl As SPAuditEntryCollection) As DataTable
        Dim auditEntry As SPAuditEntry = Nothing
        Dim returnTable As DataTable = New DataTable()
        returnTable.Columns.Add("Occurred")
        returnTable.Columns.Add("ItemName")
        returnTable.Columns.Add("GUID")

        For Each auditEntry In auditEntryColl
            If ("/" + auditEntry.DocLocation).StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then
                Dim occurred As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                Dim itemId = auditEntry.ItemId

                Select Case auditEntry.ItemType

                    Case SPAuditItemType.List
                        Dim docname As String = Nothing

                        Dim xmldoc1 = New XmlDocument
                        ' EventData is wrapped in an <xml> element so that a fragment with several
                        ' top-level nodes parses. InnerText joins all its text, so
                        ' "<a>Report.docx</a>" gives "Report.docx". A malformed fragment throws
                        ' out to getItemName's Catch, which returns its table with columns but no
                        ' rows.
                        xmldoc1.LoadXml("<xml>" + auditEntry.EventData + "</xml>")

                        If Not xmldoc1 Is Nothing Then
                            docname = xmldoc1.InnerText
                            If docname <> "" Then
                                Dim existingRows As DataRow() = returnTable.Select("Occurred='" + occurred.ToString() + "'")
                                If Not (existingRows Is Nothing) And existingRows.Length > 0 Then
                                Else
                                    Dim row As DataRow = returnTable.NewRow()
                                    row("Occurred") = occurred.ToString()
                                    row("ItemName") = docname
                                    returnTable.Rows.Add(row)
                                    If Not row Is Nothing Then
                                        row = Nothing
                                    End If
                                End If
                            End If
                        End If

                End Select


            End If
        Next auditEntry
        Return returnTable
    End Function

#End Region

    ''' <summary>
    ''' _listType may hold several template names separated by "|", for example "Tasks|Issues".
    ''' Returns True as soon as a web template with one of those names has the same type number as
    ''' list.BaseTemplate, and False when none does or on error.
    ''' </summary>
    Public Function CheckListTemplate(ByVal web As SPWeb, ByVal list As SPList, ByVal _listType As String) As Boolean
        Dim _result As Boolean = False
        Try
            Dim id As String = ""
            Dim listTemp As SPListTemplateCollection = web.ListTemplates
            Dim Templates() As String
            If _listType.Contains("|") Then
                Templates = _listType.Split("|"c)
            Else
                ' New String(1) allocates two elements, so a single name leaves a second entry of
                ' Nothing, which VB treats as equal only to an empty template name.
                Templates = New String(1) {}
                Templates(0) = _listType
            End If

            For Each template As SPListTemplate In listTemp
                For intCount As Integer = 0 To Templates.Length - 1
                    If template.Name = Templates(intCount) Then
                        ' template.Type is stored as text and compared with the list's
                        ' BaseTemplate through VB's implicit conversion, so templates are matched
                        ' by their type number.
                        id = template.Type
                        If list.BaseTemplate = id Then
                            _result = True
                            Return _result
                        End If

                    End If
                Next
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckListTemplate()", web.Url, ex.Message)

        End Try
        Return _result
    End Function
End Class
