Imports Xunit

Public Class ArgumentTests

    <Fact>
    Public Sub UtilitiesRefuseAWrongSecurityToken()
        ' Equal on the whole message means it must be exactly the resource text, with nothing
        ' appended.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() New Utilities("not the token"))
        Assert.Equal(Global.Lorrinix.My.Resources.Argument_SecurityNotSet, ex.Message)
    End Sub

    <Fact>
    Public Sub ApplicationInfoRefusesAnEmptyFileName()
        ' An empty file name is refused the same way.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() New LorrinixApplicationInfo(""))
        Assert.Equal(Global.Lorrinix.My.Resources.Argument_FileNameEmpty, ex.Message)
    End Sub

End Class
