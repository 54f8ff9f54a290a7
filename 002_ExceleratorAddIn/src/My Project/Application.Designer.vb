Option Strict Off
Option Explicit On

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The add-in's own assembly information, whichever program hosts the add-in.
        ''' </summary>
        Public Shadows ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo =
            New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(MyApplication).Assembly)
    End Class
End Namespace
