' Runs an inventory buffer simulation for one warehouse and writes the results to a spreadsheet
' or, failing that, a CSV file. Run picks candidate items from the remote data service, keeps only
' those that BuildPopularityIndex finds in recent transactions or planned demand, and hands each
' item's row to CalcBufferDataADO. CalcBufferDataADO fills in usage, deviation, safety stock,
' buffer levels and statuses, and records dated history and forecast rows in the shared
' SimulationData. ExportSimulationTable then flattens those tables into OutputData and
' OutputTotals, and CreateExcel writes them, falling back to ExportCSV. Cancel only sets a flag,
' which the long steps check and turn into an exception, and the date helpers move dates forward
' past weekends and a fixed set of holidays.
Imports System.ComponentModel
Imports System.IO

Public Class Simulator
    ''' <summary>
    ''' Supplies connection details, the item cap and the service level text; Run also increments
    ''' and saves its RunCount.
    ''' </summary>
    Private _settings As Options = Nothing
    Private _whseDefault As String = ""
    ''' <summary>
    ''' Created afresh on each Run. CalcBufferDataADO writes the item, history and forecast tables,
    ''' and ExportSimulationTable reads them back to build OutputData and OutputTotals.
    ''' </summary>
    Private _simData As SimulationData = Nothing
    ''' <summary>
    ''' Built in Run before any query. GetDateSupplyReceipt and BuildPopularityIndex also query
    ''' through it, so they only work after Run has set it.
    ''' </summary>
    Private _ido As Integral.IDO.Adapter = Nothing
    ''' <summary>
    ''' Filled on first read by the ServiceFactors property and kept for the life of the instance.
    ''' </summary>
    Private _serviceFactors As Dictionary(Of String, Decimal)
    ''' <summary>
    ''' Set by Cancel and checked between steps. Run never resets it, so once it is set, later Runs
    ''' on the same instance stop at the first check.
    ''' </summary>
    Private _canceled As Boolean = False
    Private _log As DebugLog = Nothing
    Private Class WarehouseItem
        Public Property Whse As String
        Public Property Item As String
        Public Property QtyOnHand As Decimal
        Public Property QtyOrdered As Decimal
        Public Property QtyTrans As Decimal
        Public Property QtyWip As Decimal
    End Class
    ''' <summary>
    ''' One dated quantity. It is used for both past usage and future demand, and the quantities are
    ''' summed per working day before they are stored.
    ''' </summary>
    Private Class ItemTransaction
        Public Property TransDate As Date
        Public Property Qty As Decimal
    End Class
    Private Class DailyBucketItem
        Public Property Item As String = ""
        Public Property Qty As Decimal = 0D
        Public Sub New(item As String, qty As Decimal)
            Me.Item = item
            Me.Qty = qty
        End Sub
    End Class
    ''' <summary>
    ''' A week number counted on the current year's week numbering. ExportSimulationTable uses it to
    ''' place dated quantities into the History and Future columns.
    ''' </summary>
    Private Class WeeklyQuantity
        Public Property Week As Integer
        Public Property Qty As Decimal
    End Class


    ''' <summary>
    ''' Keyed by the exact text of the service level, such as "95%". CalcBufferDataADO indexes it
    ''' with _settings.SimServiceLevel, so a level missing from this table raises a
    ''' KeyNotFoundException and ends the run. The factor scales safety stock linearly: at "95%"
    ''' (1.64), a deviation of 10 and an adjusted lead time of 3 give a safety stock of 49.2.
    ''' </summary>
    Private ReadOnly Property ServiceFactors As Dictionary(Of String, Decimal)
        Get
            If _serviceFactors Is Nothing Then _serviceFactors = New Dictionary(Of String, Decimal) From {{"50%", 0},
                                                                                                           {"55%", 0.13},
                                                                                                           {"60%", 0.25},
                                                                                                           {"65%", 0.39},
                                                                                                           {"70%", 0.52},
                                                                                                           {"75%", 0.67},
                                                                                                           {"80%", 0.84},
                                                                                                           {"81%", 0.88},
                                                                                                           {"82%", 0.92},
                                                                                                           {"83%", 0.95},
                                                                                                           {"84%", 0.99},
                                                                                                           {"85%", 1.04},
                                                                                                           {"86%", 1.08},
                                                                                                           {"87%", 1.13},
                                                                                                           {"88%", 1.17},
                                                                                                           {"89%", 1.23},
                                                                                                           {"90%", 1.28},
                                                                                                           {"91%", 1.34},
                                                                                                           {"92%", 1.41},
                                                                                                           {"93%", 1.48},
                                                                                                           {"94%", 1.55},
                                                                                                           {"95%", 1.64},
                                                                                                           {"96%", 1.75},
                                                                                                           {"97%", 1.88},
                                                                                                           {"98%", 2.05},
                                                                                                           {"99%", 2.33},
                                                                                                           {"99.5%", 2.58},
                                                                                                           {"99.6%", 2.65},
                                                                                                           {"99.7%", 2.75},
                                                                                                           {"99.8%", 2.88},
                                                                                                           {"99.9%", 3.09},
                                                                                                           {"99.99%", 3.72}}
            Return _serviceFactors
        End Get
    End Property
    ''' <summary>
    ''' History window in weeks. It sets the transaction start date 13 × 7 = 91 days back, and the
    ''' history ADU divisor to 13 × 5 = 65 working days.
    ''' </summary>
    Private ReadOnly _aduHistoryUsage As Integer = 13
    ''' <summary>
    ''' Future window in weeks. It sets the planning end date 4 × 7 = 28 days ahead, and the future
    ''' ADU divisor to 4 × 5 = 20 working days.
    ''' </summary>
    Private ReadOnly _aduFutureDemand As Integer = 4
    Private ReadOnly _aduMinimumHistory As Integer = 1
    ''' <summary>
    ''' The history and future weights form four pairs: 0.5/0.5, 0.4/0.6, 0.3/0.7 and 0.2/0.8. Each
    ''' pair sums to 1, and the larger the change between history and future ADU, the more weight
    ''' goes to the future side.
    ''' </summary>
    Private ReadOnly _wtHistory0 As Decimal = 0.5D
    Private ReadOnly _wtHistory1 As Decimal = 0.4D
    Private ReadOnly _wtHistory2 As Decimal = 0.3D
    Private ReadOnly _wtHistory3 As Decimal = 0.2D
    Private ReadOnly _wtFuture0 As Decimal = 0.5D
    Private ReadOnly _wtFuture1 As Decimal = 0.6D
    Private ReadOnly _wtFuture2 As Decimal = 0.7D
    Private ReadOnly _wtFuture3 As Decimal = 0.8D
    ''' <summary>
    ''' Upper bounds on the relative ADU change that pick the weight pair. A change of up to 10%
    ''' uses pair 0, up to 30% pair 1, up to 50% pair 2, and anything above that pair 3.
    ''' </summary>
    Private ReadOnly _wtPctChange0 As Decimal = 0.1D
    Private ReadOnly _wtPctChange1 As Decimal = 0.3D
    Private ReadOnly _wtPctChange2 As Decimal = 0.5D
    ''' <summary>
    ''' Exponent applied to each item's lead time before it enters the safety stock. At 0.5 it acts
    ''' as a square root, so a lead time of 9 becomes 3. The value is also stored on each item row.
    ''' </summary>
    Private ReadOnly _simBetaFactor As Decimal = 0.5D
    ''' <summary>
    ''' A relative name. Run resolves it against the current directory, and CreateExcel opens the
    ''' file rather than creating it, so a workbook with "Data" and "Totals" sheets must already
    ''' exist there.
    ''' </summary>
    Private _excelDataPath As String = "PullItemSimulationExport.xlsx"
    ''' <summary>
    ''' Used in the item filter as the text "1.99"; only items whose unit cost is greater than it
    ''' are loaded.
    ''' </summary>
    Private _minUnitCost As Decimal = 1.99D
    ''' <summary>
    ''' Together with _defPMTCode, this restricts the loaded items to material type "M" and source
    ''' code "P".
    ''' </summary>
    Private ReadOnly _defMatlType As String = "M"
    Private ReadOnly _defPMTCode As String = "P"
    ''' <summary>
    ''' Both window fields are recomputed from the clock at the start of each Run.
    ''' BuildPopularityIndex and CalcBufferDataADO then use the same bounds, so the item filter and
    ''' the per-item queries agree.
    ''' </summary>
    Private _mtranStartDate As Date = DateTime.Now
    Private _apsEndDate As Date = DateTime.Now

    ''' <summary>
    ''' Only stores the two references; no connection is made until Run is called.
    ''' </summary>
    Public Sub New(ByRef settings As Options, ByRef log As DebugLog)
        _settings = settings
        _log = log
    End Sub

    ''' <summary>
    ''' Performs the whole simulation and reports progress through the worker on a 0–100 scale.
    ''' Cancellation and all errors surface as exceptions to the caller, after Finally has reported
    ''' progress 1.
    ''' </summary>
    Public Sub Run(ByRef worker As BackgroundWorker)
        Dim startTime, endTime As DateTime
        Dim diff As TimeSpan
        Try
            'test access to output file
            Dim fi As FileInfo
            ' If the name cannot be turned into a FileInfo, the relative path is kept and used as
            ' it is.
            Try
                fi = New FileInfo(_excelDataPath)
                _excelDataPath = fi.FullName
            Catch
            End Try
            ' Checked before any loading, so the user is told to close the workbook before the
            ' long run starts. CreateExcel checks again at export time.
            If IsFileLocked(_excelDataPath) Then
                Throw New Exception("Please close the selected output file before running the simulation: " & _excelDataPath)
            End If

            ' Progress 0 is reported at the start and again before export.
            worker.ReportProgress(0)

            If _canceled Then Throw New Exception("Simulation was canceled.")
            startTime = DateTime.Now

            ' The count is saved before the limits are enforced and before the activity check, so
            ' a run that exits right after still counts.
            _settings.RunCount += 1
            _settings.Save()
            _settings.EnforceLimits()

            ' An inactive application returns without output or error; the Finally block still
            ' reports progress 1.
            If Not _settings.IsApplicationActive Then Exit Sub
            If _settings.IsKeyValid Then
                _log.Add("Site:" & vbTab & _settings.LicenseSite)
                _log.Add("AppDB:" & vbTab & _settings.LicenseDatabase)
                _log.Add("Exp:" & vbTab & _settings.LicenseExpDate)
                Dim licenseKey As String = CStr(_settings.LicenseKey)
                ' All but the last four characters are masked, so a key "ABCDEFGH" is logged as
                ' "****EFGH".
                If Len(licenseKey) > 4 Then licenseKey = New String("*"c, licenseKey.Length - 4) & Right(licenseKey, 4)
                _log.Add("Key:" & vbTab & licenseKey)
                _log.Add(" ")
            End If

            ' The adapter is built from the saved connection settings, and ValidateClient is
            ' called before the first query.
            _ido = New Integral.IDO.Adapter(_settings.IdoServerName, _settings.IdoServerConfig, _settings.IsIdoServerHTTPS, _settings.IdoUsername, _settings.IdoPassword, _settings.IdoConfig)
            _log.Add("Connecting to: " & _ido.URL)
            _log.Add(" ")
            _log.Add("Username: " & _settings.IdoUsername)
            _log.Add("Config: " & _settings.IdoConfig)
            _log.Add(" ")
            _ido.ValidateClient()

            ' The default warehouse read here scopes the stock, purchase line and transaction
            ' queries for every item.
            _whseDefault = _ido.GetScalar("SLInvParms", "DefWhse", "", "")


            _simData = New SimulationData()

            If _canceled Then Throw New Exception("Simulation was canceled.")

            Dim itemCount As Integer = _settings.ItemCount

            'define date ranges here
            _mtranStartDate = DateTime.Now.AddDays(-1 * _aduHistoryUsage * 7)
            _apsEndDate = DateTime.Now.AddDays(_aduFutureDemand * 7)

            _log.Add("Buffering item data.")

            ' Loads at most itemCount items with material type M, source code P and unit cost
            ' above the minimum, highest year-to-date usage first. The extra column holds each
            ' item's count from BuildPopularityIndex.
            Dim itemData As DataTable = _ido.Load("SLItems",
                                                  "DaysSupply,Description,Item,LeadTime,LowLevel,MatlType,OrderMin,OrderMult,PlanCode,PMTCode,ProductCode,UnitCost",
                                                  "MatlType = '" & _defMatlType & "' AND PMTCode = '" & _defPMTCode & "' AND UnitCost > '" & _minUnitCost.ToString("0.00") & "'",
                                                  "QtyUsedYtd DESC",
                                                  itemCount)
            itemData.Columns.Add("Popularity Index", GetType(Integer))

            If _canceled Then Throw New Exception("Simulation was canceled.")

            _log.Add("Building item popularity index.")
            Dim itemsPopIndex As Dictionary(Of String, Integer) = BuildPopularityIndex(_whseDefault, _mtranStartDate, _apsEndDate)
            ' Items with no qualifying transaction or planned demand row in the window are
            ' deleted. The deletions take effect at AcceptChanges, so the row count afterwards
            ' covers only the kept items, and each kept item has a key in itemsPopIndex.
            For Each itemRow As DataRow In itemData.Rows
                Dim itm As String = Integral.IDO.Tools.GetString(itemRow, "Item")
                If Not itemsPopIndex.ContainsKey(itm) Then
                    itemRow.Delete()
                Else
                    itemRow("Popularity Index") = itemsPopIndex(itm)
                End If
            Next
            itemData.AcceptChanges()

            Dim uniqueItemsFound As Integer = itemData.Rows.Count
            Dim itemsProcessed As Integer = 0
            Dim progress As Integer = 0

            _log.Add("Number of unique items found: " & uniqueItemsFound.ToString())
            _log.Add(" ")
            worker.ReportProgress(1)
            If _canceled Then Throw New Exception("Simulation was canceled.")

            ' Select returns a separate array ordered by descending popularity, so the most active
            ' items are processed first.
            For Each dr As DataRow In itemData.Select("", "[Popularity Index] DESC")
                If _canceled Then Throw New Exception("Simulation was canceled.")
                Dim itm As String = Integral.IDO.Tools.GetString(dr, "Item")
                itemsProcessed += 1
                ' Percentage of items done, rounded half away from zero. With 8 items, the 3rd
                ' gives 37.5, which becomes 38. With 300 items, the 1st gives 0.33, which rounds
                ' to 0 and is then raised to 1.
                progress = Convert.ToInt32(Math.Round(CDec((itemsProcessed / uniqueItemsFound) * 100D), 0, MidpointRounding.AwayFromZero))
                If progress = 0 Then progress = 1
                _log.Add("Buffer Data processing started for Item='" & itm & "'  (" & itemsProcessed.ToString() & "/" & uniqueItemsFound.ToString() & ")")
                _log.Add(".   Processing " & _whseDefault & "/" & itm)
                _log.Add(".   Popularity Index: " & itemsPopIndex(itm).ToString())

                Dim qtyOnHand As Decimal = 0D
                Dim qtyOrdered As Decimal = 0D
                Dim qtyTrans As Decimal = 0D
                Dim qtyWip As Decimal = 0D
                ' Single quotes are doubled so the item and warehouse stay literal inside the
                ' filter. With no item/warehouse row, all four quantities stay 0.
                Dim dtItemWhse As DataTable = _ido.Load("SLItemwhses", "QtyOnHand,QtyOrdered,QtyTrans,QtyWip", "Item = '" & Replace(itm, "'", "''") & "' AND Whse = '" & Replace(_whseDefault, "'", "''") & "'", "", 1)
                If dtItemWhse.Rows.Count > 0 Then
                    qtyOnHand = Integral.IDO.Tools.GetDecimal(dtItemWhse.Rows(0), "QtyOnHand")
                    qtyOrdered = Integral.IDO.Tools.GetDecimal(dtItemWhse.Rows(0), "QtyOrdered")
                    qtyTrans = Integral.IDO.Tools.GetDecimal(dtItemWhse.Rows(0), "QtyTrans")
                    qtyWip = Integral.IDO.Tools.GetDecimal(dtItemWhse.Rows(0), "QtyWip")
                End If

                Dim qtyFirmPos As Decimal = 0D
                ' Purchase order lines with Stat 'P' and RefType 'I' for this item and warehouse
                ' are summed into qtyFirmPos.
                Dim dtItemFPO As DataTable = _ido.Load("SLPoitems", "QtyOrdered",
                                                              "Stat = 'P' AND RefType = 'I' AND Item = '" & Replace(itm, "'", "''") & "' AND Whse = '" & Replace(_whseDefault, "'", "''") & "'",
                                                              "", 0)
                For Each drfpo As DataRow In dtItemFPO.Rows
                    qtyFirmPos += Integral.IDO.Tools.GetDecimal(drfpo, "QtyOrdered")
                Next
                If _canceled Then Throw New Exception("Simulation was canceled.")


                'load item info
                Dim itemRecord As SimulationData.PullItemSimRow = _simData.PullItemSim.NewPullItemSimRow
                itemRecord.whse = _whseDefault
                itemRecord.pull_item = itm

                itemRecord.BetaFactor = _simBetaFactor
                ' Turns the level text into a fraction, so "99.5%" becomes 0.995. The text must
                ' parse as a number once the percent sign is removed.
                itemRecord.service_level = CDec(_settings.SimServiceLevel.Replace("%", "")) / 100D
                itemRecord.qty_on_hand = qtyOnHand
                ' Everything still to arrive counts as on order. For example, 10 ordered + 5 in
                ' WIP + 0 in transit + 20 on purchase lines = 35, and the statuses and supply days
                ' use this total.
                itemRecord.qty_ordered = qtyOrdered + qtyWip + qtyTrans + qtyFirmPos

                itemRecord.lead_time = Integral.IDO.Tools.GetInteger(dr, "LeadTime")
                itemRecord.order_min = Integral.IDO.Tools.GetDecimal(dr, "OrderMin")
                itemRecord.order_mult = Integral.IDO.Tools.GetDecimal(dr, "OrderMult")
                itemRecord.days_supply = Integral.IDO.Tools.GetDecimal(dr, "DaysSupply")
                itemRecord.description = Integral.IDO.Tools.GetString(dr, "Description")
                itemRecord.low_level = Integral.IDO.Tools.GetDecimal(dr, "LowLevel")
                itemRecord.matl_type = Integral.IDO.Tools.GetString(dr, "MatlType")
                itemRecord.plan_code = Integral.IDO.Tools.GetString(dr, "PlanCode")
                itemRecord.p_m_t_code = Integral.IDO.Tools.GetString(dr, "PMTCode")
                itemRecord.product_code = Integral.IDO.Tools.GetString(dr, "ProductCode")
                itemRecord.unit_cost = Integral.IDO.Tools.GetDecimal(dr, "UnitCost")

                ' Stores the popularity count, which is exported as Popularity_Index.
                itemRecord.total_data_points = itemsPopIndex(itm)

                If _canceled Then Throw New Exception("Simulation was canceled.")

                'calculate simulation data here
                CalcBufferDataADO(itemRecord)

                _simData.PullItemSim.Rows.Add(itemRecord)
                _log.Add("Buffer Data processing complete.")
                worker.ReportProgress(progress)
            Next 'item data load loop

            If _canceled Then Throw New Exception("Simulation was canceled.")

            ' Export has no per-item progress, so the bar is reset to 0 while it runs.
            worker.ReportProgress(0)
            ExportSimulationTable()
            If _canceled Then Throw New Exception("Simulation was canceled.")

            endTime = DateTime.Now
            diff = endTime.Subtract(startTime)
            ' The parts are not zero-padded, so 2 minutes 5.4 seconds is logged as 0:2:5.400 with
            ' the milliseconds as a plain number, e.g. 0:2:5.400 shows as 0:2:5.400 only when
            ' Milliseconds is 400.
            _log.Add("Elapsed time: " & diff.Hours.ToString() & ":" & diff.Minutes.ToString() & ":" & diff.Seconds.ToString() & "." & diff.Milliseconds.ToString)
        Catch ex As Exception
            Throw ex
        Finally
            ' Progress 1 is reported on success, cancellation and error alike.
            worker.ReportProgress(1)
        End Try
    End Sub

    ''' <summary>
    ''' Only raises the flag. Work stops at the next check, so a query already in progress still
    ''' runs to its end first.
    ''' </summary>
    Public Sub Cancel()
        _canceled = True
    End Sub

    ''' <summary>
    ''' Counts, for each item, its qualifying warehouse transactions since the start date and its
    ''' planned demand rows due by the end date. Run uses the counts both to filter items and to
    ''' rank them.
    ''' </summary>
    Private Function BuildPopularityIndex(whse As String, mtranStartDate As DateTime, apsEndDate As DateTime) As Dictionary(Of String, Integer)
        Dim result As Dictionary(Of String, Integer) = Nothing
        Try
            If _canceled Then Throw New Exception("Simulation was canceled.")
            result = New Dictionary(Of String, Integer)
            Dim whereprefix As String
            ' Keeps nonzero transactions of types S, I, W, G and T up to the current time
            ' tomorrow, so today's are included. Type T counts only when negative and not at
            ' location TRANSIT, G only with RefType F, and W not with RefType P or R.
            ' CalcBufferDataADO uses the same conditions, so the counts match the rows behind the
            ' history ADU.
            whereprefix = "(Whse = '" & Replace(whse, "'", "''") & "' AND Qty <> 0 AND " &
                    "TransDate >= '" & mtranStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "' and TransDate < '" & DateTime.Now.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss") & "') AND " &
                    "(TransType IN ('S','I','W','G','T')) AND " &
                    "(TransType <> 'T' OR (Qty < 0 AND Loc <> 'TRANSIT')) AND " &
                    "(TransType <> 'G' OR RefType = 'F') AND " &
                    "(TransType <> 'W' OR (RefType <> 'P' and RefType <> 'R')) "

            'MTRAN load
            Dim dt As DataTable = _ido.Load("SLMatltrans", "Item", whereprefix, "Item", 0)
            For Each dr As DataRow In dt.Rows
                Dim itm As String = Integral.IDO.Tools.GetString(dr, "Item")
                ' Each row adds one, so an item with 12 transactions and 3 planned rows scores 15.
                If Not result.ContainsKey(itm) Then result.Add(itm, 1) Else result(itm) += 1
            Next
            If _canceled Then Throw New Exception("Simulation was canceled.")

            'Planning Detail load
            dt = _ido.Load("SLPlanningDetails", "Item", "RcptRqmt = 'Q' AND QtyReq <> 0 AND DueDate <= '" & apsEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "'", "Item", 0)
            For Each dr As DataRow In dt.Rows
                Dim itm As String = Integral.IDO.Tools.GetString(dr, "Item")
                If Not result.ContainsKey(itm) Then result.Add(itm, 1) Else result(itm) += 1
            Next
            ' Sorts by count, highest first, with the item code breaking ties. Run only looks
            ' items up by key and sorts the item table itself, so this order does not change the
            ' processing order.
            result = (From p In result Order By p.Value Descending, p.Key).ToDictionary(Function(k) k.Key, Function(v) v.Value)
            If _canceled Then Throw New Exception("Simulation was canceled.")
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Clears both output tables first, so calling it again does not duplicate rows. With no item
    ''' rows it throws, and no file is written.
    ''' </summary>
    Private Sub ExportSimulationTable()
        _log.Add("Building table")
        _simData.OutputData.Clear()
        _simData.OutputTotals.Clear()

        'process
        If _simData.PullItemSim.Rows.Count = 0 Then
            Throw New Exception("No item data found with given parameters")
        End If
        For Each itemRow As SimulationData.PullItemSimRow In _simData.PullItemSim
            Dim pullItemRow As SimulationData.OutputDataRow = _simData.OutputData.NewOutputDataRow()
            pullItemRow.Pull_Item = itemRow.pull_item
            pullItemRow.Description = itemRow.description
            pullItemRow.ADU = RoundUp(itemRow.adu, 2)
            pullItemRow.Std_Dev = RoundUp(itemRow.std_dev, 2)
            pullItemRow.CV = RoundUp(itemRow.CV, 2)
            pullItemRow.Popularity_Index = itemRow.total_data_points
            pullItemRow.Cost = RoundUp(itemRow.unit_cost, 2)
            pullItemRow.ADU_Cost = RoundUp((itemRow.adu * itemRow.unit_cost), 2)
            pullItemRow.Whse = itemRow.whse
            pullItemRow.Level_Code = RoundUp(itemRow.low_level, 2)
            pullItemRow.Planner = itemRow.plan_code
            pullItemRow.Product_Code = itemRow.product_code
            pullItemRow.Source = itemRow.p_m_t_code
            pullItemRow.Type = itemRow.matl_type
            pullItemRow.Lead_Time = itemRow.lead_time
            pullItemRow.Days_Supply = RoundUp(itemRow.days_supply, 2)
            pullItemRow.Qty_On_Hand = RoundUp(itemRow.qty_on_hand, 2)
            pullItemRow.Qty_On_Order = RoundUp(itemRow.qty_ordered, 2)
            pullItemRow.Service_Level = RoundUp(itemRow.service_level, 2)
            pullItemRow.Safety_Stock = RoundUp(itemRow.safety_stock, 2)
            pullItemRow.Strategic_Buffer = RoundUp(itemRow.strategic_buffer, 2)
            pullItemRow.Trigger_Point = RoundUp(itemRow.trigger_point, 2)
            pullItemRow.Max_Supply = RoundUp(itemRow.max_supply, 2)
            pullItemRow.Buffer_Status = itemRow.buffer_status
            pullItemRow.Buffer_Action_Qty = RoundUp(itemRow.BufferActionQty, 2)
            pullItemRow.On_Hand_Status = itemRow.on_hand_status
            pullItemRow.On_Hand_Action_Qty = RoundUp(itemRow.OnHandActionQty, 2)

            pullItemRow.Supply_Days = itemRow.Supply_Days
            pullItemRow.Supply_Through = itemRow.Supply_Through.Date.ToString("MM/dd/yyyy")
            pullItemRow.On_Hand_Days = itemRow.On_Hand_Days
            pullItemRow.On_Hand_Through = itemRow.On_Hand_Through.Date.ToString("MM/dd/yyyy")
            ' Applies only when the on-hand status reads "Excess" (trimmed, any case), valued at
            ' unit cost. For example, on hand 150, max 100 and cost 2 give 100. With 30 more on
            ' order, Excess_Orders is (180 − 100) × 2 = 160.
            pullItemRow.Excess_Inventory = RoundUp(If(itemRow.on_hand_status.Trim.ToLowerInvariant() = "excess", (itemRow.qty_on_hand - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Excess_Orders = RoundUp(If(itemRow.on_hand_status.Trim.ToLowerInvariant() = "excess", ((itemRow.qty_on_hand + itemRow.qty_ordered) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.On_Hand_Dollars = RoundUp(itemRow.qty_on_hand * itemRow.unit_cost, 2)
            pullItemRow.On_Order_Dollars = RoundUp(itemRow.qty_ordered * itemRow.unit_cost, 2)

            ' The week of the year under the system's first-day and first-week settings; both the
            ' history and forecast bucketing count from it.
            Dim currWk As Integer = DatePart(DateInterval.WeekOfYear, Date.Now, FirstDayOfWeek.System, FirstWeekOfYear.System)
            'get history values based on current week of year
            'history assignments are completed below (13 thru 1 and ThisWeek)
            Dim weeklyHistoryList As New List(Of WeeklyQuantity)
            ' Each history row's week becomes currWk minus the weeks since it. The difference
            ' currWk − Week then gives the weeks back: with currWk 2, a row 3 weeks ago gets Week
            ' −1 and lands in History3.
            For Each historyItem As SimulationData.PullItemSimHistoryRow In _simData.PullItemSimHistory
                If (historyItem.pull_item = itemRow.pull_item And historyItem.whse = itemRow.whse) Then
                    ' Weeks are counted on from this year's week numbers, so last year's weeks come
                    ' out at zero or below and still lie the right number of weeks back.
                    Dim wk As New WeeklyQuantity() With {.Week = currWk - WeeksBetween(historyItem.PullItemDate, Date.Now),
                                                         .Qty = historyItem.PullItemQty}
                    weeklyHistoryList.Add(wk)
                End If
            Next
            ' Several days in the same week are summed into one bucket.
            Dim weeklyHistory As New Dictionary(Of Integer, Decimal)
            For Each entry As WeeklyQuantity In weeklyHistoryList
                Dim wkdiff As Integer = currWk - entry.Week
                If weeklyHistory.ContainsKey(wkdiff) Then
                    weeklyHistory(wkdiff) += entry.Qty
                Else
                    weeklyHistory.Add(wkdiff, entry.Qty)
                End If
            Next
            ' Only weeks 0 to 13 back have columns; older buckets are dropped, and weeks with no
            ' rows show 0.
            pullItemRow.History13 = RoundUp(If(weeklyHistory.ContainsKey(13), weeklyHistory(13), 0D), 2)
            pullItemRow.History12 = RoundUp(If(weeklyHistory.ContainsKey(12), weeklyHistory(12), 0D), 2)
            pullItemRow.History11 = RoundUp(If(weeklyHistory.ContainsKey(11), weeklyHistory(11), 0D), 2)
            pullItemRow.History10 = RoundUp(If(weeklyHistory.ContainsKey(10), weeklyHistory(10), 0D), 2)
            pullItemRow.History9 = RoundUp(If(weeklyHistory.ContainsKey(9), weeklyHistory(9), 0D), 2)
            pullItemRow.History8 = RoundUp(If(weeklyHistory.ContainsKey(8), weeklyHistory(8), 0D), 2)
            pullItemRow.History7 = RoundUp(If(weeklyHistory.ContainsKey(7), weeklyHistory(7), 0D), 2)
            pullItemRow.History6 = RoundUp(If(weeklyHistory.ContainsKey(6), weeklyHistory(6), 0D), 2)
            pullItemRow.History5 = RoundUp(If(weeklyHistory.ContainsKey(5), weeklyHistory(5), 0D), 2)
            pullItemRow.History4 = RoundUp(If(weeklyHistory.ContainsKey(4), weeklyHistory(4), 0D), 2)
            pullItemRow.History3 = RoundUp(If(weeklyHistory.ContainsKey(3), weeklyHistory(3), 0D), 2)
            pullItemRow.History2 = RoundUp(If(weeklyHistory.ContainsKey(2), weeklyHistory(2), 0D), 2)
            pullItemRow.History1 = RoundUp(If(weeklyHistory.ContainsKey(1), weeklyHistory(1), 0D), 2)
            pullItemRow.HistoryThisWeek = RoundUp(If(weeklyHistory.ContainsKey(0), weeklyHistory(0), 0D), 2)

            'get forecast values based on current week of year
            'forecast assignments are completed below (1 thru 4)
            Dim weeklyForecastList As New List(Of WeeklyQuantity)
            ' Forecast weeks are counted forward the same way. The bucket is the number of weeks
            ' ahead minus one, so next week fills Future1, and the current week (−1) is folded
            ' into it as well.
            For Each forecastItem As SimulationData.PullItemSimForecastRow In _simData.PullItemSimForecast
                If (forecastItem.pull_item = itemRow.pull_item And forecastItem.whse = itemRow.whse) Then
                    ' Next year's weeks come out above this year's last week number.
                    Dim wk As New WeeklyQuantity() With {.Week = currWk + WeeksBetween(Date.Now, forecastItem.PullItemDate),
                                                         .Qty = forecastItem.PullItemQty}
                    weeklyForecastList.Add(wk)
                End If
            Next
            Dim weeklyForecast As New Dictionary(Of Integer, Decimal)
            For Each entry As WeeklyQuantity In weeklyForecastList
                ' For example, with currWk 50, a due date two weeks ahead gives Week 52 and bucket
                ' 1, which goes into Future2.
                Dim wkdiff As Integer = entry.Week - currWk - 1
                If wkdiff < 0 Then wkdiff = 0 'get the next closest week
                If weeklyForecast.ContainsKey(wkdiff) Then
                    weeklyForecast(wkdiff) += entry.Qty
                Else
                    weeklyForecast.Add(wkdiff, entry.Qty)
                End If
            Next
            ' Only the next four buckets are exported; later forecast weeks are dropped.
            pullItemRow.Future1 = RoundUp(If(weeklyForecast.ContainsKey(0), weeklyForecast(0), 0D), 2)
            pullItemRow.Future2 = RoundUp(If(weeklyForecast.ContainsKey(1), weeklyForecast(1), 0D), 2)
            pullItemRow.Future3 = RoundUp(If(weeklyForecast.ContainsKey(2), weeklyForecast(2), 0D), 2)
            pullItemRow.Future4 = RoundUp(If(weeklyForecast.ContainsKey(3), weeklyForecast(3), 0D), 2)

            'Iterate through weeks 1 thru 13 and assign current inventory minus ADU usage
            pullItemRow.Excess_Inventory_Reduction_Timeline = ""
            ' Compares on-hand stock with max directly, not through the status. When max_supply is
            ' not above 0, the status stays "UNKNOWN" and Excess_Inventory is 0, while this value
            ' can still be positive.
            pullItemRow.Excess_Inventory_Cost = RoundUp(If(itemRow.qty_on_hand > itemRow.max_supply, (itemRow.qty_on_hand - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            ' WeekN subtracts N × adu from on-hand stock and values whatever remains above max.
            ' For example, on hand 200, adu 10, max 120 and cost 2 give (190 − 120) × 2 = 140 for
            ' Week1. By Week8 the remaining 120 is no longer above max, so the value is 0.
            pullItemRow.Week1 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 1)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 1)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week2 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 2)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 2)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week3 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 3)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 3)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week4 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 4)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 4)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week5 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 5)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 5)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week6 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 6)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 6)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week7 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 7)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 7)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week8 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 8)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 8)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week9 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 9)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 9)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week10 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 10)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 10)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week11 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 11)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 11)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week12 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 12)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 12)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)
            pullItemRow.Week13 = RoundUp(If((itemRow.qty_on_hand - (itemRow.adu * 13)) > itemRow.max_supply, ((itemRow.qty_on_hand - (itemRow.adu * 13)) - itemRow.max_supply) * itemRow.unit_cost, 0D), 2)

            _simData.OutputData.Rows.Add(pullItemRow)
        Next

        ' Statuses are counted by exact, case-sensitive text, so items left "UNKNOWN" fall into
        ' none of the counts.
        Dim tRow As SimulationData.OutputTotalsRow = _simData.OutputTotals.NewOutputTotalsRow()
        tRow.BufferExcess = _simData.OutputData.Where(Function(r) r.Buffer_Status = "Excess").Count
        tRow.BufferCritical = _simData.OutputData.Where(Function(r) r.Buffer_Status = "Critical").Count
        tRow.BufferNormal = _simData.OutputData.Where(Function(r) r.Buffer_Status = "Normal").Count
        tRow.BufferOrder = _simData.OutputData.Where(Function(r) r.Buffer_Status = "Order").Count

        tRow.OnHandExcess = _simData.OutputData.Where(Function(r) r.On_Hand_Status = "Excess").Count
        tRow.OnHandExpedite = _simData.OutputData.Where(Function(r) r.On_Hand_Status = "Expedite").Count
        tRow.OnHandNormal = _simData.OutputData.Where(Function(r) r.On_Hand_Status = "Normal").Count


        ' The totals add up values that were already rounded per item, and then round the sum
        ' again.
        tRow.ExcessInventory = RoundUp(_simData.OutputData.Sum(Function(r) r.Excess_Inventory), 2)
        tRow.ExcessOrders = RoundUp(_simData.OutputData.Sum(Function(r) r.Excess_Orders), 2)
        tRow.OnHandDollars = RoundUp(_simData.OutputData.Sum(Function(r) r.On_Hand_Dollars), 2)
        tRow.OnOrderDollars = RoundUp(_simData.OutputData.Sum(Function(r) r.On_Order_Dollars), 2)
        tRow.ExcessInventoryCost = RoundUp(_simData.OutputData.Sum(Function(r) r.Excess_Inventory_Cost), 2)

        tRow.Week1 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week1), 2)
        tRow.Week2 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week2), 2)
        tRow.Week3 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week3), 2)
        tRow.Week4 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week4), 2)
        tRow.Week5 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week5), 2)
        tRow.Week6 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week6), 2)
        tRow.Week7 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week7), 2)
        tRow.Week8 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week8), 2)
        tRow.Week9 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week9), 2)
        tRow.Week10 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week10), 2)
        tRow.Week11 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week11), 2)
        tRow.Week12 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week12), 2)
        tRow.Week13 = RoundUp(_simData.OutputData.Sum(Function(r) r.Week13), 2)

        _simData.OutputTotals.Rows.Add(tRow)
        ' The output file is written only after both output tables are complete.
        CreateExcel()
    End Sub

    ''' <summary>
    ''' Drives Excel through late-bound COM. It opens the existing workbook, clears the Data sheet
    ''' below its header, writes the OutputData rows and the totals, saves, and leaves Excel
    ''' visible. Any failure on the way falls back to ExportCSV.
    ''' </summary>
    Private Sub CreateExcel()
        Dim xlApp = Nothing
        Dim xlWorkBook = Nothing
        Dim xlWorkSheet = Nothing
        Try
            'check to see if the output excel file can be modified... if the file is locked, open another program, process data, then exit NOW.
            If IsFileLocked(_excelDataPath) Then
                _log.Add("The simulation output file cannot be updated because it is locked by another process. Exporting data as CSV instead.")
                ExportCSV()
                Exit Sub
            End If
            Try
                ' CreateObject raises an error when no Excel is registered. That error and a
                ' failed Open are both caught below, which sends the data to CSV instead.
                xlApp = CreateObject("Excel.Application")
                If xlApp Is Nothing Then
                    Throw New Exception("Excel is not installed on this computer. Exporting data as CSV instead.")
                End If
                xlWorkBook = xlApp.Workbooks.Open(_excelDataPath)
            Catch ex As Exception
                _log.Add(ex.Message)
                ' Excel quits when it started but the workbook did not open.
                If xlApp IsNot Nothing Then xlApp.Quit()
                ReleaseObject(xlApp)
                ExportCSV()
                Exit Sub
            End Try

            ' Populate the spreadsheet.
            Dim row, col, rownum, colnum, rowCt, colCt As Integer
            row = 0
            col = 0
            rownum = 0
            colnum = 0
            xlWorkSheet = xlWorkBook.Worksheets("Data")
            ' UsedRange covers whatever the sheet already holds. Rows from 2 downward are blanked
            ' so that leftovers from a larger earlier run do not remain, and row 1 keeps its
            ' headers.
            Dim xlRange = xlWorkSheet.UsedRange()
            rowCt = xlRange.Rows.Count
            colCt = xlRange.Columns.Count

            For row = 2 To rowCt
                For col = 1 To colCt
                    xlWorkSheet.Cells(row, col) = Nothing
                Next
            Next

            ' Table row r, column c goes to cell (r + 2, c + 1), in OutputData's column order. The
            ' sheet's header row must list the columns in that same order.
            For row = 0 To _simData.OutputData.Rows.Count - 1
                For col = 0 To _simData.OutputData.Columns.Count - 1
                    rownum = row + 2
                    colnum = col + 1
                    xlWorkSheet.Cells(rownum, colnum) = _simData.OutputData.Rows(row)(col)
                Next
            Next
            ' ExportSimulationTable always adds exactly one totals row before calling here.
            Dim totals As SimulationData.OutputTotalsRow = _simData.OutputTotals.Rows(0)

            xlWorkSheet = xlWorkBook.Worksheets("Totals")
            ' The Totals sheet layout is fixed. Buffer counts go in column 2 and on-hand counts in
            ' column 5, each from row 2 down; dollar totals go in column 8, excess cost in row 3
            ' of column 10, and week 1–13 totals across row 3 from column 11 to 23. All values are
            ' written as text.
            xlWorkSheet.Cells(2, 2) = totals.BufferExcess.ToString
            xlWorkSheet.Cells(3, 2) = totals.BufferCritical.ToString
            xlWorkSheet.Cells(4, 2) = totals.BufferNormal.ToString
            xlWorkSheet.Cells(5, 2) = totals.BufferOrder.ToString

            xlWorkSheet.Cells(2, 5) = totals.OnHandExcess.ToString
            xlWorkSheet.Cells(3, 5) = totals.OnHandExpedite.ToString
            xlWorkSheet.Cells(4, 5) = totals.OnHandNormal.ToString

            xlWorkSheet.Cells(2, 8) = totals.ExcessInventory.ToString
            xlWorkSheet.Cells(3, 8) = totals.ExcessOrders.ToString
            xlWorkSheet.Cells(4, 8) = totals.OnHandDollars.ToString
            xlWorkSheet.Cells(5, 8) = totals.OnOrderDollars.ToString

            xlWorkSheet.Cells(3, 10) = totals.ExcessInventoryCost.ToString

            xlWorkSheet.Cells(3, 11) = totals.Week1.ToString
            xlWorkSheet.Cells(3, 12) = totals.Week2.ToString
            xlWorkSheet.Cells(3, 13) = totals.Week3.ToString
            xlWorkSheet.Cells(3, 14) = totals.Week4.ToString
            xlWorkSheet.Cells(3, 15) = totals.Week5.ToString
            xlWorkSheet.Cells(3, 16) = totals.Week6.ToString
            xlWorkSheet.Cells(3, 17) = totals.Week7.ToString
            xlWorkSheet.Cells(3, 18) = totals.Week8.ToString
            xlWorkSheet.Cells(3, 19) = totals.Week9.ToString
            xlWorkSheet.Cells(3, 20) = totals.Week10.ToString
            xlWorkSheet.Cells(3, 21) = totals.Week11.ToString
            xlWorkSheet.Cells(3, 22) = totals.Week12.ToString
            xlWorkSheet.Cells(3, 23) = totals.Week13.ToString


            ' The workbook is saved over the same file. Excel is then shown with the results and
            ' left running.
            xlWorkBook.Save()
            xlApp.Visible = True
        Catch ex As Exception
            ' Cleanup has its own empty Catch, so a failure while closing cannot replace the
            ' original message logged below.
            Try
                If xlApp IsNot Nothing Then
                    If xlWorkBook IsNot Nothing Then xlWorkBook.Close()
                    xlApp.Quit()
                End If
                ReleaseObject(xlApp)
                ReleaseObject(xlWorkBook)
                ReleaseObject(xlWorkSheet)
            Catch
            End Try
            _log.Add("Could not export simulation results to Excel: " & ex.Message)
            _log.Add("Exporting data as CSV instead.")
            ExportCSV()
        End Try
    End Sub
    ''' <summary>
    ''' Writes OutputData to PullItemSimulationExport.csv in the current directory, with one quoted
    ''' header of column captions, and then opens the file in Notepad.
    ''' </summary>
    Private Sub ExportCSV()
        Dim csvPath As String = "PullItemSimulationExport.csv"
        ' Set only when writing fails, so Notepad is started only for a file that was written.
        Dim processed As Boolean = False
        Try
            Dim fi As FileInfo
            Try
                fi = New FileInfo(csvPath)
                csvPath = fi.FullName
            Catch
            End Try
            Dim fileContents As New List(Of String)
            'add header
            Dim fileRowItems As New List(Of String)
            For Each col As DataColumn In _simData.OutputData.Columns
                fileRowItems.Add("""" & col.Caption & """")
            Next
            fileContents.Add(String.Join(",", fileRowItems.ToArray()))
            'add entries
            For Each row As DataRow In _simData.OutputData.Rows
                fileRowItems = New List(Of String)
                For Each col As DataColumn In _simData.OutputData.Columns
                    ' Decimals are written with two places, integers as whole numbers, and
                    ' non-numeric values such as DBNull as "0.00" or "0".
                    If col.DataType Is GetType(Decimal) Then
                        If IsNumeric(row.Item(col)) Then
                            fileRowItems.Add(CDec(row.Item(col)).ToString("0.00"))
                        Else
                            fileRowItems.Add("0.00")
                        End If
                    ElseIf col.DataType Is GetType(Integer) Then
                        If IsNumeric(row.Item(col)) Then
                            fileRowItems.Add(CInt(row.Item(col)).ToString())
                        Else
                            fileRowItems.Add("0")
                        End If
                    Else 'text and date... just quote and write it all the same.
                        ' Embedded quotes are doubled, so the text He said "hi" becomes "He said
                        ' ""hi""".
                        fileRowItems.Add("""" & row.Item(col).ToString().Replace("""", """""") & """")
                    End If
                Next
                fileContents.Add(String.Join(",", fileRowItems.ToArray()))
            Next
            ' Any existing file is replaced. Lines are joined with CRLF, with no line break after
            ' the last one.
            File.WriteAllText(csvPath, String.Join(vbCrLf, fileContents.ToArray()))
        Catch ex As Exception
            _log.Add("Could not export simulation results as CSV: " & ex.Message)
            processed = True
        End Try
        If Not processed Then
            Try
                Dim p As New Process()
                p.StartInfo.FileName = "notepad.exe"
                p.StartInfo.Arguments = """" & csvPath & """"
                p.Start()
            Catch
                _log.Add("Could not display simulation results (" & csvPath & ").")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Releases a COM reference. Errors are ignored, including those from a Nothing argument, and a
    ''' garbage collection is forced either way.
    ''' </summary>
    Private Sub ReleaseObject(obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' Classifies on-hand plus on-order stock against the buffer levels. With max 200, trigger 120,
    ''' adu 10 and lead time 8 (threshold 80): a total of 250 is "Excess", 150 is "Normal", 100 is
    ''' "Order" and 60 is "Critical".
    ''' </summary>
    Private Function CalcBufferStatus(OnHandQty As Decimal, OnOrderQty As Decimal, MaxSupply As Decimal, TriggerPoint As Decimal, ADU As Decimal, LeadTime As Decimal) As String
        Dim result As String
        'CHECK FOR EXCESS INVENTORY; MINIMAL RESULT TO SHOW EXCESS
        If OnHandQty + OnOrderQty > MaxSupply Then
            result = "Excess"
            Return result
        ElseIf (OnHandQty + OnOrderQty) >= TriggerPoint Then
            result = "Normal"
            Return result
        ElseIf (OnHandQty + OnOrderQty >= ADU * LeadTime) Then
            result = "Order"
            Return result
        ElseIf (OnHandQty + OnOrderQty < ADU * LeadTime) Then
            result = "Critical"
            Return result
        End If
        Return "UNKNOWN"
    End Function
    ''' <summary>
    ''' For "Excess" it returns how far the total is over max. For "Order" and "Critical" it returns
    ''' the amount that brings the total up to max, so a total of 100 against max 200 gives 200 −
    ''' 100 = 100. Any other status gives 0.
    ''' </summary>
    Private Function CalcBufferActionQty(BufferStatus As String, OnHandQty As Decimal, OnOrderQty As Decimal, MaxSupply As Decimal, ADU As Decimal, LeadTime As Decimal, Item As String, Whse As String, OrderMin As Decimal, OrderMult As Decimal) As Decimal
        Dim result As Decimal = 0
        Dim tempTotal As Decimal = OnHandQty + OnOrderQty
        Select Case BufferStatus.ToUpperInvariant
            Case "EXCESS" : result = tempTotal - MaxSupply
            Case "ORDER" : result = MaxSupply - tempTotal
            Case "CRITICAL" : result = MaxSupply - tempTotal
            Case Else : result = 0D
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Looks at on-hand stock only. Stock above max is "Excess"; stock below lead-time usage is
    ''' "Normal" only when something is on order and its earliest receipt date comes before the
    ''' run-out date, and otherwise "Expedite". For example, on hand 60 with adu 10 and lead time 8
    ''' is below 80, so the receipt date decides.
    ''' </summary>
    Private Function CalcOnHandStatus(OnHandQty As Decimal, MaxSupply As Decimal, SafetyStock As Decimal, ADU As Decimal, LeadTime As Decimal, OnOrder As Decimal, Item As String) As String
        Dim result As String
        If OnHandQty > MaxSupply Then
            result = "Excess"
        ElseIf OnHandQty < ADU * LeadTime Then
            If OnOrder > 0 Then
                Dim runOutDate As DateTime = GetRunoutDate(OnHandQty, ADU)
                If GetDateSupplyReceipt(Item) < runOutDate Then
                    result = "Normal"
                Else
                    result = "Expedite"
                End If
            Else
                result = "Expedite"
            End If
        Else
            result = "Normal"
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns the earliest due date among the item's nonzero planned rows with RcptRqmt 'Q'. When
    ''' there are none, or the query fails, it returns the current time, which then counts as
    ''' arriving before any run-out date later than now.
    ''' </summary>
    Private Function GetDateSupplyReceipt(Item As String) As Date
        Dim retValue As Date
        Try
            Dim dt As DataTable = _ido.Load("SLPlanningDetails", "DueDate", "RcptRqmt = 'Q' AND Item = '" & Replace(Item, "'", "''") & "' AND QtyReq <> 0", "DueDate ASC", 1)
            If dt.Rows.Count = 0 Then
                retValue = Now()
            Else
                retValue = Integral.IDO.Tools.GetDate(dt.Rows(0), "DueDate")
            End If
        Catch
            retValue = Now()
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' Usage is spread over calendar days from today, and the result is moved to a working day.
    ''' CInt rounds halves to even, so 60/10 gives 6 − 1 = 5 days, while 25/10 = 2.5 rounds to 2 and
    ''' gives 1 day. With zero usage the result is now.
    ''' </summary>
    Private Function GetRunoutDate(OnHand As Decimal, ADU As Decimal) As Date
        Dim result As Date

        If ADU = 0 Then
            result = DateTime.Now
        Else
            Dim days As Integer = CInt(OnHand / ADU) - 1
            result = GetNextMcalDate(days)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Tomorrow, or the next working day after it; used when usage is zero.
    ''' </summary>
    Private Function GetNextMcalDate() As Date
        Return GetNextMcalDate(1)
    End Function
    ''' <summary>
    ''' Integer and Long day counts resolve here. The time of day is kept, and the date moves
    ''' forward until it is neither a weekend day nor a holiday: a Saturday lands on Monday, or on
    ''' Tuesday if that Monday is a holiday.
    ''' </summary>
    Private Function GetNextMcalDate(days As Long) As Date
        Dim dt As Date = Date.Now.AddDays(days)
        While (IsHoliday(dt)) Or dt.DayOfWeek = DayOfWeek.Saturday Or dt.DayOfWeek = DayOfWeek.Sunday
            dt = dt.AddDays(1)
        End While
        Return dt
    End Function
    ''' <summary>
    ''' Date arguments, DateTime.Now included, resolve here. Same stepping as above, but only the
    ''' date part is returned, which is what lets same-day transactions group together.
    ''' </summary>
    Private Function GetNextMcalDate(dt As Date) As Date
        While (IsHoliday(dt)) Or dt.DayOfWeek = DayOfWeek.Saturday Or dt.DayOfWeek = DayOfWeek.Sunday
            dt = dt.AddDays(1)
        End While
        Return dt.Date
    End Function
    ''' <summary>
    ''' For "Excess" it returns the stock over max. For "Expedite" it returns the shortfall to the
    ''' trigger point, so trigger 120 with 60 on hand gives 60. Any other status gives 0.
    ''' </summary>
    Private Function CalcOnHandActionQty(OnHandStatus As String, OnHandQty As Decimal, MaxSupply As Decimal, TriggerPoint As Decimal) As Decimal
        Dim result As Decimal = 0
        Select Case UCase(OnHandStatus)
            Case "EXCESS" : result = OnHandQty - MaxSupply
            Case "EXPEDITE" : result = TriggerPoint - OnHandQty
            Case Else : result = 0D
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Computes one item's buffer figures in place. It loads history transactions and future
    ''' demand, blends their daily averages, derives the deviation and safety stock, sets max,
    ''' trigger and strategic levels, and then the statuses and the days of cover. It also stores
    ''' the grouped daily quantities for the export's weekly columns.
    ''' </summary>
    Private Sub CalcBufferDataADO(ByRef pisr As SimulationData.PullItemSimRow)
        Try
            'calc data here
            Dim histADU As Decimal = 0
            Dim histStdDev As Decimal = 0
            Dim futureADU As Decimal = 0
            Dim calcADU As Decimal = 0

            Dim totalMtran As Integer = 0
            Dim mtranDateWeightMap As New Dictionary(Of Date, Decimal)
            Dim historyItemTrans As New List(Of ItemTransaction)
            Dim fplanDateWeightMap As New Dictionary(Of Date, Decimal)
            Dim futureItemTrans As New List(Of ItemTransaction)


            Dim whereprefix As String
            'perform calculations on simulation data
            If _canceled Then Throw New Exception("Simulation was canceled.")

            whereprefix = "(Item = '" & Replace(pisr.pull_item, "'", "''") & "' AND Whse = '" & Replace(pisr.whse, "'", "''") & "' AND Qty <> 0 AND " &
                    "TransDate >= '" & _mtranStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "' and TransDate < '" & DateTime.Now.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss") & "') AND " &
                    "(TransType IN ('S','I','W','G','T')) AND " &
                    "(TransType <> 'T' OR (Qty < 0 AND Loc <> 'TRANSIT')) AND " &
                    "(TransType <> 'G' OR RefType = 'F') AND " &
                    "(TransType <> 'W' OR (RefType <> 'P' and RefType <> 'R')) "



            ' Uses the same transaction conditions as BuildPopularityIndex, here for a single item
            ' and warehouse, ordered by date.
            Dim dt As DataTable = _ido.Load("SLMatltrans", "TransDate,Qty", whereprefix, "TransDate", 0)
            For Each dr As DataRow In dt.Rows
                ' Rows whose date is not later than the default Date value are skipped.
                If Integral.IDO.Tools.GetDate(dr, "TransDate") > Nothing Then
                    Dim newTran As New ItemTransaction()
                    ' Transactions on weekends or holidays are moved to the next working day.
                    ' Quantities are made positive, so negative transactions add to usage just as
                    ' positive ones do.
                    newTran.TransDate = GetNextMcalDate(Integral.IDO.Tools.GetDate(dr, "TransDate"))
                    newTran.Qty = Math.Abs(Integral.IDO.Tools.GetDecimal(dr, "Qty"))
                    historyItemTrans.Add(newTran)
                    totalMtran = totalMtran + 1
                End If
            Next


            If historyItemTrans.Count = 0 Then
                _log.Add(".   No history found for " & pisr.pull_item)
            Else
                ' Sums the quantities per working day, giving one entry per day that had usage.
                historyItemTrans = (From m In historyItemTrans
                                    Group By Key = m.TransDate Into g = Group _
                                    Select New ItemTransaction With {.TransDate = Key, .Qty = g.Sum(Function(x) x.Qty)}).ToList()
                If historyItemTrans.Count = 0 Then
                    histADU = 0
                Else
                    ' Divides by all 65 working days in the window, not only those with usage:
                    ' 1300 units gives 20 a day.
                    histADU = historyItemTrans.Sum(Function(m) m.Qty) / (_aduHistoryUsage * 5)
                End If
                _log.Add(".   History ADU: " & RoundUp(histADU, 2))
            End If


            ' Planned demand rows for the item due by the end date. Rows already past due are
            ' moved to today, or the next working day, and their QtyReq keeps its sign.
            Dim dtPlan As DataTable = _ido.Load("SLPlanningDetails", "DueDate,QtyReq", "RcptRqmt = 'Q' AND Item = '" & Replace(pisr.pull_item, "'", "''") & "' AND QtyReq <> 0 AND DueDate <= '" & _apsEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "'", "DueDate", 0)
            For Each dr As DataRow In dtPlan.Rows
                If Integral.IDO.Tools.GetDate(dr, "DueDate") > Nothing Then
                    Dim newTran As New ItemTransaction()
                    If Integral.IDO.Tools.GetDate(dr, "DueDate").Date < DateTime.Now.Date Then
                        newTran.TransDate = GetNextMcalDate(DateTime.Now)
                    Else
                        newTran.TransDate = GetNextMcalDate(Integral.IDO.Tools.GetDate(dr, "DueDate"))
                    End If
                    newTran.Qty = Integral.IDO.Tools.GetDecimal(dr, "QtyReq")
                    futureItemTrans.Add(newTran)
                    totalMtran = totalMtran + 1
                End If
            Next


            If futureItemTrans.Count = 0 Then
                _log.Add(".   No future found for " & pisr.pull_item)
            Else
                futureItemTrans = (From p In futureItemTrans
                                   Group By Key = p.TransDate Into g = Group _
                                   Select New ItemTransaction With {.TransDate = Key, .Qty = g.Sum(Function(x) x.Qty)}).ToList()
                If futureItemTrans.Count = 0 Then
                    futureADU = 0
                Else
                    ' Divides by the 20 working days ahead: 400 units gives 20 a day.
                    futureADU = futureItemTrans.Sum(Function(m) m.Qty) / (_aduFutureDemand * 5)
                End If
                _log.Add(".   Future ADU: " & RoundUp(futureADU, 2))
            End If


            'update table with history entries
            For Each itr As ItemTransaction In historyItemTrans
                Dim isr As SimulationData.PullItemSimHistoryRow = _simData.PullItemSimHistory.NewPullItemSimHistoryRow()
                isr.pull_item = pisr.pull_item
                isr.PullItemDate = itr.TransDate
                isr.PullItemQty = itr.Qty
                isr.whse = pisr.whse
                _simData.PullItemSimHistory.AddPullItemSimHistoryRow(isr)
            Next
            'update table with forecast entries
            For Each itr As ItemTransaction In futureItemTrans
                Dim isr As SimulationData.PullItemSimForecastRow = _simData.PullItemSimForecast.NewPullItemSimForecastRow()
                isr.pull_item = pisr.pull_item
                isr.PullItemDate = itr.TransDate
                isr.PullItemQty = itr.Qty
                isr.whse = pisr.whse
                _simData.PullItemSimForecast.AddPullItemSimForecastRow(isr)
            Next


            ' The relative change of future over history ADU. With no history, or no change, it is
            ' 0 and calcADU is simply the future ADU.
            Dim aduDelta As Decimal = 0
            If histADU = 0 Or futureADU - histADU = 0 Then
                aduDelta = 0
            Else
                aduDelta = Math.Abs((futureADU - histADU) / histADU)
            End If
            _log.Add(".   ADU delta: " & (CDbl(aduDelta) * 100D).ToString("0.00") & "%")

            ' For example, history 20 and future 25 give a change of 0.25, which falls in the 30%
            ' band: 0.4 × 20 + 0.6 × 25 = 23. Future 0 against history 20 is a change of 1, which
            ' gives 0.2 × 20 = 4.
            If aduDelta = 0 Then
                calcADU = futureADU
            ElseIf aduDelta <= _wtPctChange0 Then
                calcADU = (_wtHistory0 * histADU) + (_wtFuture0 * futureADU)
            ElseIf aduDelta <= _wtPctChange1 Then
                calcADU = (_wtHistory1 * histADU) + (_wtFuture1 * futureADU)
            ElseIf aduDelta <= _wtPctChange2 Then
                calcADU = (_wtHistory2 * histADU) + (_wtFuture2 * futureADU)
            Else
                calcADU = (_wtHistory3 * histADU) + (_wtFuture3 * futureADU)
            End If
            _log.Add(".   Calc ADU: " & RoundUp(calcADU, 2))
            ' Without history the deviation is taken as half of calcADU. Otherwise it is the root
            ' of the squared daily deviations from the history ADU, summed over the days with
            ' usage and divided by all 65 working days. For example, days of 10 and 30 against an
            ' ADU of 40/65 ≈ 0.615 give √(951.6/65) ≈ 3.83.
            If histADU = 0 Then
                histStdDev = CDec(0.5D * CDbl(calcADU))
            Else
                Dim sqdErrors As List(Of Decimal) = (From i In historyItemTrans Select i.Qty).ToList
                If sqdErrors Is Nothing OrElse sqdErrors.Count = 0 Then
                    histStdDev = CDec(0.5D * CDbl(calcADU))
                Else
                    Dim daysAvgFloat As Decimal = histADU
                    Dim divisor As Integer = _aduHistoryUsage * 5
                    Dim accum As Decimal = 0D
                    For Each sqdErrorValue As Decimal In sqdErrors
                        accum = accum + (sqdErrorValue - daysAvgFloat) ^ 2
                    Next
                    accum = accum / divisor
                    histStdDev = CDec(Math.Sqrt(CDbl(accum)))
                End If
                _log.Add(".   Std. Dev.: " & RoundUp(histStdDev, 2))
            End If
            _log.Add(".   Service factor = " & RoundUp(ServiceFactors(_settings.SimServiceLevel), 2))
            ' The lead time raised to the beta exponent, so a lead time of 16 becomes 4.
            Dim leadTimeAdjusted As Decimal = CDec(CDbl(pisr.lead_time) ^ CDbl(_simBetaFactor))
            _log.Add(".   Adjusted LT: " & RoundUp(leadTimeAdjusted, 2))
            ' For example, deviation 5 × adjusted lead time 4 × 1.64 (the "95%" factor) gives
            ' 32.8.
            Dim safetyStock As Decimal = (histStdDev * leadTimeAdjusted) * ServiceFactors(_settings.SimServiceLevel)
            _log.Add(".   Safety Stock: " & RoundUp(safetyStock, 2))

            'update existing fields...
            Dim calcMaxSupply As Decimal = (calcADU * (pisr.lead_time + pisr.days_supply)) + safetyStock
            Dim calcTriggerPoint As Decimal = (pisr.lead_time * calcADU) + safetyStock
            Dim calcStrategicBuffer As Decimal = ((pisr.days_supply * calcADU) / 2D) + safetyStock
            ' CV is the deviation divided by calcADU, or 0 when either is 0, so no division by
            ' zero occurs.
            Dim calcCV As Decimal = If(histStdDev = 0 Or calcADU = 0, 0, (histStdDev / calcADU))

            pisr.adu = calcADU
            pisr.std_dev = histStdDev
            pisr.safety_stock = safetyStock

            pisr.max_supply = calcMaxSupply

            pisr.last_calc = Now
            pisr.trigger_point = calcTriggerPoint
            pisr.strategic_buffer = calcStrategicBuffer

            pisr.CV = calcCV

            ' These stay "UNKNOWN" when max_supply is not above 0, as happens when neither history
            ' nor future demand exists. In that case the action quantities and the cover days and
            ' dates are not set here.
            pisr.buffer_status = "UNKNOWN"
            pisr.on_hand_status = "UNKNOWN"

            If pisr.max_supply > 0 Then
                pisr.last_calc = Now
                pisr.buffer_status = CalcBufferStatus(pisr.qty_on_hand, pisr.qty_ordered, pisr.max_supply, pisr.trigger_point, pisr.adu, pisr.lead_time)
                _log.Add(".   Buffer Status: " & pisr.buffer_status)
                pisr.BufferActionQty = CalcBufferActionQty(pisr.buffer_status, pisr.qty_on_hand, pisr.qty_ordered, pisr.max_supply, pisr.adu, pisr.lead_time, pisr.pull_item, pisr.whse, pisr.order_min, pisr.order_mult)
                _log.Add(".   Buffer Action Qty: " & RoundUp(pisr.BufferActionQty, 2))
                pisr.on_hand_status = CalcOnHandStatus(pisr.qty_on_hand, pisr.max_supply, pisr.safety_stock, pisr.adu, pisr.lead_time, pisr.qty_ordered, pisr.pull_item)
                _log.Add(".   On-Hand status: " & pisr.on_hand_status)
                pisr.OnHandActionQty = CalcOnHandActionQty(pisr.on_hand_status, pisr.qty_on_hand, pisr.max_supply, pisr.trigger_point)
                _log.Add(".   On-hand Action Qty: " & RoundUp(pisr.OnHandActionQty, 2))

                ' Days of cover are rounded with CInt, halves to even: 25/10 gives 2 and 35/10
                ' gives 4. The through date is that many calendar days from now, moved to a
                ' working day.
                Dim remainDays As Int32 = 0
                If pisr.adu = 0 Then
                    remainDays = 0
                    pisr.On_Hand_Days = 0
                    pisr.On_Hand_Through = GetNextMcalDate()
                Else
                    remainDays = CInt(pisr.qty_on_hand / pisr.adu)
                    pisr.On_Hand_Days = remainDays
                    pisr.On_Hand_Through = GetNextMcalDate(remainDays)
                End If
                If pisr.adu = 0 Then
                    remainDays = 0
                    pisr.Supply_Days = 0
                    pisr.Supply_Through = GetNextMcalDate()
                Else
                    ' Supply days count on-order stock as well, so they are never below the
                    ' on-hand days when qty_ordered is not negative.
                    remainDays = CInt((pisr.qty_on_hand + pisr.qty_ordered) / pisr.adu)
                    pisr.Supply_Days = remainDays
                    pisr.Supply_Through = GetNextMcalDate(remainDays)
                End If
            End If
        Catch ex As Exception
            _log.Add(ex.Message)
            ' The run stops here, so no half-calculated item is exported.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' The number of weeks from the week holding fromDate to the week holding toDate, counted
    ''' between the weeks' first days, so also across a year's end.
    ''' </summary>
    Private Function WeeksBetween(fromDate As Date, toDate As Date) As Integer
        ' Each date is moved back to the first day of its week before subtracting. From a Saturday
        ' to the following Tuesday, with weeks starting on Sunday, the two week starts are 7 days
        ' apart, which gives 1.
        Return (toDate.Date.AddDays(1 - Weekday(toDate, FirstDayOfWeek.System)) - fromDate.Date.AddDays(1 - Weekday(fromDate, FirstDayOfWeek.System))).Days \ 7
    End Function
    Private Function IsWeekDay(dt As Date) As Boolean
        Select Case dt.DayOfWeek
            Case DayOfWeek.Sunday : Return False
            Case DayOfWeek.Monday,
                DayOfWeek.Tuesday,
                DayOfWeek.Wednesday,
                DayOfWeek.Thursday,
                DayOfWeek.Friday : Return True
            Case DayOfWeek.Saturday : Return False
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Rebuilds the holiday set for checkDate's year on every call: January 1, the last Monday of
    ''' May, July 4, the first Monday of September, the fourth Thursday of November and December 25.
    ''' The fixed-date holidays are moved off weekends.
    ''' </summary>
    Private Function IsHoliday(checkDate As DateTime) As Boolean
        ' Determine if the date passed in is a standard holiday.
        Dim holidays As New HashSet(Of DateTime)
        Dim year As Integer = checkDate.Year

        ' When January 1 falls on a Saturday, its observed day is December 31 of the year before.
        ' That day is never in this year's set; it is caught when the previous year is checked,
        ' through nextNewYear.
        Dim newYears As DateTime = AdjustForWeekendHoliday(New DateTime(year, 1, 1))
        holidays.Add(newYears)
        Dim memorialDay As New DateTime(year, 5, 31)
        While memorialDay.DayOfWeek <> DayOfWeek.Monday
            memorialDay = memorialDay.AddDays(-1)
        End While
        holidays.Add(memorialDay)
        Dim independenceDay As DateTime = AdjustForWeekendHoliday(New DateTime(year, 7, 4))
        holidays.Add(independenceDay)
        Dim laborDay As New DateTime(year, 9, 1)
        While laborDay.DayOfWeek <> DayOfWeek.Monday
            laborDay = laborDay.AddDays(1)
        End While
        holidays.Add(laborDay)
        'add thanksgiving
        Dim thanksgiving As New DateTime(year, 11, Enumerable.Range(1, 30).Where(Function(day) (New DateTime(year, 11, day)).DayOfWeek = DayOfWeek.Thursday).ElementAt(3))
        holidays.Add(thanksgiving)
        Dim christmas As DateTime = AdjustForWeekendHoliday(New DateTime(year, 12, 25))
        holidays.Add(christmas)
        Dim nextNewYear As DateTime = AdjustForWeekendHoliday(New DateTime(year + 1, 1, 1))
        ' Added only when next January 1 falls on a Saturday and is therefore observed on this
        ' year's December 31.
        If nextNewYear.Year = year Then holidays.Add(nextNewYear)

        'Is passed checkDate a holiday???
        If holidays.Contains(checkDate.Date) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A Saturday holiday is observed on the Friday before, and a Sunday holiday on the Monday
    ''' after.
    ''' </summary>
    Private Function AdjustForWeekendHoliday(holiday As DateTime) As DateTime
        ' Convert holidays that fall on Saturday and Sunday to the observed date.
        If holiday.DayOfWeek = DayOfWeek.Saturday Then
            Return holiday.AddDays(-1)
        ElseIf holiday.DayOfWeek = DayOfWeek.Sunday Then
            Return holiday.AddDays(1)
        Else
            Return holiday
        End If
    End Function
    ''' <summary>
    ''' A missing file counts as unlocked. An IOException on an exclusive open counts as locked, and
    ''' other exceptions, such as access denied, are passed to the caller.
    ''' </summary>
    Private Function IsFileLocked(filePath As String) As Boolean
        Try
            If Not File.Exists(filePath) Then Return False
            ' Try to open the file exclusively
            Dim fi As New FileInfo(filePath)
            Using stream As FileStream = fi.Open(FileMode.Open, FileAccess.Read, FileShare.None)
                stream.Close()
            End Using
            ' If we get here, the file isn't locked
            Return False
        Catch ex As IOException
            ' The file is locked
            Return True
        End Try
    End Function

    ''' <summary>
    ''' True when the full path's extension, without the dot and in lower case, is "xlsx"; a path
    ''' that cannot be resolved gives False.
    ''' </summary>
    Private Function isPathXLSX(path As String) As Boolean
        Try
            Return System.IO.Path.GetExtension(System.IO.Path.GetFullPath(path)).Trim(New Char() {"."c}).ToLowerInvariant() = "xlsx"
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
