Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in's start, as the host calls it: the host hands over its factory and its Excel
''' Application, and shows the ribbons that CreateRibbonObjects makes.
''' </summary>
Public NotInheritable Class ThisAddIn
    Private ReadOnly _application As Excel.Application

    Public Sub New(factory As Microsoft.Office.Tools.Factory, application As Excel.Application)
        _application = application
        Globals.Factory = factory
        Globals.ThisAddIn = Me
        Globals.Ribbons = New ThisRibbonCollection(factory.GetRibbonFactory())
    End Sub

    Public ReadOnly Property Application As Excel.Application
        Get
            Return _application
        End Get
    End Property

    Public Function CreateRibbonObjects() As RibbonBase()
        Return New RibbonBase() {Globals.Ribbons.DecisionRibbon}
    End Function
End Class

''' <summary>
''' What the host handed to the add-in.
''' </summary>
Friend NotInheritable Class Globals
    Friend Shared Property Factory As Microsoft.Office.Tools.Factory
    Friend Shared Property ThisAddIn As ThisAddIn
    Friend Shared Property Ribbons As ThisRibbonCollection
End Class
