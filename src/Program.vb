Friend Module Program
    <STAThread>
    Friend Sub Main(args As String())
        ' These settings must be applied before the first window is created. Run blocks until
        ' MainForm closes.
#If NETCOREAPP
        Application.SetHighDpiMode(HighDpiMode.SystemAware)
#End If
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainForm())
    End Sub
End Module
