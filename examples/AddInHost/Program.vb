Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Example: does the host's part for the add-in, and no more. It opens (or creates) a workbook in
''' the Excel stand-in, creates ThisAddIn, raises the ribbon's Load, shows the ribbon's groups and
''' buttons in a window, raises a button's Click with the Excel window as its Context, and saves
''' the workbook when the window closes.
''' Usage: AddInHost.exe [workbook.xlsx]
''' </summary>
Public Module Program
    <STAThread>
    Public Sub Main(args() As String)
        Dim path As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), "AddInHost.xlsx"))
        Dim excel As New Excel.Application()
        Dim book As Excel.Workbook = If(File.Exists(path), excel.Workbooks.Open(path), excel.Workbooks.Add())
        If Not File.Exists(path) Then book.SaveAs(path)
        Dim addIn As New ExceleratorAddIn.ThisAddIn(New Microsoft.Office.Tools.Factory(New RibbonFactory()), excel)
        Dim window As New Form() With {.Text = "Excel stand-in: " & path, .Width = 1000, .Height = 320}
        Dim tips As New ToolTip()
        Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        For Each ribbon As RibbonBase In addIn.CreateRibbonObjects()
            ribbon.RaiseLoad()
            For Each tab As RibbonTab In ribbon.Tabs
                For Each group As RibbonGroup In tab.Groups
                    Dim box As New GroupBox() With {.Text = tab.Label & " / " & group.Label, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                    Dim buttons As New FlowLayoutPanel() With {.Location = New Drawing.Point(6, 20), .AutoSize = True}
                    For Each ribbonButton As RibbonButton In group.Items.OfType(Of RibbonButton)()
                        Dim button As New Button() With {.Text = ribbonButton.Label, .AutoSize = True, .Name = ribbonButton.Name}
                        AddHandler button.MouseEnter, Sub() tips.SetToolTip(button, ribbonButton.SuperTip)
                        AddHandler button.Click, Sub() ribbonButton.PerformClick(excel.ActiveWindow)
                        buttons.Controls.Add(button)
                    Next
                    box.Controls.Add(buttons)
                    panel.Controls.Add(box)
                Next
            Next
        Next
        window.Controls.Add(panel)
        AddHandler window.FormClosed, Sub() book.SaveAs(path)
        Application.Run(window)
    End Sub
End Module
