Imports System.IO
Imports System.Security.Permissions
Imports Xunit

Public Class NetworkComputersTests

    ''' <summary>
    ''' Points NETAPI32_COMPUTERS at a temporary file of the given lines and lists with a fresh
    ''' NetworkComputersInfo; ToList runs inside the Try, so the listing is read before Finally
    ''' deletes the file.
    ''' </summary>
    Private Shared Function ListWith(ByVal computers As String, ByVal domain As String, ByVal logs As List(Of LorrinixLogEventArgs)) As List(Of NetworkComputersInfo.ComputerDetail)
        Dim file = Path.GetTempFileName()
        Try
            IO.File.WriteAllText(file, computers)
            Environment.SetEnvironmentVariable("NETAPI32_COMPUTERS", file)
            Dim info As New NetworkComputersInfo()
            AddHandler info.LogMessage, Sub(sender, e) logs.Add(e)
            Return If(domain Is Nothing, info.ListComputers(), info.ListComputers(domain)).ToList()
        Finally
            IO.File.Delete(file)
        End Try
    End Function

    <Fact>
    Public Sub ListsAllComputersOrOneDomain()
        ' Columns are name, domain, platform, major, minor, type and a comment that may hold
        ' spaces or be empty; the expected Types show hexadecimal parsing: 1003 gives 4099, 20
        ' gives 32, a gives 10.
        Const computers As String = "ALPHA SALES 500 10 0 1003 Front desk" & vbLf &
                                    "BRAVO STORE 500 6 1 20 " & vbLf &
                                    "CHARLIE SALES 400 5 2 a Back office printer" & vbLf
        Dim logs As New List(Of LorrinixLogEventArgs)
        Dim all = ListWith(computers, Nothing, logs)
        Assert.Equal({"ComputerDetail : PlatformID 500; Name: ALPHA; VersionMajor: 10; VersionMinor: 0; Type: 4099; Comment: Front desk",
                      "ComputerDetail : PlatformID 500; Name: BRAVO; VersionMajor: 6; VersionMinor: 1; Type: 32; Comment: ",
                      "ComputerDetail : PlatformID 400; Name: CHARLIE; VersionMajor: 5; VersionMinor: 2; Type: 10; Comment: Back office printer"},
                     all.Select(Function(c) c.ToString()))
        ' Only lines whose second column is SALES remain, in file order; BRAVO belongs to STORE.
        Assert.Equal({"ALPHA", "CHARLIE"}, ListWith(computers, "SALES", logs).Select(Function(c) c.Name))
        ' The same list gathered both calls, so a successful listing raises no LogMessage.
        Assert.Empty(logs)
    End Sub

    <Fact>
    Public Sub FailureIsLoggedAndGivesAnEmptyList()
        Dim logs As New List(Of LorrinixLogEventArgs)
        ' A domain that no line names yields an empty list and exactly one Debug message; Single
        ' fails if there were none or several.
        Assert.Empty(ListWith("ALPHA SALES 500 10 0 1003 Front desk" & vbLf, "UNKNOWN", logs))
        Assert.Equal("An Error has occured", logs.Single().Message)
        Assert.Equal(LorrinixLogEventArgs.LogSeverity.Debug, logs.Single().Severity)
    End Sub

    <Fact>
    Public Sub CustomPermissionRules()
        Dim unrestricted As New CustomPermission(PermissionState.Unrestricted)
        Dim none As New CustomPermission(PermissionState.None)
        Assert.True(CType(unrestricted.Copy(), CustomPermission).IsUnrestricted())
        Assert.False(CType(none.Copy(), CustomPermission).IsUnrestricted())

        Assert.False(CType(none.Intersect(unrestricted), CustomPermission).IsUnrestricted())
        ' Intersecting with a None permission hands back that very instance, not a copy.
        Assert.Same(none, unrestricted.Intersect(none))
        Assert.Null(unrestricted.Intersect(Nothing))
        Assert.True(none.IsSubsetOf(none))
        Assert.True(none.IsSubsetOf(unrestricted))
        Assert.False(unrestricted.IsSubsetOf(none))
        Assert.False(unrestricted.IsSubsetOf(Nothing))
        ' A Nothing target counts as the empty permission: only None is a subset of it.
        Assert.True(none.IsSubsetOf(Nothing))

        Dim readBack As New CustomPermission(PermissionState.None)
        readBack.FromXml(unrestricted.ToXml())
        Assert.True(readBack.IsUnrestricted())

        Dim other As New SecurityPermission(PermissionState.None)
        ' Another permission type is refused by both Intersect and IsSubsetOf; the message only
        ' has to start with the resource text.
        Assert.StartsWith(Global.Lorrinix.My.Resources.Argument_WrongType, Assert.Throws(Of ArgumentException)(Function() none.Intersect(other)).Message)
        Assert.Throws(Of ArgumentException)(Function() none.IsSubsetOf(other))
    End Sub

End Class
