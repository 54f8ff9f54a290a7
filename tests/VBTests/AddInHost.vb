Imports System.Reflection
Imports System.Windows.Forms
Imports ExceleratorAddIn
Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The host's part, as the AddInHost example does it: a workbook in the Excel stand-in, ThisAddIn,
''' the ribbon loaded, and clicks with the Excel window as the control's Context. Every modal
''' dialog a click opens is recorded (title and text) and answered by Answer.
''' </summary>
Public NotInheritable Class AddInHost
    Implements IDisposable

    Public ReadOnly Excel As New Excel.Application()
    Public ReadOnly Ribbon As RibbonBase
    Public ReadOnly Dialogs As New List(Of String)
    Public Answer As Func(Of Form, DialogResult) = Function(f) DialogResult.OK
    Private ReadOnly _answered As New HashSet(Of Form)
    Private ReadOnly _timer As Threading.Timer

    Public Sub New()
        Excel.Workbooks.Add()
        Ribbon = New ThisAddIn(New Microsoft.Office.Tools.Factory(New RibbonFactory()), Excel).CreateRibbonObjects()(0)
        Ribbon.RaiseLoad()
        _timer = New Threading.Timer(AddressOf AnswerDialogs, Nothing, 100, 100)
    End Sub

    Public ReadOnly Property Book As Excel.Workbook
        Get
            Return Excel.ActiveWorkbook
        End Get
    End Property

    Public Function SheetNames() As String()
        Return Book.Worksheets.Select(Function(s) s.Name).ToArray()
    End Function

    Public Sub Click(buttonName As String)
        Ribbon.Tabs.SelectMany(Function(t) t.Groups).SelectMany(Function(g) g.Items).OfType(Of RibbonButton)().First(Function(b) b.Name = buttonName).PerformClick(Excel.ActiveWindow)
    End Sub

    ''' <summary>
    ''' Pumps the window messages (so awaited work and dialogs go on) until the condition holds.
    ''' </summary>
    Public Sub WaitFor(condition As Func(Of Boolean))
        If Not Pump(condition, 30) Then Throw New TimeoutException("Waited 30 s; dialogs: " & String.Join(" / ", Dialogs))
    End Sub

    ''' <summary>
    ''' Pumps this thread's window messages until the condition holds (True) or the time is up (False).
    ''' </summary>
    Public Shared Function Pump(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not condition()
            If Date.Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return True
    End Function

    Private Sub AnswerDialogs(state As Object)
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If form.Modal AndAlso form.Visible AndAlso _answered.Add(form) Then
                Dim message As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                SyncLock Dialogs
                    Dialogs.Add(form.Text & ": " & If(message Is Nothing, form.GetType().Name, CStr(message.GetValue(form))))
                End SyncLock
                Dim result As DialogResult = Answer(form)
                form.BeginInvoke(Sub() form.DialogResult = result)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
