''' <summary>
''' The simulation's typed DataSet, written by hand: every column has a default ("", 0 or
''' Date.MinValue), so a row whose buffer is never calculated still exports. OutputData's
''' column order is the export's column order.
''' </summary>
Partial Public Class SimulationData
    Inherits DataSet

    ''' <summary>
    ''' Each table property is set once in the constructor and is the same object held in Tables.
    ''' Typed access and access by name therefore reach the same rows.
    ''' </summary>
    Public ReadOnly Property PullItemSim As PullItemSimDataTable
    Public ReadOnly Property PullItemSimHistory As PullItemSimHistoryDataTable
    Public ReadOnly Property PullItemSimForecast As PullItemSimForecastDataTable
    Public ReadOnly Property OutputData As OutputDataDataTable
    Public ReadOnly Property OutputTotals As OutputTotalsDataTable

    ''' <summary>
    ''' The DataSet is named SimulationData, which WriteXml uses as the root element name.
    ''' </summary>
    Public Sub New()
        MyBase.New("SimulationData")
        ' Tables are added in a fixed order, so Tables(0) to Tables(4) are PullItemSim,
        ' PullItemSimHistory, PullItemSimForecast, OutputData and OutputTotals.
        PullItemSim = New PullItemSimDataTable()
        Tables.Add(PullItemSim)
        PullItemSimHistory = New PullItemSimHistoryDataTable()
        Tables.Add(PullItemSimHistory)
        PullItemSimForecast = New PullItemSimForecastDataTable()
        ' The history and forecast tables are built from identical specs, so their columns match
        ' one for one.
        Tables.Add(PullItemSimForecast)
        OutputData = New OutputDataDataTable()
        Tables.Add(OutputData)
        ' OutputTotals comes last. Like OutputData, it ends in the Week1 to Week13 columns.
        OutputTotals = New OutputTotalsDataTable()
        Tables.Add(OutputTotals)
    End Sub

    ''' <summary>
    ''' Adds the columns of a spec such as "whse:String,adu:Decimal", each with its type's default.
    ''' </summary>
    Private Shared Sub AddColumns(table As DataTable, spec As String)
        ' Each comma-separated entry is name:type with no spaces, and the spec's order becomes the
        ' column order. A space changes the type name, and an entry without a colon makes parts(1)
        ' fail.
        For Each column As String In spec.Split(","c)
            Dim parts() As String = column.Split(":"c)
            ' Maps the VB names Integer and Date to Int32 and DateTime, and takes other names as
            ' given under System. For example, "lead_time:Integer" becomes System.Int32 and
            ' "adu:Decimal" becomes System.Decimal. An unknown name makes GetType return Nothing,
            ' and the column cannot be added.
            Dim type As Type = System.Type.GetType("System." & If(parts(1) = "Integer", "Int32", If(parts(1) = "Date", "DateTime", parts(1))))
            ' The default keeps new rows free of DBNull, which the typed getters could not cast.
            ' String gets "", DateTime gets Date.MinValue, and other types get zero converted to
            ' the column type, so a Decimal column gets 0D rather than a boxed Integer 0.
            table.Columns.Add(parts(0), type).DefaultValue = If(type Is GetType(String), CObj(""), If(type Is GetType(DateTime), CObj(Date.MinValue), Convert.ChangeType(0, type)))
        Next
    End Sub

    ''' <summary>
    ''' The table declares no primary key or constraint, so nothing here rejects two rows for the
    ''' same item and warehouse.
    ''' </summary>
    Public Class PullItemSimDataTable
        Inherits TypedTableBase(Of PullItemSimRow)

        Public Sub New()
            TableName = "PullItemSim"
            ' The spec lists String status and code columns first, then Decimal quantities and
            ' factors, Integer day counts and Date columns. Every PullItemSimRow property reads
            ' one of these names.
            AddColumns(Me, "whse:String,pull_item:String,description:String,matl_type:String,plan_code:String,p_m_t_code:String,product_code:String,buffer_status:String,on_hand_status:String,BetaFactor:Decimal,service_level:Decimal,qty_on_hand:Decimal,qty_ordered:Decimal,order_min:Decimal,order_mult:Decimal,days_supply:Decimal,low_level:Decimal,unit_cost:Decimal,adu:Decimal,std_dev:Decimal,safety_stock:Decimal,max_supply:Decimal,trigger_point:Decimal,strategic_buffer:Decimal,CV:Decimal,BufferActionQty:Decimal,OnHandActionQty:Decimal,lead_time:Integer,total_data_points:Integer,On_Hand_Days:Integer,Supply_Days:Integer,last_calc:Date,On_Hand_Through:Date,Supply_Through:Date")
        End Sub

        ''' <summary>
        ''' NewRow goes through NewRowFromBuilder, so the cast always succeeds. The row stays
        ''' detached until added with Rows.Add, since this table has no Add helper.
        ''' </summary>
        Public Function NewPullItemSimRow() As PullItemSimRow
            Return CType(NewRow(), PullItemSimRow)
        End Function

        ''' <summary>
        ''' This override is what makes NewRow, and any rows loaded into the table, instances of
        ''' PullItemSimRow; without it the casts to PullItemSimRow would fail.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New PullItemSimRow(builder)
        End Function

        ''' <summary>
        ''' Tells the typed table base which class its rows are.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type
            Return GetType(PullItemSimRow)
        End Function
    End Class

    ''' <summary>
    ''' Each property reads and writes one column by its name, which must appear in the spec in
    ''' PullItemSimDataTable's constructor or the access throws.
    ''' </summary>
    Public Class PullItemSimRow
        Inherits DataRow

        ''' <summary>
        ''' Friend, so rows are built only through the table's NewRowFromBuilder.
        ''' </summary>
        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property whse As String
            Get
                ' For a new row this gives "" rather than Nothing, from the column default. A
                ' DBNull stored in the column would make CStr throw.
                Return CStr(Me("whse"))
            End Get
            Set(value As String)
                Me("whse") = value
            End Set
        End Property

        Public Property pull_item As String
            Get
                Return CStr(Me("pull_item"))
            End Get
            Set(value As String)
                Me("pull_item") = value
            End Set
        End Property

        Public Property description As String
            Get
                Return CStr(Me("description"))
            End Get
            Set(value As String)
                Me("description") = value
            End Set
        End Property

        Public Property matl_type As String
            Get
                ' Codes such as this are stored as given, and nothing here checks their values.
                Return CStr(Me("matl_type"))
            End Get
            Set(value As String)
                Me("matl_type") = value
            End Set
        End Property

        Public Property plan_code As String
            Get
                Return CStr(Me("plan_code"))
            End Get
            Set(value As String)
                Me("plan_code") = value
            End Set
        End Property

        Public Property p_m_t_code As String
            Get
                Return CStr(Me("p_m_t_code"))
            End Get
            Set(value As String)
                Me("p_m_t_code") = value
            End Set
        End Property

        Public Property product_code As String
            Get
                Return CStr(Me("product_code"))
            End Get
            Set(value As String)
                Me("product_code") = value
            End Set
        End Property

        Public Property buffer_status As String
            Get
                ' A new row's status is "" until a value is set, so an uncalculated row carries a
                ' blank status.
                Return CStr(Me("buffer_status"))
            End Get
            Set(value As String)
                Me("buffer_status") = value
            End Set
        End Property

        Public Property on_hand_status As String
            Get
                Return CStr(Me("on_hand_status"))
            End Get
            Set(value As String)
                Me("on_hand_status") = value
            End Set
        End Property

        Public Property BetaFactor As Decimal
            Get
                ' A new row gives 0D, the same as a calculated zero, so a zero alone does not show
                ' whether the factor was set.
                Return CDec(Me("BetaFactor"))
            End Get
            Set(value As Decimal)
                Me("BetaFactor") = value
            End Set
        End Property

        Public Property service_level As Decimal
            Get
                ' Held as a Decimal here, unlike the text service level such as "95%" kept in
                ' Options.
                Return CDec(Me("service_level"))
            End Get
            Set(value As Decimal)
                Me("service_level") = value
            End Set
        End Property

        Public Property qty_on_hand As Decimal
            Get
                ' The Decimal parameter means the column always receives a Decimal, and the
                ' getter's CDec reads it back without loss.
                Return CDec(Me("qty_on_hand"))
            End Get
            Set(value As Decimal)
                Me("qty_on_hand") = value
            End Set
        End Property

        Public Property qty_ordered As Decimal
            Get
                Return CDec(Me("qty_ordered"))
            End Get
            Set(value As Decimal)
                Me("qty_ordered") = value
            End Set
        End Property

        Public Property order_min As Decimal
            Get
                Return CDec(Me("order_min"))
            End Get
            Set(value As Decimal)
                Me("order_min") = value
            End Set
        End Property

        Public Property order_mult As Decimal
            Get
                Return CDec(Me("order_mult"))
            End Get
            Set(value As Decimal)
                Me("order_mult") = value
            End Set
        End Property

        Public Property days_supply As Decimal
            Get
                Return CDec(Me("days_supply"))
            End Get
            Set(value As Decimal)
                Me("days_supply") = value
            End Set
        End Property

        Public Property low_level As Decimal
            Get
                Return CDec(Me("low_level"))
            End Get
            Set(value As Decimal)
                Me("low_level") = value
            End Set
        End Property

        Public Property unit_cost As Decimal
            Get
                Return CDec(Me("unit_cost"))
            End Get
            Set(value As Decimal)
                Me("unit_cost") = value
            End Set
        End Property

        Public Property adu As Decimal
            Get
                ' Defaults to 0D for an item whose ADU is never calculated. OutputData's ADU
                ' column is a separate column, and nothing here copies one to the other.
                Return CDec(Me("adu"))
            End Get
            Set(value As Decimal)
                Me("adu") = value
            End Set
        End Property

        Public Property std_dev As Decimal
            Get
                Return CDec(Me("std_dev"))
            End Get
            Set(value As Decimal)
                Me("std_dev") = value
            End Set
        End Property

        Public Property safety_stock As Decimal
            Get
                Return CDec(Me("safety_stock"))
            End Get
            Set(value As Decimal)
                Me("safety_stock") = value
            End Set
        End Property

        Public Property max_supply As Decimal
            Get
                Return CDec(Me("max_supply"))
            End Get
            Set(value As Decimal)
                Me("max_supply") = value
            End Set
        End Property

        Public Property trigger_point As Decimal
            Get
                Return CDec(Me("trigger_point"))
            End Get
            Set(value As Decimal)
                Me("trigger_point") = value
            End Set
        End Property

        Public Property strategic_buffer As Decimal
            Get
                Return CDec(Me("strategic_buffer"))
            End Get
            Set(value As Decimal)
                Me("strategic_buffer") = value
            End Set
        End Property

        Public Property CV As Decimal
            Get
                Return CDec(Me("CV"))
            End Get
            Set(value As Decimal)
                Me("CV") = value
            End Set
        End Property

        Public Property BufferActionQty As Decimal
            Get
                Return CDec(Me("BufferActionQty"))
            End Get
            Set(value As Decimal)
                Me("BufferActionQty") = value
            End Set
        End Property

        Public Property OnHandActionQty As Decimal
            Get
                Return CDec(Me("OnHandActionQty"))
            End Get
            Set(value As Decimal)
                Me("OnHandActionQty") = value
            End Set
        End Property

        Public Property lead_time As Integer
            Get
                ' The spec's Integer makes this an Int32 column, and CInt reads the boxed Int32
                ' back, which is 0 on a new row.
                Return CInt(Me("lead_time"))
            End Get
            Set(value As Integer)
                Me("lead_time") = value
            End Set
        End Property

        Public Property total_data_points As Integer
            Get
                Return CInt(Me("total_data_points"))
            End Get
            Set(value As Integer)
                Me("total_data_points") = value
            End Set
        End Property

        Public Property On_Hand_Days As Integer
            Get
                ' A whole-number day count. PullItemSim keeps it beside On_Hand_Through, which is
                ' a Date here.
                Return CInt(Me("On_Hand_Days"))
            End Get
            Set(value As Integer)
                Me("On_Hand_Days") = value
            End Set
        End Property

        Public Property Supply_Days As Integer
            Get
                Return CInt(Me("Supply_Days"))
            End Get
            Set(value As Integer)
                Me("Supply_Days") = value
            End Set
        End Property

        Public Property last_calc As Date
            Get
                ' Date.MinValue until set, so comparing with Date.MinValue tells a stored value
                ' from the default.
                Return CDate(Me("last_calc"))
            End Get
            Set(value As Date)
                Me("last_calc") = value
            End Set
        End Property

        Public Property On_Hand_Through As Date
            Get
                ' A Date here but a String in OutputData, so a value must be formatted as text to
                ' move between the two tables.
                Return CDate(Me("On_Hand_Through"))
            End Get
            Set(value As Date)
                Me("On_Hand_Through") = value
            End Set
        End Property

        Public Property Supply_Through As Date
            Get
                ' Like On_Hand_Through, this reads Date.MinValue on a row where it was never set.
                Return CDate(Me("Supply_Through"))
            End Get
            Set(value As Date)
                Me("Supply_Through") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Has the same column spec as the forecast table. Both row classes share the
    ''' PullItemQuantityRow accessors, which depend on these names staying identical in both specs.
    ''' </summary>
    Public Class PullItemSimHistoryDataTable
        Inherits TypedTableBase(Of PullItemSimHistoryRow)

        Public Sub New()
            TableName = "PullItemSimHistory"
            ' There is no key, so any number of rows may share an item, a warehouse and a date.
            AddColumns(Me, "pull_item:String,whse:String,PullItemDate:Date,PullItemQty:Decimal")
        End Sub

        Public Function NewPullItemSimHistoryRow() As PullItemSimHistoryRow
            Return CType(NewRow(), PullItemSimHistoryRow)
        End Function

        ''' <summary>
        ''' The row must come from this table's NewPullItemSimHistoryRow, because adding a row that
        ''' belongs to another table throws.
        ''' </summary>
        Public Sub AddPullItemSimHistoryRow(row As PullItemSimHistoryRow)
            Rows.Add(row)
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New PullItemSimHistoryRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(PullItemSimHistoryRow)
        End Function
    End Class

    ''' <summary>
    ''' Adds no members of its own, and all its accessors come from PullItemQuantityRow.
    ''' </summary>
    Public Class PullItemSimHistoryRow
        Inherits PullItemQuantityRow

        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class PullItemSimForecastDataTable
        Inherits TypedTableBase(Of PullItemSimForecastRow)

        Public Sub New()
            TableName = "PullItemSimForecast"
            AddColumns(Me, "pull_item:String,whse:String,PullItemDate:Date,PullItemQty:Decimal")
        End Sub

        Public Function NewPullItemSimForecastRow() As PullItemSimForecastRow
            Return CType(NewRow(), PullItemSimForecastRow)
        End Function

        ''' <summary>
        ''' Like the history helper, this is Rows.Add of a row made by NewPullItemSimForecastRow,
        ''' and a row from another table is refused.
        ''' </summary>
        Public Sub AddPullItemSimForecastRow(row As PullItemSimForecastRow)
            Rows.Add(row)
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New PullItemSimForecastRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(PullItemSimForecastRow)
        End Function
    End Class

    Public Class PullItemSimForecastRow
        Inherits PullItemQuantityRow

        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    ''' <summary>
    ''' Unlike PullItemSim, the through-dates and the reduction timeline are text here. Names use
    ''' forms such as Pull_Item and Qty_On_Order, so each row class must use its own table's names.
    ''' </summary>
    Public Class OutputDataDataTable
        Inherits TypedTableBase(Of OutputDataRow)

        Public Sub New()
            TableName = "OutputData"
            ' Columns run from item details through the buffer and on-hand figures to History13
            ' down to History1, then HistoryThisWeek, Future1 to Future4, and Week1 to Week13. The
            ' Week names must stay as they are, because WeekTimelineRow reads them by name.
            AddColumns(Me, "Pull_Item:String,Description:String,ADU:Decimal,Std_Dev:Decimal,CV:Decimal,Popularity_Index:Integer,Cost:Decimal,ADU_Cost:Decimal,Whse:String,Level_Code:Decimal,Planner:String,Product_Code:String,Source:String,Type:String,Lead_Time:Integer,Days_Supply:Decimal,Qty_On_Hand:Decimal,Qty_On_Order:Decimal,Service_Level:Decimal,Safety_Stock:Decimal,Strategic_Buffer:Decimal,Trigger_Point:Decimal,Max_Supply:Decimal,Buffer_Status:String,Buffer_Action_Qty:Decimal,On_Hand_Status:String,On_Hand_Action_Qty:Decimal,Supply_Days:Integer,Supply_Through:String,On_Hand_Days:Integer,On_Hand_Through:String,Excess_Inventory:Decimal,Excess_Orders:Decimal,On_Hand_Dollars:Decimal,On_Order_Dollars:Decimal,History13:Decimal,History12:Decimal,History11:Decimal,History10:Decimal,History9:Decimal,History8:Decimal,History7:Decimal,History6:Decimal,History5:Decimal,History4:Decimal,History3:Decimal,History2:Decimal,History1:Decimal,HistoryThisWeek:Decimal,Future1:Decimal,Future2:Decimal,Future3:Decimal,Future4:Decimal,Excess_Inventory_Reduction_Timeline:String,Excess_Inventory_Cost:Decimal,Week1:Decimal,Week2:Decimal,Week3:Decimal,Week4:Decimal,Week5:Decimal,Week6:Decimal,Week7:Decimal,Week8:Decimal,Week9:Decimal,Week10:Decimal,Week11:Decimal,Week12:Decimal,Week13:Decimal")
        End Sub

        ''' <summary>
        ''' Detached until added with Rows.Add. Its columns hold the defaults, so a row added
        ''' untouched exports as blanks and zeros.
        ''' </summary>
        Public Function NewOutputDataRow() As OutputDataRow
            Return CType(NewRow(), OutputDataRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New OutputDataRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(OutputDataRow)
        End Function
    End Class

    ''' <summary>
    ''' Week1 to Week13 come from WeekTimelineRow, and the other columns are declared here.
    ''' </summary>
    Public Class OutputDataRow
        Inherits WeekTimelineRow

        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property Pull_Item As String
            Get
                ' "" on a new row. The item is a plain column, not a key, so two rows may carry
                ' the same item.
                Return CStr(Me("Pull_Item"))
            End Get
            Set(value As String)
                Me("Pull_Item") = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return CStr(Me("Description"))
            End Get
            Set(value As String)
                Me("Description") = value
            End Set
        End Property

        Public Property ADU As Decimal
            Get
                Return CDec(Me("ADU"))
            End Get
            Set(value As Decimal)
                Me("ADU") = value
            End Set
        End Property

        Public Property Std_Dev As Decimal
            Get
                Return CDec(Me("Std_Dev"))
            End Get
            Set(value As Decimal)
                Me("Std_Dev") = value
            End Set
        End Property

        Public Property CV As Decimal
            Get
                Return CDec(Me("CV"))
            End Get
            Set(value As Decimal)
                Me("CV") = value
            End Set
        End Property

        Public Property Popularity_Index As Integer
            Get
                ' An Integer column, so it holds whole numbers only and gives 0 on a new row.
                Return CInt(Me("Popularity_Index"))
            End Get
            Set(value As Integer)
                Me("Popularity_Index") = value
            End Set
        End Property

        Public Property Cost As Decimal
            Get
                Return CDec(Me("Cost"))
            End Get
            Set(value As Decimal)
                Me("Cost") = value
            End Set
        End Property

        Public Property ADU_Cost As Decimal
            Get
                Return CDec(Me("ADU_Cost"))
            End Get
            Set(value As Decimal)
                Me("ADU_Cost") = value
            End Set
        End Property

        Public Property Whse As String
            Get
                Return CStr(Me("Whse"))
            End Get
            Set(value As String)
                Me("Whse") = value
            End Set
        End Property

        Public Property Level_Code As Decimal
            Get
                ' Declared Decimal, like PullItemSim's low_level, not Integer.
                Return CDec(Me("Level_Code"))
            End Get
            Set(value As Decimal)
                Me("Level_Code") = value
            End Set
        End Property

        Public Property Planner As String
            Get
                Return CStr(Me("Planner"))
            End Get
            Set(value As String)
                Me("Planner") = value
            End Set
        End Property

        Public Property Product_Code As String
            Get
                Return CStr(Me("Product_Code"))
            End Get
            Set(value As String)
                Me("Product_Code") = value
            End Set
        End Property

        Public Property Source As String
            Get
                Return CStr(Me("Source"))
            End Get
            Set(value As String)
                Me("Source") = value
            End Set
        End Property

        Public Property Type As String
            Get
                Return CStr(Me("Type"))
            End Get
            Set(value As String)
                Me("Type") = value
            End Set
        End Property

        Public Property Lead_Time As Integer
            Get
                ' An Integer here as in PullItemSim's lead_time, so a value moved between them
                ' needs no conversion.
                Return CInt(Me("Lead_Time"))
            End Get
            Set(value As Integer)
                Me("Lead_Time") = value
            End Set
        End Property

        Public Property Days_Supply As Decimal
            Get
                Return CDec(Me("Days_Supply"))
            End Get
            Set(value As Decimal)
                Me("Days_Supply") = value
            End Set
        End Property

        Public Property Qty_On_Hand As Decimal
            Get
                Return CDec(Me("Qty_On_Hand"))
            End Get
            Set(value As Decimal)
                Me("Qty_On_Hand") = value
            End Set
        End Property

        Public Property Qty_On_Order As Decimal
            Get
                Return CDec(Me("Qty_On_Order"))
            End Get
            Set(value As Decimal)
                Me("Qty_On_Order") = value
            End Set
        End Property

        Public Property Service_Level As Decimal
            Get
                Return CDec(Me("Service_Level"))
            End Get
            Set(value As Decimal)
                Me("Service_Level") = value
            End Set
        End Property

        Public Property Safety_Stock As Decimal
            Get
                Return CDec(Me("Safety_Stock"))
            End Get
            Set(value As Decimal)
                Me("Safety_Stock") = value
            End Set
        End Property

        Public Property Strategic_Buffer As Decimal
            Get
                Return CDec(Me("Strategic_Buffer"))
            End Get
            Set(value As Decimal)
                Me("Strategic_Buffer") = value
            End Set
        End Property

        Public Property Trigger_Point As Decimal
            Get
                Return CDec(Me("Trigger_Point"))
            End Get
            Set(value As Decimal)
                Me("Trigger_Point") = value
            End Set
        End Property

        Public Property Max_Supply As Decimal
            Get
                Return CDec(Me("Max_Supply"))
            End Get
            Set(value As Decimal)
                Me("Max_Supply") = value
            End Set
        End Property

        Public Property Buffer_Status As String
            Get
                ' A row whose buffer is never calculated keeps the empty default and exports an
                ' empty status.
                Return CStr(Me("Buffer_Status"))
            End Get
            Set(value As String)
                Me("Buffer_Status") = value
            End Set
        End Property

        Public Property Buffer_Action_Qty As Decimal
            Get
                Return CDec(Me("Buffer_Action_Qty"))
            End Get
            Set(value As Decimal)
                Me("Buffer_Action_Qty") = value
            End Set
        End Property

        Public Property On_Hand_Status As String
            Get
                Return CStr(Me("On_Hand_Status"))
            End Get
            Set(value As String)
                Me("On_Hand_Status") = value
            End Set
        End Property

        Public Property On_Hand_Action_Qty As Decimal
            Get
                Return CDec(Me("On_Hand_Action_Qty"))
            End Get
            Set(value As Decimal)
                Me("On_Hand_Action_Qty") = value
            End Set
        End Property

        Public Property Supply_Days As Integer
            Get
                Return CInt(Me("Supply_Days"))
            End Get
            Set(value As Integer)
                Me("Supply_Days") = value
            End Set
        End Property

        Public Property Supply_Through As String
            Get
                ' Text, so the empty default exports as a blank cell, where PullItemSim's
                ' Supply_Through would hold Date.MinValue.
                Return CStr(Me("Supply_Through"))
            End Get
            Set(value As String)
                Me("Supply_Through") = value
            End Set
        End Property

        Public Property On_Hand_Days As Integer
            Get
                Return CInt(Me("On_Hand_Days"))
            End Get
            Set(value As Integer)
                Me("On_Hand_Days") = value
            End Set
        End Property

        Public Property On_Hand_Through As String
            Get
                Return CStr(Me("On_Hand_Through"))
            End Get
            Set(value As String)
                Me("On_Hand_Through") = value
            End Set
        End Property

        Public Property Excess_Inventory As Decimal
            Get
                Return CDec(Me("Excess_Inventory"))
            End Get
            Set(value As Decimal)
                Me("Excess_Inventory") = value
            End Set
        End Property

        Public Property Excess_Orders As Decimal
            Get
                Return CDec(Me("Excess_Orders"))
            End Get
            Set(value As Decimal)
                Me("Excess_Orders") = value
            End Set
        End Property

        Public Property On_Hand_Dollars As Decimal
            Get
                Return CDec(Me("On_Hand_Dollars"))
            End Get
            Set(value As Decimal)
                Me("On_Hand_Dollars") = value
            End Set
        End Property

        Public Property On_Order_Dollars As Decimal
            Get
                Return CDec(Me("On_Order_Dollars"))
            End Get
            Set(value As Decimal)
                Me("On_Order_Dollars") = value
            End Set
        End Property

        Public Property History13 As Decimal
            Get
                ' History13 is the first history column in the spec. The history columns count
                ' down from 13 to 1 and end with HistoryThisWeek.
                Return CDec(Me("History13"))
            End Get
            Set(value As Decimal)
                Me("History13") = value
            End Set
        End Property

        Public Property History12 As Decimal
            Get
                Return CDec(Me("History12"))
            End Get
            Set(value As Decimal)
                Me("History12") = value
            End Set
        End Property

        Public Property History11 As Decimal
            Get
                Return CDec(Me("History11"))
            End Get
            Set(value As Decimal)
                Me("History11") = value
            End Set
        End Property

        Public Property History10 As Decimal
            Get
                Return CDec(Me("History10"))
            End Get
            Set(value As Decimal)
                Me("History10") = value
            End Set
        End Property

        Public Property History9 As Decimal
            Get
                Return CDec(Me("History9"))
            End Get
            Set(value As Decimal)
                Me("History9") = value
            End Set
        End Property

        Public Property History8 As Decimal
            Get
                Return CDec(Me("History8"))
            End Get
            Set(value As Decimal)
                Me("History8") = value
            End Set
        End Property

        Public Property History7 As Decimal
            Get
                Return CDec(Me("History7"))
            End Get
            Set(value As Decimal)
                Me("History7") = value
            End Set
        End Property

        Public Property History6 As Decimal
            Get
                Return CDec(Me("History6"))
            End Get
            Set(value As Decimal)
                Me("History6") = value
            End Set
        End Property

        Public Property History5 As Decimal
            Get
                Return CDec(Me("History5"))
            End Get
            Set(value As Decimal)
                Me("History5") = value
            End Set
        End Property

        Public Property History4 As Decimal
            Get
                Return CDec(Me("History4"))
            End Get
            Set(value As Decimal)
                Me("History4") = value
            End Set
        End Property

        Public Property History3 As Decimal
            Get
                Return CDec(Me("History3"))
            End Get
            Set(value As Decimal)
                Me("History3") = value
            End Set
        End Property

        Public Property History2 As Decimal
            Get
                Return CDec(Me("History2"))
            End Get
            Set(value As Decimal)
                Me("History2") = value
            End Set
        End Property

        Public Property History1 As Decimal
            Get
                Return CDec(Me("History1"))
            End Get
            Set(value As Decimal)
                Me("History1") = value
            End Set
        End Property

        Public Property HistoryThisWeek As Decimal
            Get
                ' Comes after History1 and before Future1 in the column order.
                Return CDec(Me("HistoryThisWeek"))
            End Get
            Set(value As Decimal)
                Me("HistoryThisWeek") = value
            End Set
        End Property

        Public Property Future1 As Decimal
            Get
                ' One of four future columns, Future1 to Future4, each 0D until set.
                Return CDec(Me("Future1"))
            End Get
            Set(value As Decimal)
                Me("Future1") = value
            End Set
        End Property

        Public Property Future2 As Decimal
            Get
                Return CDec(Me("Future2"))
            End Get
            Set(value As Decimal)
                Me("Future2") = value
            End Set
        End Property

        Public Property Future3 As Decimal
            Get
                Return CDec(Me("Future3"))
            End Get
            Set(value As Decimal)
                Me("Future3") = value
            End Set
        End Property

        Public Property Future4 As Decimal
            Get
                Return CDec(Me("Future4"))
            End Get
            Set(value As Decimal)
                Me("Future4") = value
            End Set
        End Property

        Public Property Excess_Inventory_Reduction_Timeline As String
            Get
                ' Text, not a number, placed between Future4 and Excess_Inventory_Cost in the
                ' column order.
                Return CStr(Me("Excess_Inventory_Reduction_Timeline"))
            End Get
            Set(value As String)
                Me("Excess_Inventory_Reduction_Timeline") = value
            End Set
        End Property

        Public Property Excess_Inventory_Cost As Decimal
            Get
                ' The last column declared in this class. Week1 to Week13 follow it in the spec
                ' and are read through WeekTimelineRow.
                Return CDec(Me("Excess_Inventory_Cost"))
            End Get
            Set(value As Decimal)
                Me("Excess_Inventory_Cost") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' No constraint limits this table to one row, so nothing here keeps it to a single totals row.
    ''' </summary>
    Public Class OutputTotalsDataTable
        Inherits TypedTableBase(Of OutputTotalsRow)

        Public Sub New()
            TableName = "OutputTotals"
            ' Integer counts come first, then Decimal amounts, then Week1 to Week13 with the same
            ' names as in OutputData, which WeekTimelineRow needs.
            AddColumns(Me, "BufferExcess:Integer,BufferCritical:Integer,BufferNormal:Integer,BufferOrder:Integer,OnHandExcess:Integer,OnHandExpedite:Integer,OnHandNormal:Integer,ExcessInventory:Decimal,ExcessOrders:Decimal,OnHandDollars:Decimal,OnOrderDollars:Decimal,ExcessInventoryCost:Decimal,Week1:Decimal,Week2:Decimal,Week3:Decimal,Week4:Decimal,Week5:Decimal,Week6:Decimal,Week7:Decimal,Week8:Decimal,Week9:Decimal,Week10:Decimal,Week11:Decimal,Week12:Decimal,Week13:Decimal")
        End Sub

        ''' <summary>
        ''' Detached until added with Rows.Add, with every count and amount starting at zero.
        ''' </summary>
        Public Function NewOutputTotalsRow() As OutputTotalsRow
            Return CType(NewRow(), OutputTotalsRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New OutputTotalsRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(OutputTotalsRow)
        End Function
    End Class

    ''' <summary>
    ''' Declares only the count and amount columns, and the week columns are inherited.
    ''' </summary>
    Public Class OutputTotalsRow
        Inherits WeekTimelineRow

        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property BufferExcess As Integer
            Get
                ' Read with CInt from the stored Int32, giving 0 on a new row.
                Return CInt(Me("BufferExcess"))
            End Get
            Set(value As Integer)
                Me("BufferExcess") = value
            End Set
        End Property

        Public Property BufferCritical As Integer
            Get
                Return CInt(Me("BufferCritical"))
            End Get
            Set(value As Integer)
                Me("BufferCritical") = value
            End Set
        End Property

        Public Property BufferNormal As Integer
            Get
                Return CInt(Me("BufferNormal"))
            End Get
            Set(value As Integer)
                Me("BufferNormal") = value
            End Set
        End Property

        Public Property BufferOrder As Integer
            Get
                Return CInt(Me("BufferOrder"))
            End Get
            Set(value As Integer)
                Me("BufferOrder") = value
            End Set
        End Property

        Public Property OnHandExcess As Integer
            Get
                Return CInt(Me("OnHandExcess"))
            End Get
            Set(value As Integer)
                Me("OnHandExcess") = value
            End Set
        End Property

        Public Property OnHandExpedite As Integer
            Get
                Return CInt(Me("OnHandExpedite"))
            End Get
            Set(value As Integer)
                Me("OnHandExpedite") = value
            End Set
        End Property

        Public Property OnHandNormal As Integer
            Get
                Return CInt(Me("OnHandNormal"))
            End Get
            Set(value As Integer)
                Me("OnHandNormal") = value
            End Set
        End Property

        Public Property ExcessInventory As Decimal
            Get
                ' Named without underscores, unlike OutputData's Excess_Inventory, so the two
                ' columns are addressed separately.
                Return CDec(Me("ExcessInventory"))
            End Get
            Set(value As Decimal)
                Me("ExcessInventory") = value
            End Set
        End Property

        Public Property ExcessOrders As Decimal
            Get
                Return CDec(Me("ExcessOrders"))
            End Get
            Set(value As Decimal)
                Me("ExcessOrders") = value
            End Set
        End Property

        Public Property OnHandDollars As Decimal
            Get
                Return CDec(Me("OnHandDollars"))
            End Get
            Set(value As Decimal)
                Me("OnHandDollars") = value
            End Set
        End Property

        Public Property OnOrderDollars As Decimal
            Get
                Return CDec(Me("OnOrderDollars"))
            End Get
            Set(value As Decimal)
                Me("OnOrderDollars") = value
            End Set
        End Property

        Public Property ExcessInventoryCost As Decimal
            Get
                Return CDec(Me("ExcessInventoryCost"))
            End Get
            Set(value As Decimal)
                Me("ExcessInventoryCost") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A row that ends in the 13-week excess timeline: a row of OutputData or OutputTotals.
    ''' </summary>
    Public MustInherit Class WeekTimelineRow
        Inherits DataRow

        ''' <summary>
        ''' Protected, so this class is built only through the OutputData and OutputTotals row
        ''' classes.
        ''' </summary>
        Protected Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property Week1 As Decimal
            Get
                ' Works on any row whose table has a Week1 column. On a row from a table without
                ' one, the lookup throws.
                Return CDec(Me("Week1"))
            End Get
            Set(value As Decimal)
                Me("Week1") = value
            End Set
        End Property

        Public Property Week2 As Decimal
            Get
                Return CDec(Me("Week2"))
            End Get
            Set(value As Decimal)
                Me("Week2") = value
            End Set
        End Property

        Public Property Week3 As Decimal
            Get
                Return CDec(Me("Week3"))
            End Get
            Set(value As Decimal)
                Me("Week3") = value
            End Set
        End Property

        Public Property Week4 As Decimal
            Get
                Return CDec(Me("Week4"))
            End Get
            Set(value As Decimal)
                Me("Week4") = value
            End Set
        End Property

        Public Property Week5 As Decimal
            Get
                Return CDec(Me("Week5"))
            End Get
            Set(value As Decimal)
                Me("Week5") = value
            End Set
        End Property

        Public Property Week6 As Decimal
            Get
                Return CDec(Me("Week6"))
            End Get
            Set(value As Decimal)
                Me("Week6") = value
            End Set
        End Property

        Public Property Week7 As Decimal
            Get
                Return CDec(Me("Week7"))
            End Get
            Set(value As Decimal)
                Me("Week7") = value
            End Set
        End Property

        Public Property Week8 As Decimal
            Get
                Return CDec(Me("Week8"))
            End Get
            Set(value As Decimal)
                Me("Week8") = value
            End Set
        End Property

        Public Property Week9 As Decimal
            Get
                Return CDec(Me("Week9"))
            End Get
            Set(value As Decimal)
                Me("Week9") = value
            End Set
        End Property

        Public Property Week10 As Decimal
            Get
                Return CDec(Me("Week10"))
            End Get
            Set(value As Decimal)
                Me("Week10") = value
            End Set
        End Property

        Public Property Week11 As Decimal
            Get
                Return CDec(Me("Week11"))
            End Get
            Set(value As Decimal)
                Me("Week11") = value
            End Set
        End Property

        Public Property Week12 As Decimal
            Get
                Return CDec(Me("Week12"))
            End Get
            Set(value As Decimal)
                Me("Week12") = value
            End Set
        End Property

        Public Property Week13 As Decimal
            Get
                ' There are thirteen week columns in all, Week1 to Week13, each starting at 0D.
                Return CDec(Me("Week13"))
            End Get
            Set(value As Decimal)
                Me("Week13") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A dated quantity of an item in a warehouse: a row of PullItemSimHistory or PullItemSimForecast.
    ''' </summary>
    Public MustInherit Class PullItemQuantityRow
        Inherits DataRow

        ''' <summary>
        ''' Protected, so this class is built only through the history and forecast row classes.
        ''' </summary>
        Protected Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property pull_item As String
            Get
                ' Shares its name with PullItemSimRow's pull_item but is declared separately, so
                ' each accessor is tied to its own tables' columns.
                Return CStr(Me("pull_item"))
            End Get
            Set(value As String)
                Me("pull_item") = value
            End Set
        End Property

        Public Property whse As String
            Get
                Return CStr(Me("whse"))
            End Get
            Set(value As String)
                Me("whse") = value
            End Set
        End Property

        Public Property PullItemDate As Date
            Get
                ' Date.MinValue on a new row until a date is set.
                Return CDate(Me("PullItemDate"))
            End Get
            Set(value As Date)
                Me("PullItemDate") = value
            End Set
        End Property

        Public Property PullItemQty As Decimal
            Get
                ' 0D on a new row, the same as a stored zero quantity.
                Return CDec(Me("PullItemQty"))
            End Get
            Set(value As Decimal)
                Me("PullItemQty") = value
            End Set
        End Property
    End Class
End Class
