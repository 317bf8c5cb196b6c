' Stand-in for the host program: it loads a plug-in DLL as the CRM does, creates each class in it that
' implements Act.UI.IPlugin, calls OnLoad, logs the user on, shows the contact view and runs the window.
' Usage: Host.exe PLUGIN.dll [--role ROLE] [--version 2010|2011|2012|2013] [--layouts FOLDER]
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Act.UI

Public Module Program

    <STAThread>
    Public Sub Main(ByVal args As String())
        Dim options As New Dictionary(Of String, String) From {
            {"--role", "Administrator"},
            {"--version", "2013"},
            {"--layouts", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Layouts")}}
        For i As Integer = 1 To args.Length - 2 Step 2
            options(args(i)) = args(i + 1)
        Next
        Application.Run(Start(args(0), options("--role"), CInt(options("--version")), options("--layouts")))
    End Sub

    ''' <summary>Loads the plug-ins, shows the host's window, logs on and shows the contact view.</summary>
    Public Function Start(ByVal pluginPath As String, ByVal role As String, ByVal version As Integer, ByVal layoutsFolder As String) As ActApplication
        Dim app As New ActApplication(layoutsFolder) With {.Version = version}
        For Each type As Type In Assembly.LoadFrom(pluginPath).GetTypes()
            If GetType(IPlugin).IsAssignableFrom(type) AndAlso Not type.IsAbstract Then
                CType(Activator.CreateInstance(type, nonPublic:=True), IPlugin).OnLoad(app)
            End If
        Next
        app.Show()
        app.LogOn(Environment.UserName, role)
        app.ShowView(ActApplication.ContactView)
        Return app
    End Function

End Module
