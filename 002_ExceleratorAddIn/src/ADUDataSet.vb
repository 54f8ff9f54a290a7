''' <summary>
''' The ADU calculation's result: one row per item with history or demand.
''' </summary>
Public Class ADUDataSet
    Inherits DataSet

    Public ReadOnly Property OutputData As New OutputDataDataTable()

    Public Sub New()
        Tables.Add(OutputData)
    End Sub

    Public Class OutputDataDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("OutputData")
            Columns.Add("Item", GetType(String))
            Columns.Add("Description", GetType(String))
            Columns.Add("HistoryQty", GetType(Decimal))
            Columns.Add("DemandQty", GetType(Decimal))
            Columns.Add("ADU", GetType(Decimal))
        End Sub
    End Class
End Class
