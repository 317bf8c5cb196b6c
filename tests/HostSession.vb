Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Act.UI

''' <summary>
''' Starts the host stand-in with the plug-in, as its program does, on a copy of the host's layouts, and
''' answers each modal dialog that opens (by default with Cancel), so that no test waits on one.
''' </summary>
Friend Class HostSession
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly App As ActApplication
    ''' <summary>Each dialog seen: its type's name, then the message of a message box.</summary>
    Public ReadOnly Seen As New List(Of String)
    Public Answer As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.Cancel
    Private WithEvents watcher As New Timer With {.Interval = 50, .Enabled = True}
    Private ReadOnly answered As New HashSet(Of Form)

    Public Sub New(Optional ByVal role As String = "Administrator", Optional ByVal version As Integer = 2013)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Folder)
        For Each layout As String In Directory.GetFiles(Path.Combine(bin, "Layouts"))
            File.Copy(layout, Path.Combine(Folder, Path.GetFileName(layout)))
        Next
        App = Program.Start(Path.Combine(bin, "JallaNiaExpQInstallTab.dll"), role, version, Folder)
    End Sub

    Public Function MenuItems() As ToolStripItem()
        Return App.MainMenuStrip.Items.Cast(Of ToolStripItem).Where(Function(i) i.Text = JallaNia.Exp.QInstallTab.Plugin.ThisAddon.Name).ToArray()
    End Function

    Public Sub ClickMenuItem()
        MenuItems().Single().PerformClick()
    End Sub

    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(condition())
    End Sub

    Private Sub watcher_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles watcher.Tick
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If dialog.Modal AndAlso dialog.Visible AndAlso answered.Add(dialog) Then
                Dim message As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Seen.Add((dialog.GetType().Name & " " & If(message Is Nothing, "", message.GetValue(dialog))).Trim())
                ' Answered from the dialog's own loop: this timer does not tick again while its handler runs.
                dialog.BeginInvoke(New Action(Sub() Answer(dialog)))
            End If
        Next
    End Sub

    ''' <summary>Closes the host, as its user does, and deletes the layouts folder.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close()
        watcher.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
