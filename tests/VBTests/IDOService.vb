Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports IDORequestService

''' <summary>
''' The stand-in IDO request service on a free loopback port, over the data a test gives.
''' </summary>
Public NotInheritable Class IDOService
    Implements IDisposable

    Private ReadOnly _service As RequestService

    Public Sub New(data As DataSet)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _service = New RequestService("http://127.0.0.1:" & Port & "/", data)
        _service.Start()
    End Sub

    Public ReadOnly Property Port As Integer

    Public ReadOnly Property Host As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    ''' <summary>
    ''' The service's sample data, shipped beside it.
    ''' </summary>
    Public Shared Function SampleData() As DataSet
        Return RequestService.LoadData(Path.Combine(Path.GetDirectoryName(GetType(IDOService).Assembly.Location), "IDOData.xml"))
    End Function

    ''' <summary>
    ''' A table with the given "name:Type" columns (the first ones, up to keyCount, the key) and rows.
    ''' </summary>
    Public Shared Function AddTable(data As DataSet, name As String, columns As String, keyCount As Integer, ParamArray rows()() As Object) As DataTable
        Dim table As DataTable = data.Tables.Add(name)
        For Each column As String In columns.Split(","c)
            Dim parts() As String = column.Split(":"c)
            table.Columns.Add(parts(0), Type.GetType("System." & If(parts.Length > 1, parts(1), "String")))
        Next
        table.PrimaryKey = table.Columns.Cast(Of DataColumn)().Take(keyCount).ToArray()
        For Each row() As Object In rows
            table.Rows.Add(row)
        Next
        Return table
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _service.Dispose()
    End Sub
End Class
