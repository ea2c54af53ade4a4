Imports System.DirectoryServices

''' <summary>
''' Looks accounts up in the Active Directory of a domain (AM, CN, EU, MG, ROA). The directory is
''' the setting LDAP_PATH with the domain in place of {0}.
''' </summary>
Public Class LDAP

    Public Class Colleague
        Public AccountName As String
        Public FirstName As String
        Public LastName As String
        Public Email As String
        Public WorkPhone As String
        Friend Server As String
        Friend Groups As New List(Of String)

        ''' <summary>
        ''' True when one of the account's groups (memberOf) has the principal name Domain\GroupName,
        ''' such as "HM-EU\Finance".
        ''' </summary>
        Public Function IsInGroup(ByVal GroupName As String, ByVal Domain As String) As Boolean
            For Each GroupDN As String In Groups
                Dim Searcher As New DirectorySearcher(New DirectoryEntry(Server & GroupDN), "(objectClass=*)", New String() {"msDS-PrincipalName"}, SearchScope.Base)
                If String.Equals(Value(Searcher.FindOne(), "msDS-PrincipalName"), Domain & "\" & GroupName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Searches the domain's directory for the account by sAMAccountName. An account that is not
    ''' there gives a Colleague whose AccountName is Nothing.
    ''' </summary>
    Public Shared Function Lookup(ByVal AccountName As String, ByVal Domain As String) As Colleague
        Dim Path As String = String.Format(My.Settings.LDAP_PATH, Domain)
        Dim UserData As New Colleague
        Dim Searcher As New DirectorySearcher(New DirectoryEntry(Path), "(sAMAccountName=" & AccountName & ")")
        Dim Result As SearchResult = Searcher.FindOne()
        If Result Is Nothing Then
            Return UserData
        End If
        UserData.AccountName = Value(Result, "sAMAccountName")
        UserData.FirstName = Value(Result, "givenName")
        UserData.LastName = Value(Result, "sn")
        UserData.Email = Value(Result, "mail")
        UserData.WorkPhone = Value(Result, "telephoneNumber")
        If Result.Properties.Contains("memberOf") Then
            For Each GroupDN As Object In Result.Properties("memberOf")
                UserData.Groups.Add(CStr(GroupDN))
            Next
        End If
        ' The groups are read from the same server: "LDAP://host/" of the path.
        Dim Slash As Integer = Path.IndexOf("/", "LDAP://".Length)
        UserData.Server = If(Slash < 0, Path & "/", Path.Substring(0, Slash + 1))
        Return UserData
    End Function

    Private Shared Function Value(ByVal Result As SearchResult, ByVal Name As String) As String
        If Result Is Nothing OrElse Not Result.Properties.Contains(Name) Then
            Return Nothing
        End If
        Return CStr(Result.Properties(Name)(0))
    End Function

End Class
