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
        Assert.Contains(" - Login for user 'operator' successful." & vbCrLf, File.ReadAllText(Directory.GetFiles(db.Folder, "*.log").Single()))
        Assert.False(core.AuthUser("operator", "e5e9fa1ba31ecd1ae84f75caaa474f3a663f05f4", uid))
        Assert.Equal(52UI, NextError(core))
        Assert.False(core.AuthUser("nobody", "E5E9FA1BA31ECD1AE84F75CAAA474F3A663F05F4", uid))
        Assert.Equal(51UI, NextError(core))
    End Sub

    Private Shared Function Item(ByVal efid As UInteger, ByVal op As filter_item.enumOperator, ByVal value As String,
                                 Optional ByVal valueEx As String = Nothing, Optional ByVal pred As filter_item.enumPredicate = 0,
                                 Optional ByVal logical As filter_item.enumLogicalOperator = 0) As filter_item
        Return New filter_item With {.ETID = 1, .EFID = efid, .ValueOperator = op, .Value = value, .ValueEx = valueEx,
                                     .ValuePredicate = pred, .LogicalOperator = logical}
    End Function

    Private Sub AddEvents()
        Databases.Run(db.EventDb, "INSERT INTO SyslogEvent (Message, Host, Level) VALUES ('disk full', 'db01', 2), " &
                      "('user login', 'web01', 6), ('link down', 'sw01', 3), ('cron ran', 'db01', 7), ('50% done', NULL, 5)")
    End Sub

    Private Shared Function Messages(ByVal table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Message"))).ToArray()
    End Function

    <Fact>
    Public Sub PushedErrorsArePoppedFormattedClearedAndLogged()
        Dim core As app_Core = db.Core()
        Dim fltr As filter = Nothing
        Assert.Equal(1UI, core.GetFilter(1, 9, fltr))
        Assert.Equal(1UI, core.DeleteFilter(1, 9))
        Dim code As UInteger, desc As String = Nothing, severity As app_Core.errSeverity
        Assert.Equal(0UI, core.PopError(code, desc, severity))
        Assert.Equal({"36", "Cannot delete filter.  Filter ID does not exist.", "Critical"}, {code.ToString(), desc, severity.ToString()})
        Assert.Equal("5: Requested filter not found. (28)" & vbNewLine & vbNewLine, core.FormatError())
        Assert.Equal(1UI, core.PopError(code, desc, severity))
        Assert.Equal(1UI, core.GetFilter(1, 9, fltr))
        core.ClearErrors()
        Assert.Null(core.FormatError())
        ' On Mono the log path's backslash is part of the file name, so the log stands beside the log folder.
        Dim log As String = File.ReadAllText(Directory.GetFiles(db.Folder, "*.log").Single())
        Assert.Contains(" - Requested filter not found. [5]" & vbCrLf, log)
        Assert.Contains(" - Cannot delete filter.  Filter ID does not exist. [36]" & vbCrLf, log)
        ' A log that cannot be opened leaves the error on the stack all the same.
        Dim unlogged As New app_Core(db.EventDb, db.SystemDb, Path.Combine(db.Folder, "none", "logs"))
        Assert.Equal(1UI, unlogged.GetFilter(1, 9, fltr))
        Assert.Equal(5UI, NextError(unlogged))
    End Sub

    <Fact>
    Public Sub FiltersAreAddedReadUpdatedAndDeleted()
        Dim core As app_Core = db.Core()
        Assert.Equal(0UI, core.AddFilter(2, New filter With {.Name = "other user"}))
        Dim fltr As New filter With {.Name = "errors", .items = New List(Of filter_item) From {
            Item(3, filter_item.enumOperator.opLessThanOrEqualTo, "3", logical:=filter_item.enumLogicalOperator.lgopAnd),
            Item(2, filter_item.enumOperator.opEqualTo, "db01", pred:=filter_item.enumPredicate.predIsNot)}}
        Assert.Equal(0UI, core.AddFilter(1, fltr))
        Assert.Equal(1UI, fltr.FID)
        Assert.Equal(0UI, core.AddFilter(1, New filter With {.Name = "second", .items = New List(Of filter_item)}))

        Dim read As filter = Nothing
        Assert.Equal(0UI, core.GetFilter(1, 1, read))
        Assert.Equal({"errors", "False", "1"}, {read.Name, read.PublicShared.ToString(), read.DefaultETID.ToString()})
        Assert.Equal({1UI, 2UI}, read.items.Select(Function(i) i.FIID))
        Assert.Equal({"3 opLessThanOrEqualTo lgopAnd predIs", "db01 opEqualTo lgopNoOp predIsNot"}, read.items.Select(
            Function(i) String.Join(" ", i.Value, i.ValueOperator, i.LogicalOperator, i.ValuePredicate)))
        Dim rows As DataTable = Nothing
        Assert.Equal(0UI, core.GetFilterItems(1, 1, rows))
        Assert.Equal(2, rows.Rows.Count)
        Dim ids() As UInteger = Nothing
        Assert.Equal(0UI, core.GetFilterList(1, ids))
        Assert.Equal({1UI, 2UI}, ids)

        read.Name = "renamed"
        read.PublicShared = True
        read.items = New List(Of filter_item) From {Item(1, filter_item.enumOperator.opLike, "disk")}
        Assert.Equal(0UI, core.UpdateFilter(1, read))
        Assert.Equal(0UI, core.GetFilter(1, 1, read))
        Assert.Equal({"renamed", "True", "disk"}, {read.Name, read.PublicShared.ToString(), read.items.Single().Value})

        Assert.Equal(0UI, core.DeleteFilter(1, 1))
        Assert.Equal(1UI, core.GetFilter(1, 1, read))
        Assert.Equal(0UI, core.GetFilterItems(1, 1, rows))
        Assert.Equal(0, rows.Rows.Count)
    End Sub

    <Fact>
    Public Sub UnknownFiltersAndNothingGiveTheirErrors()
        Dim core As app_Core = db.Core()
        Dim ids() As UInteger = Nothing, table As DataTable = Nothing
        Assert.Equal(1UI, core.GetFilterList(1, ids))
        Assert.Equal(2UI, NextError(core))
        Assert.Equal(1UI, core.GetFilterList(1, True, table))
        Assert.Equal(2UI, NextError(core))
        Assert.Equal(1UI, core.AddFilter(1, Nothing))
        Assert.Equal(34UI, NextError(core))
        Assert.Equal(1UI, core.UpdateFilter(1, Nothing))
        Assert.Equal(7UI, NextError(core))
        Assert.Equal(1UI, core.UpdateFilter(1, New filter With {.FID = 4}))
        Assert.Equal(8UI, NextError(core))
        Dim count As UInteger
        Assert.Equal(1UI, core.GetEventCount(1, 4, count))
        Assert.Equal(5UI, NextError(core))
        Assert.Equal(1UI, core.GetEvents(1, 4, 0, 10, table, count))
        Assert.Equal(5UI, NextError(core))
    End Sub

    <Fact>
    Public Sub HighlightsAreAddedReadUpdatedAndDeleted()
        Dim core As app_Core = db.Core()
        Dim hl As New highlight With {.items = {New highlight_item With {.ETID = 1, .EFID = 1, .StringMatch = "disk", .fxBold = True}}}
        Assert.Equal(0UI, core.AddHighlight(1, hl))
        Assert.Equal(1UI, hl.HID)
        Dim read As highlight = Nothing
        Assert.Equal(0UI, core.GetHighlight(1, 1, read))
        Assert.Equal({"disk", "True", "False", "True", "#000000"}, {read.items(0).StringMatch, read.items(0).fxBold.ToString(),
                     read.items(0).fxItalic.ToString(), read.items(0).IgnoreCase.ToString(), read.items(0).fxForeColor})
        read.PublicShared = True
        read.items = {New highlight_item With {.StringMatch = "down"}, New highlight_item With {.StringMatch = "up"}}
        Assert.Equal(0UI, core.UpdateHighlight(1, read))
        Assert.Equal(0UI, core.GetHighlight(1, 1, read))
        Assert.True(read.PublicShared)
        Assert.Equal({"down", "up"}, read.items.Select(Function(i) i.StringMatch))
        Dim ids() As UInteger = Nothing
        Assert.Equal(0UI, core.GetHighlightList(2, ids))
        Assert.Equal({1UI}, ids)

        Assert.Equal(0UI, core.DeleteHighlight(1, 1))
        Assert.Equal(1UI, core.GetHighlight(1, 1, read))
        Assert.Equal(21UI, NextError(core))
        Assert.Equal(0UI, core.AddHighlight(1, hl))
        Assert.Equal(0UI, core.GetHighlight(1, 1, read))
        Assert.Equal({"disk"}, read.items.Select(Function(i) i.StringMatch))
        Assert.Equal(0UI, core.DeleteHighlight(1, 1))
        Assert.Equal(1UI, core.DeleteHighlight(1, 1))
        Assert.Equal(37UI, NextError(core))
        Assert.Equal(1UI, core.UpdateHighlight(1, Nothing))
        Assert.Equal(23UI, NextError(core))
        Assert.Equal(1UI, core.AddHighlight(1, Nothing))
        Assert.Equal(35UI, NextError(core))
    End Sub

    <Fact>
    Public Sub EventTypesAndFieldsAreListed()
        Dim core As app_Core = db.Core()
        Dim table As DataTable = Nothing, ids() As UInteger = Nothing
        Assert.Equal(0UI, core.GetEventTypeList(table))
        Assert.Equal("SyslogEvent", table.Rows(0)("SQLName"))
        Assert.Equal(0UI, core.GetEventTypeList(ids))
        Assert.Equal({1UI}, ids)
        Dim etyp As event_type = Nothing
        Assert.Equal(0UI, core.GetEventType(1, etyp))
        Assert.Equal({"SyslogEvent", "Syslog Message"}, {etyp.EntityName, etyp.EventName})
        Assert.Equal({"Message", "Host", "Level"}, etyp.items.Select(Function(f) f.Name))
        Assert.Equal(event_field.enumFieldType.dbInteger, etyp.items(2).EFDTID)
        Assert.Equal(0UI, core.GetEventFieldList(1, table))
        Assert.Equal({"Message", "Host", "Level"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FieldName"))))
        Assert.Equal(0UI, core.GetEventFieldDataTypeList(1, table))
        Assert.Equal(3, table.Rows.Count)
        Dim efdtid As UInteger
        Assert.Equal(0UI, core.GetEventFieldDataType(1, 1, efdtid))
        Assert.Equal(1UI, efdtid)
        Assert.Equal(1UI, core.GetEventType(7, etyp))
        Assert.Equal(39UI, NextError(core))
        Assert.Equal(1UI, core.GetEventFieldList(7, table))
        Assert.Equal(57UI, NextError(core))
    End Sub

    <Fact>
    Public Sub EachOperatorSelectsAndCountsItsEvents()
        Dim core As app_Core = db.Core()
        AddEvents()
        Dim cases As New List(Of Tuple(Of filter_item, String()))
        cases.Add(Tuple.Create(Item(2, filter_item.enumOperator.opEqualTo, "db01"), {"cron ran", "disk full"}))
        cases.Add(Tuple.Create(Item(3, filter_item.enumOperator.opLessThan, "3"), {"disk full"}))
        cases.Add(Tuple.Create(Item(3, filter_item.enumOperator.opLessThanOrEqualTo, "3"), {"link down", "disk full"}))
        cases.Add(Tuple.Create(Item(3, filter_item.enumOperator.opGreaterThan, "6"), {"cron ran"}))
        cases.Add(Tuple.Create(Item(3, filter_item.enumOperator.opGreaterThanOrEqualTo, "6"), {"cron ran", "user login"}))
        cases.Add(Tuple.Create(Item(1, filter_item.enumOperator.opLike, "%"), {"50% done"}))
        cases.Add(Tuple.Create(Item(3, filter_item.enumOperator.opInTheList, "2, 7"), {"cron ran", "disk full"}))
        cases.Add(Tuple.Create(Item(3, filter_item.enumOperator.opBetween, "3", "5"), {"50% done", "link down"}))
        cases.Add(Tuple.Create(Item(2, filter_item.enumOperator.opNull, Nothing), {"50% done"}))
        cases.Add(Tuple.Create(Item(2, filter_item.enumOperator.opNull, Nothing, pred:=filter_item.enumPredicate.predIsNot),
                               {"cron ran", "link down", "user login", "disk full"}))
        For Each c In cases
            Dim fltr As New filter With {.items = New List(Of filter_item) From {c.Item1}}
            Assert.Equal(0UI, core.AddFilter(1, fltr))
            Dim table As DataTable = Nothing, count As UInteger
            Assert.Equal(0UI, core.GetEvents(1, fltr.FID, 0, 10, table, count))
            Assert.Equal(c.Item2, Messages(table))
            Assert.Equal(0UI, core.GetEventCount(1, fltr.FID, count))
            Assert.Equal(CUInt(c.Item2.Length), count)
        Next
    End Sub

    <Fact>
    Public Sub FilterItemsJoinAsWrittenAndPageNewestFirst()
        Dim core As app_Core = db.Core()
        AddEvents()
        Dim fltr As New filter With {.items = New List(Of filter_item) From {
            Item(2, filter_item.enumOperator.opEqualTo, "db01", logical:=filter_item.enumLogicalOperator.lgopOr),
            Item(3, filter_item.enumOperator.opLessThanOrEqualTo, "3", logical:=filter_item.enumLogicalOperator.lgopAnd),
            Item(1, filter_item.enumOperator.opLike, "cron", pred:=filter_item.enumPredicate.predIsNot)}}
        Assert.Equal(0UI, core.AddFilter(1, fltr))
        Dim table As DataTable = Nothing, count As UInteger
        Assert.Equal(0UI, core.GetEvents(1, fltr.FID, 0, 10, table, count))
        Assert.Equal({"cron ran", "link down", "disk full"}, Messages(table))
        Assert.Equal({"Message", "Host", "Level"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(0UI, core.GetEventCount(1, fltr.FID, count))
        Assert.Equal(3UI, count)
        Assert.Equal(0UI, core.GetEvents(1, fltr.FID, 1, 1, table, count))
        Assert.Equal({"link down"}, Messages(table))
        Assert.Equal(0UI, core.GetEvents(1, fltr.FID, 2, 5, table, count))
        Assert.Equal({"disk full"}, Messages(table))

        Dim sql As String = Nothing
        Assert.Equal(0UI, core.TestFilter(1, fltr, sql))
        Assert.Equal("SELECT Message AS [Message], Host AS [Host], Level AS [Level] FROM SyslogEvent WHERE (Host = 'db01') OR " &
                     "(Level <= 3) AND (NOT Message LIKE '%cron%' ESCAPE '\' ) ", sql)
        fltr.items(2).LogicalOperator = filter_item.enumLogicalOperator.lgopAnd
        Assert.Equal(1UI, core.TestFilter(1, fltr, sql))
        Assert.Equal(80UI, NextError(core))
    End Sub

    <Fact>
    Public Sub FiltersWithoutItemsAndCustomFiltersSelectTheirEvents()
        Dim core As app_Core = db.Core()
        AddEvents()
        Dim plain As New filter With {.items = New List(Of filter_item)}
        Dim custom As New filter With {.Custom = True, .CustomSQL = "SELECT Message, Level FROM SyslogEvent WHERE Level > 5"}
        Assert.Equal(0UI, core.AddFilter(1, plain))
        Assert.Equal(0UI, core.AddFilter(1, custom))
        Dim table As DataTable = Nothing, count As UInteger
        Assert.Equal(0UI, core.GetEvents(1, plain.FID, 0, 10, table, count))
        Assert.Equal({"50% done", "cron ran", "link down", "user login", "disk full"}, Messages(table))
        Assert.Equal(0UI, core.GetEventCount(1, plain.FID, count))
        Assert.Equal(5UI, count)
        Assert.Equal(0UI, core.GetEvents(1, custom.FID, 0, 10, table, count))
        Assert.Equal({"cron ran", "user login"}, Messages(table))
        Assert.Equal(0UI, core.GetEventCount(1, custom.FID, count))
        Assert.Equal(2UI, count)
        Assert.Equal(0UI, core.GetEventCountEx("SyslogEvent", "SELECT COUNT(*) FROM SyslogEvent WHERE Host='db01'", count))
        Assert.Equal(2UI, count)
        Dim stale As New filter With {.Custom = True, .CustomSQL = "SELECT Mesage FROM SyslogEvent"}
        Assert.Equal(0UI, core.AddFilter(1, stale))
        Assert.Equal(1UI, core.GetEvents(1, stale.FID, 0, 10, table, count))
        Assert.Equal(3UI, NextError(core))

        Dim sql As String = Nothing
        Assert.Equal(0UI, core.TestFilter(1, plain, sql))
        Assert.Equal("SELECT Message AS [Message], Host AS [Host], Level AS [Level] FROM SyslogEvent", sql)
        Assert.Equal(0UI, core.TestFilter(1, custom, sql))
        Assert.Equal(custom.CustomSQL, sql)
    End Sub

    <Fact>
    Public Sub LookupValuesComeFromTheEnumOrTheEventTable()
        Dim core As app_Core = db.Core()
        AddEvents()
        Dim table As DataTable = Nothing, count As UInteger
        Assert.Equal(0UI, core.GetEventFieldLookupDataCount(1, 3, count))
        Assert.Equal(8UI, count)
        Assert.Equal(0UI, core.GetEventFieldLookupData(1, 3, 2, 3, table, count))
        Assert.Equal({"2|Critical", "3|Error", "4|Warning"}, table.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)))
        Assert.Equal(0UI, core.GetEventFieldLookupDataCount(1, 2, count))
        Assert.Equal(4UI, count)
        Assert.Equal(0UI, core.GetEventFieldLookupData(1, 2, 1, 2, table, count))
        Assert.Equal({"web01|web01", "sw01|sw01"}, table.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)))
    End Sub

    <Fact>
    Public Sub UsersAreAddedReadUpdatedAndListed()
        Dim core As app_Core = db.Core()
        Dim usr As New user With {.Name = "operator", .Password = "secret", .URLSense = True}
        Assert.Equal(0UI, core.AddUser(usr))
        Assert.Equal(2UI, usr.UID)
        Assert.Equal(1UI, core.AddUser(New user With {.Name = "operator"}))
        Assert.Equal(49UI, NextError(core))
        Dim read As user = Nothing
        Assert.Equal(0UI, core.GetUser(2, read))
        Assert.Equal({"operator", "True", "50"}, {read.Name, read.URLSense.ToString(), read.RowsPerPage.ToString()})
        read.RowsPerPage = 25
        read.URLSense = False
        Assert.Equal(0UI, core.UpdateUser(2, read))
        Assert.Equal(0UI, core.GetUser(2, read))
        Assert.Equal({"False", "25"}, {read.URLSense.ToString(), read.RowsPerPage.ToString()})
        Dim ids() As UInteger = Nothing, table As DataTable = Nothing
        Assert.Equal(0UI, core.GetUserList(ids))
        Assert.Equal({1UI, 2UI}, ids)
        Assert.Equal(0UI, core.GetUsers(table))
        Assert.Equal({"admin", "operator"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        Assert.Equal(1UI, core.GetUser(9, read))
        Assert.Equal(54UI, NextError(core))
        Assert.Equal(1UI, core.UpdateUser(9, read))
        Assert.Equal(56UI, NextError(core))
    End Sub
End Class
