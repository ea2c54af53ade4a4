Imports System.Security.Principal
Imports System.Threading
Imports PrilaTor
Imports Xunit

' Runs against the directory stand-in (stubs/ldap) as a Windows-authenticated host signed in as HM-EU\jsmith.
Public Class AuditTests

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test starts signed in as HM-EU\jsmith,
    ''' even after an earlier test has replaced the principal.
    ''' </summary>
    Public Sub New()
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("HM-EU\jsmith"), New String() {})
    End Sub

    <Fact>
    Public Sub CurrentUserAndDomainComeFromThePrincipal()
        Assert.Equal("jsmith", Audit.GetCurrentUser())
        ' From "HM-EU\jsmith" the account is the part after the backslash and the domain is the
        ' part after the hyphen: "jsmith" and "EU".
        Assert.Equal("EU", Audit.GetCurrentUserDomain())
        ' A domain with no hyphen, as HMG in the group check, is kept whole.
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("HMG\mbrown"), New String() {})
        Assert.Equal("HMG", Audit.GetCurrentUserDomain())
    End Sub

    <Fact>
    Public Sub GetUserDomainTakesTheFirstDomainInProbeOrder()
        Assert.Equal("EU", Audit.GetUserDomain("jsmith"))
        ' alee is in CN and ROA; CN is probed first.
        Assert.Equal("CN", Audit.GetUserDomain("alee"))
        ' An account found in no domain gives an empty string, not Nothing.
        Assert.Equal("", Audit.GetUserDomain("nobody"))
    End Sub

    <Fact>
    Public Sub FullUserNameProperCasesTheLastNameInTheAccountsDomain()
        ' The stored last name is "SMITH" (see CurrentUserFirstAndLastNameAreAsStored), and here
        ' it becomes "Smith".
        Assert.Equal("John Smith", Audit.GetFullUserName("jsmith"))
        ' alee is not in EU, the signed-in user's domain.
        Assert.Equal("Ann Lee", Audit.GetFullUserName("alee"))
        ' When the account is not found, a lone space is still returned: the separator between two
        ' absent names.
        Assert.Equal(" ", Audit.GetFullUserName("nobody"))
    End Sub

    <Fact>
    Public Sub CurrentUserFirstAndLastNameAreAsStored()
        Assert.Equal("John", Audit.GetCurrentUserFirstName())
        Assert.Equal("SMITH", Audit.GetCurrentUserLastName())
    End Sub

    <Fact>
    Public Sub EmailAndPhoneComeFromTheAccountsDomain()
        Assert.Equal("john.smith@hm.example", Audit.GetUserEmail("jsmith"))
        Assert.Equal("+44 20 7946 0101", Audit.GetUserPhone("jsmith"))
        Assert.Equal("ann.lee@cn.hm.example", Audit.GetManagerEmail("alee"))
        Assert.Equal("+86 21 5555 0102", Audit.GetManagerPhone("alee"))
    End Sub

    <Fact>
    Public Sub MissingEmailAndPhoneGiveTheNotSetTexts()
        ' A missing address or number gives a fixed text rather than Nothing or an empty string,
        ' both for a known account without the value and for an unknown account.
        Assert.Equal("EMail not set in Active Directory", Audit.GetUserEmail("mbrown"))
        Assert.Equal("Work phone not set in Active Directory", Audit.GetUserPhone("mbrown"))
        Assert.Equal("EMail not set in Active Directory", Audit.GetManagerEmail("nobody"))
        Assert.Equal("Work phone not set in Active Directory", Audit.GetManagerPhone("nobody"))
    End Sub

    <Fact>
    Public Sub IsCurrentUserInGroupMatchesTheGroupsPrincipalName()
        ' Only the bare group name is passed; the match is against the group's full principal name
        ' in the signed-in user's domain, so "Payroll" fails while "Finance" and "Sales" pass.
        Assert.True(Audit.IsCurrentUserInGroup("Finance"))
        Assert.True(Audit.IsCurrentUserInGroup("Sales"))
        Assert.False(Audit.IsCurrentUserInGroup("Payroll"))
    End Sub

End Class
