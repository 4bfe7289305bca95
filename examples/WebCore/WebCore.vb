' Calls the web core as a page does. Usage: mono WebCore.exe <event database> <system database> <error log folder>
Module WebCore

    Function Main(ByVal args() As String) As Integer
        Dim core As New app_Core(args(0), args(1), args(2))

        ' A filter for the administrator (UID 1): messages of level Error (3) or worse.
        Dim item As New filter_item With {.ETID = 1, .EFID = 3, .ValueOperator = filter_item.enumOperator.opLessThanOrEqualTo, .Value = "3"}
        Dim errors As New filter With {.Name = "Errors", .items = New List(Of filter_item) From {item}}
        If core.AddFilter(1, errors) <> 0 Then Return Failed(core)

        Dim filters As DataTable = Nothing
        If core.GetFilterList(1, True, filters) <> 0 Then Return Failed(core)
        Console.WriteLine("Filters:")
        For Each row As DataRow In filters.Rows
            Console.WriteLine(row("UIDFID") & vbTab & row("Name"))
        Next

        Dim events As DataTable = Nothing
        Dim count As UInteger
        If core.GetEvents(1, errors.FID, 0, 10, events, count) <> 0 Then Return Failed(core)
        Console.WriteLine("Events of filter '" & errors.Name & "':")
        Console.WriteLine(String.Join(vbTab, events.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In events.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
        Return 0
    End Function

    Private Function Failed(ByVal core As app_Core) As Integer
        Console.Error.WriteLine(core.FormatError())
        Return 1
    End Function

End Module
