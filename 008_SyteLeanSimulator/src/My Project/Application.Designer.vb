Option Strict Off
Option Explicit On

Namespace My

    Partial Friend Class MyApplication

        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
            AddHandler Global.System.AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveBesideProgram
        End Sub

        ''' <summary>
        ''' Started through a path that ends in "\SyteLeanSimulator.exe", as the add-in starts it,
        ''' Mono looks for the program's assemblies one folder too high; they are loaded from beside
        ''' the program instead.
        ''' </summary>
        Private Shared Function ResolveBesideProgram(sender As Object, e As Global.System.ResolveEventArgs) As Global.System.Reflection.Assembly
            Dim folder As String = Global.System.IO.Path.GetDirectoryName(GetType(MyApplication).Assembly.Location.Replace("\"c, "/"c))
            Dim file As String = Global.System.IO.Path.Combine(folder, New Global.System.Reflection.AssemblyName(e.Name).Name & ".dll")
            Return If(Global.System.IO.File.Exists(file), Global.System.Reflection.Assembly.LoadFrom(file), Nothing)
        End Function

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SyteLeanSimulator.MainForm
        End Sub
    End Class
End Namespace
