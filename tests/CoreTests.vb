Public Class CoreTests
    Private ReadOnly db As New Databases()

    Private Shared Function NextError(ByVal core As app_Core) As UInteger
        Dim code As UInteger, desc As String = Nothing, severity As app_Core.errSeverity
        Assert.Equal(0UI, core.PopError(code, desc, severity))
        Return code
    End Function

    <Fact>
    Public Sub MissingDatabaseLeavesTheCoreUninitialized()
        Dim core As New app_Core(Path.Combine(db.Folder, "none.sdf"), db.SystemDb, db.Folder)
        Dim ids() As UInteger = Nothing
        Assert.Equal(1UI, core.GetFilterList(1, ids))
        Assert.False(core.AuthUser("admin", "", 0))
        Assert.Equal(1UI, NextError(core))
        Assert.Contains("1: Application core not yet initialized.", core.FormatError())
    End Sub

    <Fact>
    Public Sub FilterTableListsOwnAndPublicSharedFilters()
        Dim core As app_Core = db.Core()
        Dim second As New user With {.Name = "operator"}
        Assert.Equal(0UI, core.AddUser(second))
        For Each f In {New filter With {.Name = "mine"}, New filter With {.Name = "also mine"}}
            Assert.Equal(0UI, core.AddFilter(1, f))
        Next
        Assert.Equal(0UI, core.AddFilter(2, New filter With {.Name = "shared", .PublicShared = True}))
        Assert.Equal(0UI, core.AddFilter(2, New filter With {.Name = "private"}))
        core.ClearErrors()

        Dim table As DataTable = Nothing
        Assert.Equal(0UI, core.GetFilterList(1, True, table))
        Assert.Equal({"1|2", "1|1", "2|1"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("UIDFID"))))
        Assert.Equal({False, False, True}, table.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("PublicShared"))))
        Assert.Equal(0UI, core.GetFilterList(1, False, table))
        Assert.Equal({"1|2", "1|1"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("UIDFID"))))
    End Sub

    <Fact>
    Public Sub AddedUserAuthenticatesWithTheHexHashOfThePassword()
        Dim core As app_Core = db.Core()
        Dim usr As New user With {.Name = "operator", .Password = "secret"}
        Assert.Equal(0UI, core.AddUser(usr))
        Dim uid As UInteger
        Assert.True(core.AuthUser("operator", "E5E9FA1BA31ECD1AE84F75CAAA474F3A663F05F4", uid))
        Assert.Equal(2UI, uid)
    End Sub
End Class
