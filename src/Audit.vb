''' <summary>
''' Reads the current Windows identity and fetches colleague details through LDAP.Lookup, checks
''' group membership and sends mail over SMTP. Most lookups for an account first call GetUserDomain,
''' which probes up to five domains in a fixed order, and then look the account up again in the
''' domain it found. Most lookups run under On Error Resume Next, so a failed directory call comes
''' back as an empty string, a placeholder message, Nothing or False rather than an exception.
''' GetCurrentUser and GetCurrentUserDomain have no error handling and throw if the identity name
''' has no backslash.
''' </summary>
Public Class Audit

    ''' <summary>
    ''' The values start at 1, so a default zero value matches no member.
    ''' </summary>
    Public Enum SECURITY_ACTION
        LOGIN_SUCCESS = 1
        LOGIN_FAILURE = 2
        LOGOFF = 3
    End Enum

    Public Shared Function GetCurrentUser() As String
        Dim UserData() As String
        UserData = System.Threading.Thread.CurrentPrincipal.Identity.Name.Split("\"c)
        GetCurrentUser = UserData(1)
    End Function

    Public Shared Function GetCurrentUserDomain() As String
        Dim UserData() As String
        Dim UserDomainRawData() As String
        UserData = System.Threading.Thread.CurrentPrincipal.Identity.Name.Split("\"c)
        ' Only the text after the last hyphen is kept, so "HM-EU" gives "EU". A domain with no
        ' hyphen is returned whole.
        UserDomainRawData = UserData(0).Split("-"c)
        GetCurrentUserDomain = UserDomainRawData(UserDomainRawData.Length - 1)
    End Function

    Public Shared Function GetFullUserName(ByVal AccountName As String) As String
        Dim strFirstName As String = ""
        Dim strLastName As String = ""
        Dim strFullName As String = ""
        Dim strUserDomain As String = ""

        ' If the lookup fails, the property reads are skipped and both names stay "". The result
        ' is then a single space.
        On Error Resume Next

        strUserDomain = GetUserDomain(AccountName)

        Dim UserData As LDAP.Colleague

        UserData = LDAP.Lookup(AccountName, strUserDomain)

        strFirstName = UserData.FirstName
        strLastName = UserData.LastName
        ' Only the last name is put into proper case. For example "Anna" and "SMITH" give "Anna
        ' Smith". The first name is kept as the directory returns it.
        strFullName = strFirstName & " " & StrConv(strLastName, VbStrConv.ProperCase)

        Return strFullName

    End Function

    Public Shared Function GetCurrentUserFirstName() As String
        Dim UserData As LDAP.Colleague
        On Error Resume Next
        ' If the lookup or the property read fails, the Return statement is skipped, and the
        ' function ends with its default value, Nothing.
        UserData = LDAP.Lookup(GetCurrentUser, GetUserDomain(GetCurrentUser))
        Return UserData.FirstName.ToString
    End Function

    Public Shared Function GetCurrentUserLastName() As String
        Dim UserData As LDAP.Colleague
        On Error Resume Next
        UserData = LDAP.Lookup(GetCurrentUser, GetUserDomain(GetCurrentUser))
        Return UserData.LastName.ToString
    End Function

    Public Shared Function GetUserDomain(ByVal AccountName As String) As String
        Dim strUserDomain As String = ""
        On Error Resume Next
        Dim UserData As LDAP.Colleague

        ' The domains are tried in the order AM, CN, EU, MG, ROA, and the first one whose result
        ' has an AccountName wins. An account found in several domains therefore resolves to the
        ' earliest of them. If none match, the result is "".
        UserData = LDAP.Lookup(AccountName, "AM")
        If UserData.AccountName Is Nothing Then
            strUserDomain = ""
            If strUserDomain = "" Then
                UserData = LDAP.Lookup(AccountName, "CN")
                If UserData.AccountName Is Nothing Then
                    strUserDomain = ""
                    If strUserDomain = "" Then
                        UserData = LDAP.Lookup(AccountName, "EU")
                        If UserData.AccountName Is Nothing Then
                            strUserDomain = ""
                            If strUserDomain = "" Then
                                UserData = LDAP.Lookup(AccountName, "MG")
                                If UserData.AccountName Is Nothing Then
                                    strUserDomain = ""
                                    If strUserDomain = "" Then
                                        UserData = LDAP.Lookup(AccountName, "ROA")
                                        If UserData.AccountName Is Nothing Then
                                            strUserDomain = ""
                                        Else
                                            strUserDomain = "ROA"
                                        End If
                                    End If
                                Else
                                    strUserDomain = "MG"
                                End If
                            End If
                        Else
                            strUserDomain = "EU"
                        End If
                    End If
                Else
                    strUserDomain = "CN"
                End If
            End If
        Else
            strUserDomain = "AM"
        End If

        Return strUserDomain

    End Function

    Public Shared Function GetUserEmail(ByVal AccountName As String) As String
        Dim strEmail As String = ""
        Dim strUserDomain As String
        Dim UserData As LDAP.Colleague
        strUserDomain = Audit.GetUserDomain(AccountName)
        ' The error handler starts after GetUserDomain, which has its own handler, so only a
        ' failure in this lookup leaves strEmail empty.
        On Error Resume Next
        UserData = LDAP.Lookup(AccountName, strUserDomain)
        strEmail = UserData.Email
        ' A missing Email (Nothing) also compares equal to "" in VB. The caller therefore always
        ' gets either an address or this message, never an empty string.
        If strEmail = "" Then
            strEmail = "EMail not set in Active Directory"
        End If
        Return strEmail
    End Function

    Public Shared Function GetUserPhone(ByVal AccountName As String) As String
        Dim strPhone As String = ""
        Dim strUserDomain As String
        Dim UserData As LDAP.Colleague
        strUserDomain = Audit.GetUserDomain(AccountName)
        On Error Resume Next
        UserData = LDAP.Lookup(AccountName, strUserDomain)
        strPhone = UserData.WorkPhone
        If strPhone = "" Then
            strPhone = "Work phone not set in Active Directory"
        End If
        Return strPhone
    End Function


    ''' <summary>
    ''' Reads the Email of the account passed in, with the same placeholder on empty as
    ''' GetUserEmail.
    ''' </summary>
    Public Shared Function GetManagerEmail(ByVal AccountName As String) As String
        Dim strEmail As String = ""
        Dim UserDomain As String
        Dim UserData As LDAP.Colleague
        UserDomain = Audit.GetUserDomain(AccountName)
        On Error Resume Next
        UserData = LDAP.Lookup(AccountName, UserDomain)
        strEmail = UserData.Email
        If strEmail = "" Then
            strEmail = "EMail not set in Active Directory"
        End If
        Return strEmail
    End Function

    ''' <summary>
    ''' Reads the WorkPhone of the account passed in, with the same placeholder on empty as
    ''' GetUserPhone.
    ''' </summary>
    Public Shared Function GetManagerPhone(ByVal AccountName As String) As String
        Dim strPhone As String = ""
        Dim strUserDomain As String
        Dim UserData As LDAP.Colleague
        strUserDomain = Audit.GetUserDomain(AccountName)
        On Error Resume Next
        UserData = LDAP.Lookup(AccountName, strUserDomain)
        strPhone = UserData.WorkPhone
        If strPhone = "" Then
            strPhone = "Work phone not set in Active Directory"
        End If
        Return strPhone
    End Function

    Public Shared Function IsCurrentUserInGroup(ByVal adGroupName As String) As Boolean
        Dim UserData As LDAP.Colleague
        Dim bInGroup As Boolean = False
        On Error Resume Next
        UserData = LDAP.Lookup(GetCurrentUser, GetUserDomain(GetCurrentUser))

        ' Membership is tested against six names in turn, and the first match returns True. These
        ' names are not the ones GetUserDomain probes. If the lookup failed, each IsInGroup call
        ' errors and is skipped, so bInGroup stays False.
        bInGroup = UserData.IsInGroup(adGroupName, "HM-AM")
        If bInGroup Then Return True

        bInGroup = UserData.IsInGroup(adGroupName, "HM-CN")
        If bInGroup Then Return True

        bInGroup = UserData.IsInGroup(adGroupName, "HM-EU")
        If bInGroup Then Return True

        bInGroup = UserData.IsInGroup(adGroupName, "HMG")
        If bInGroup Then Return True

        bInGroup = UserData.IsInGroup(adGroupName, "HM-ROA")
        If bInGroup Then Return True

        bInGroup = UserData.IsInGroup(adGroupName, "USOFFICE1")
        If bInGroup Then Return True

        ' This is reached only when all six checks are false, so it returns False.
        Return bInGroup

    End Function

    ''' <summary>
    ''' Only SmtpException becomes False. Other errors propagate to the caller, such as a malformed
    ''' address rejected by Add. The server is the setting SMTP_SERVER; no From address or port is
    ''' set here, so they must come from the application's mail settings.
    ''' </summary>
    Public Shared Function SendEMail(ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String, Optional ByVal strCC As String = "", Optional ByVal strBCC As String = "") As Boolean

        Try

            Using msg As New Net.Mail.MailMessage
                ' Add on this collection also accepts several addresses separated by commas.
                msg.To.Add(strTo)

                ' CC and BCC are only added when they are not empty, since Add rejects an empty
                ' string.
                If Not strCC = "" Then
                    msg.CC.Add(strCC)
                End If

                If Not strBCC = "" Then
                    msg.Bcc.Add(strBCC)
                End If

                msg.Subject = strSubject
                msg.Body = strBody

                ' Disposing the client ends the SMTP session once Send returns.
                Using smtp As New Net.Mail.SmtpClient(My.Settings.SMTP_SERVER)
                    smtp.Send(msg)
                End Using

                ' This is reached only if Send did not throw. Leaving the Using block disposes the
                ' message.
                Return True
            End Using


        Catch ex As Net.Mail.SmtpException

            ' A server or delivery failure is reported only as False, and the exception details
            ' are dropped.
            Return False

        End Try

    End Function

End Class
