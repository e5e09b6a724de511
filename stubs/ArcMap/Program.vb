' Stand-in for the ArcMap program: starts it with the shapefiles named on the command line as
' layers of one map, loads the extension (App.dll next to the exe) and shows the main window.
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Dim window As New MainForm()
        For Each path In args
            window.Session.OpenShapefile(path)
        Next
        window.Session.LoadAssembly(Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.dll")))
        window.Session.OpenBars()
        window.Build()
        window.Session.Document.FireNewDocument()
        Application.Run(window)
    End Sub
End Module
