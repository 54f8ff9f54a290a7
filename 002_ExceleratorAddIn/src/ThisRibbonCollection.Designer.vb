<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")>  _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend ReadOnly Property DecisionRibbon() As DecisionRibbon
        Get
            Return Me.GetRibbon(Of DecisionRibbon)()
        End Get
    End Property
    
    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
