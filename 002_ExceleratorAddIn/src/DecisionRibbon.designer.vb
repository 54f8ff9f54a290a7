Partial Class DecisionRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Ribbon overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.DecisionTab = Me.Factory.CreateRibbonTab
        Me.ExceleratorGroup = Me.Factory.CreateRibbonGroup
        Me.AboutButton = Me.Factory.CreateRibbonButton
        Me.Separator3 = Me.Factory.CreateRibbonSeparator
        Me.CreateConfigInfoButton = Me.Factory.CreateRibbonButton
        Me.AvailableFormsFieldsButton = Me.Factory.CreateRibbonButton
        Me.IDOQueryButton = Me.Factory.CreateRibbonButton
        Me.ScheduleExceleratorButton = Me.Factory.CreateRibbonButton
        Me.Separator2 = Me.Factory.CreateRibbonSeparator
        Me.CurrencyRatesButton = Me.Factory.CreateRibbonButton
        Me.CalculateAduButton = Me.Factory.CreateRibbonButton
        Me.InventoryImporterGroup = Me.Factory.CreateRibbonGroup
        Me.ImporterDocsButton = Me.Factory.CreateRibbonButton
        Me.RunImporterButton = Me.Factory.CreateRibbonButton
        Me.SyteLeanGroup = Me.Factory.CreateRibbonGroup
        Me.SimulatorDocsButton = Me.Factory.CreateRibbonButton
        Me.RunSimulationButton = Me.Factory.CreateRibbonButton
        Me.DecisionTab.SuspendLayout()
        Me.ExceleratorGroup.SuspendLayout()
        Me.InventoryImporterGroup.SuspendLayout()
        Me.SyteLeanGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'DecisionTab
        '
        Me.DecisionTab.Groups.Add(Me.ExceleratorGroup)
        Me.DecisionTab.Groups.Add(Me.InventoryImporterGroup)
        Me.DecisionTab.Groups.Add(Me.SyteLeanGroup)
        Me.DecisionTab.Label = "Excelerator"
        Me.DecisionTab.Name = "DecisionTab"
        '
        'ExceleratorGroup
        '
        Me.ExceleratorGroup.Items.Add(Me.AboutButton)
        Me.ExceleratorGroup.Items.Add(Me.Separator3)
        Me.ExceleratorGroup.Items.Add(Me.CreateConfigInfoButton)
        Me.ExceleratorGroup.Items.Add(Me.AvailableFormsFieldsButton)
        Me.ExceleratorGroup.Items.Add(Me.IDOQueryButton)
        Me.ExceleratorGroup.Items.Add(Me.ScheduleExceleratorButton)
        Me.ExceleratorGroup.Items.Add(Me.Separator2)
        Me.ExceleratorGroup.Items.Add(Me.CurrencyRatesButton)
        Me.ExceleratorGroup.Items.Add(Me.CalculateAduButton)
        Me.ExceleratorGroup.Label = "Excelerator"
        Me.ExceleratorGroup.Name = "ExceleratorGroup"
        '
        'AboutButton
        '
        Me.AboutButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.AboutButton.Image = My.Resources.Resources.icons8_about_30
        Me.AboutButton.Label = "About"
        Me.AboutButton.Name = "AboutButton"
        Me.AboutButton.ScreenTip = "About"
        Me.AboutButton.ShowImage = True
        Me.AboutButton.SuperTip = "About this Add-In"
        '
        'Separator3
        '
        Me.Separator3.Name = "Separator3"
        '
        'CreateConfigInfoButton
        '
        Me.CreateConfigInfoButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CreateConfigInfoButton.Image = My.Resources.Resources.icons8_create_30
        Me.CreateConfigInfoButton.Label = "Create ConfigInfo"
        Me.CreateConfigInfoButton.Name = "CreateConfigInfoButton"
        Me.CreateConfigInfoButton.ShowImage = True
        '
        'AvailableFormsFieldsButton
        '
        Me.AvailableFormsFieldsButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.AvailableFormsFieldsButton.Image = My.Resources.Resources.icons8_search_property_30
        Me.AvailableFormsFieldsButton.Label = "CSI Forms && Fields"
        Me.AvailableFormsFieldsButton.Name = "AvailableFormsFieldsButton"
        Me.AvailableFormsFieldsButton.ShowImage = True
        '
        'IDOQueryButton
        '
        Me.IDOQueryButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.IDOQueryButton.Image = My.Resources.Resources.icons8_binoculars_30
        Me.IDOQueryButton.Label = "Launch IDOQuery"
        Me.IDOQueryButton.Name = "IDOQueryButton"
        Me.IDOQueryButton.ScreenTip = "Run Excelerator Plugin"
        Me.IDOQueryButton.ShowImage = True
        '
        'ScheduleExceleratorButton
        '
        Me.ScheduleExceleratorButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ScheduleExceleratorButton.Image = My.Resources.Resources.icons8_alarm_clock_30
        Me.ScheduleExceleratorButton.Label = "Schedule Queries"
        Me.ScheduleExceleratorButton.Name = "ScheduleExceleratorButton"
        Me.ScheduleExceleratorButton.ScreenTip = "Schedule Query Execution"
        Me.ScheduleExceleratorButton.ShowImage = True
        Me.ScheduleExceleratorButton.SuperTip = "Schedule Excelerator queries to run at time-based intervals."
        '
        'Separator2
        '
        Me.Separator2.Name = "Separator2"
        '
        'CurrencyRatesButton
        '
        Me.CurrencyRatesButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CurrencyRatesButton.Image = My.Resources.Resources.icons8_currency_exchange_30
        Me.CurrencyRatesButton.Label = "Download Currency Rates"
        Me.CurrencyRatesButton.Name = "CurrencyRatesButton"
        Me.CurrencyRatesButton.ScreenTip = "Download Currency Rates"
        Me.CurrencyRatesButton.ShowImage = True
        Me.CurrencyRatesButton.SuperTip = "Download live currency rates which can then be uploaded to CSI"
        '
        'CalculateAduButton
        '
        Me.CalculateAduButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CalculateAduButton.Image = My.Resources.Resources.icons8_calculator_30
        Me.CalculateAduButton.Label = "Calculate ADUs"
        Me.CalculateAduButton.Name = "CalculateAduButton"
        Me.CalculateAduButton.ScreenTip = "Calculate ADUs"
        Me.CalculateAduButton.ShowImage = True
        '
        'InventoryImporterGroup
        '
        Me.InventoryImporterGroup.Items.Add(Me.ImporterDocsButton)
        Me.InventoryImporterGroup.Items.Add(Me.RunImporterButton)
        Me.InventoryImporterGroup.Label = "Inventory Importer"
        Me.InventoryImporterGroup.Name = "InventoryImporterGroup"
        '
        'ImporterDocsButton
        '
        Me.ImporterDocsButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ImporterDocsButton.Image = My.Resources.Resources.icons8_info_30
        Me.ImporterDocsButton.Label = "Help Docs"
        Me.ImporterDocsButton.Name = "ImporterDocsButton"
        Me.ImporterDocsButton.ScreenTip = "Show Help Docs"
        Me.ImporterDocsButton.ShowImage = True
        '
        'RunImporterButton
        '
        Me.RunImporterButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RunImporterButton.Image = My.Resources.Resources.icons8_next_30
        Me.RunImporterButton.Label = "Run Importer"
        Me.RunImporterButton.Name = "RunImporterButton"
        Me.RunImporterButton.ScreenTip = "Run Excelerator Plugin"
        Me.RunImporterButton.ShowImage = True
        '
        'SyteLeanGroup
        '
        Me.SyteLeanGroup.Items.Add(Me.SimulatorDocsButton)
        Me.SyteLeanGroup.Items.Add(Me.RunSimulationButton)
        Me.SyteLeanGroup.Label = "SyteLEAN Simulator"
        Me.SyteLeanGroup.Name = "SyteLeanGroup"
        '
        'SimulatorDocsButton
        '
        Me.SimulatorDocsButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SimulatorDocsButton.Image = My.Resources.Resources.icons8_info_30
        Me.SimulatorDocsButton.Label = "Help Docs"
        Me.SimulatorDocsButton.Name = "SimulatorDocsButton"
        Me.SimulatorDocsButton.ScreenTip = "Show Help Docs"
        Me.SimulatorDocsButton.ShowImage = True
        '
        'RunSimulationButton
        '
        Me.RunSimulationButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RunSimulationButton.Image = My.Resources.Resources.icons8_next_30
        Me.RunSimulationButton.Label = "Run Simulation"
        Me.RunSimulationButton.Name = "RunSimulationButton"
        Me.RunSimulationButton.ScreenTip = "Run Excelerator Plugin"
        Me.RunSimulationButton.ShowImage = True
        '
        'DecisionRibbon
        '
        Me.Name = "DecisionRibbon"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.DecisionTab)
        Me.DecisionTab.ResumeLayout(False)
        Me.DecisionTab.PerformLayout()
        Me.ExceleratorGroup.ResumeLayout(False)
        Me.ExceleratorGroup.PerformLayout()
        Me.InventoryImporterGroup.ResumeLayout(False)
        Me.InventoryImporterGroup.PerformLayout()
        Me.SyteLeanGroup.ResumeLayout(False)
        Me.SyteLeanGroup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DecisionTab As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents ExceleratorGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents AboutButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CurrencyRatesButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CalculateAduButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ScheduleExceleratorButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents LicensingButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Separator2 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents AvailableFormsFieldsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Separator3 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents CreateConfigInfoButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents IDOQueryButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents InventoryImporterGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ImporterDocsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents RunImporterButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SyteLeanGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents RunSimulationButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SimulatorDocsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class
