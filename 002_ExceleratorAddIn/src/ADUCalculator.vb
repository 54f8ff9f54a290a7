Imports Dorsatix.IDO
Imports Dorsatix.IDO.Protocol

''' <summary>
''' The average daily usage of purchased materials (material type M, source P) in the default
''' warehouse, over the material-transaction usage of the last 13 weeks and the planned demand of
''' the next 4 weeks, read as the simulator reads them: (usage + demand) / (17 weeks x 5 working
''' days).
''' </summary>
Public Class ADUCalculator
    ''' <summary>
    ''' The usage window reaches 7 × 13 = 91 days back and the demand horizon 7 × 4 = 28 days ahead.
    ''' The same two counts also set the divisor in Calculate.
    ''' </summary>
    Private Const HistoryWeeks As Integer = 13
    Private Const DemandWeeks As Integer = 4

    Public Function CalculateAsync(url As String, user As String, password As String, config As String) As Task(Of ADUDataSet.OutputDataDataTable)
        ' Runs the whole calculation on a thread-pool thread. A failed logon or any service error
        ' surfaces as the faulted task's exception; nothing is thrown here.
        Return Task.Run(Function() Calculate(url, user, password, config))
    End Function

    Private Function Calculate(url As String, user As String, password As String, config As String) As ADUDataSet.OutputDataDataTable
        ' One client serves all four loads and is disposed when Calculate returns or throws.
        Using client As New Client(url, IDOProtocol.Http)
            Dim session As OpenSessionResponseData = client.OpenSession(user, password, config)
            If Not session.LogonSucceeded Then Throw New Exception("Unable to open session: " & session.Result.ToString())
            ' Only the first row's first value is used, and with no rows whse is Nothing. Single
            ' quotes in the code are doubled so it stays one literal inside the filter below.
            Dim whse As String = Load(client, "SLInvParms", "DefWhse", "").Select(Function(r) r(0)).FirstOrDefault()
            Dim items = Load(client, "SLItems", "Item,Description", "MatlType = 'M' AND PMTCode = 'P'")
            ' Counts transactions of types S, I, W, G and T from 91 days ago up to, but not
            ' including, this time tomorrow. T counts only when Qty is negative and Loc is not
            ' TRANSIT. G counts only with RefType F, and W counts except with RefType P or R.
            Dim usage = Load(client, "SLMatltrans", "Item,Qty",
                             "(Whse = '" & Replace(whse, "'", "''") & "' AND Qty <> 0 AND " &
                             "TransDate >= '" & Date.Now.AddDays(-7 * HistoryWeeks).ToString("yyyy-MM-dd HH:mm:ss") & "' AND TransDate < '" & Date.Now.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss") & "') AND " &
                             "(TransType IN ('S','I','W','G','T')) AND (TransType <> 'T' OR (Qty < 0 AND Loc <> 'TRANSIT')) AND " &
                             "(TransType <> 'G' OR RefType = 'F') AND (TransType <> 'W' OR (RefType <> 'P' AND RefType <> 'R'))")
            ' DueDate has no lower bound, so overdue requirements are counted along with those due
            ' in the next 28 days.
            Dim demand = Load(client, "SLPlanningDetails", "Item,QtyReq",
                              "RcptRqmt = 'Q' AND QtyReq <> 0 AND DueDate <= '" & Date.Now.AddDays(7 * DemandWeeks).ToString("yyyy-MM-dd HH:mm:ss") & "'")
            Dim result As New ADUDataSet.OutputDataDataTable()
            For Each item In items
                ' Usage is summed as absolute values, so quantities of −10 and −5 give 15, while
                ' demand is summed with its sign. Val reads the leading number of each text value.
                ' Each item rescans both lists in full.
                Dim used As Decimal = usage.Where(Function(u) u(0) = item(0)).Sum(Function(u) Math.Abs(CDec(Val(u(1)))))
                Dim needed As Decimal = demand.Where(Function(d) d(0) = item(0)).Sum(Function(d) CDec(Val(d(1))))
                If used <> 0 OrElse needed <> 0 Then
                    ' Example: used 170 and needed 30 give 200 / 85 = 2.352941…, stored as 2.3529.
                    ' Values are positional and follow the table's Item, Description, HistoryQty,
                    ' DemandQty, ADU column order.
                    result.Rows.Add(item(0), item(1), used, needed, Math.Round((used + needed) / ((HistoryWeeks + DemandWeeks) * 5), 4))
                End If
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' The rows of a collection as the text of each property, in property-list order.
    ''' </summary>
    Private Shared Function Load(client As Client, collection As String, properties As String, filter As String) As List(Of String())
        Dim request As New LoadCollectionRequestData() With {.IDOName = collection, .PropertyList = New PropertyList(properties), .Filter = filter, .RecordCap = 0}
        Dim response As LoadCollectionResponseData = client.LoadCollection(request)
        Return response.Items.Select(Function(i) i.PropertyValues.Select(Function(v) v.Value).ToArray()).ToList()
    End Function
End Class
