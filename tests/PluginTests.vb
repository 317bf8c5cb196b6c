Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Act.UI
Imports Act.UI.LayoutDesigner
Imports Exponenciel.ACTExpo
Imports JallaNia.Exp.QInstallTab

''' <summary>
''' Each test starts its own HostSession, so it runs against a fresh temporary copy of the layouts
''' folder and a new host window, and leaves no layout files behind once the session is disposed.
''' </summary>
Public Class PluginTests

    <Fact>
    Public Sub MenuItemIsShownInTheContactAndCompanyViewsOnly()
        ' Program.Start ends by showing the contact view, so this first count is taken there,
        ' before any view is switched.
        Using host As New HostSession()
            Assert.Single(host.MenuItems())
            host.App.ShowView(ActApplication.GroupView)
            Assert.Empty(host.MenuItems())
            host.App.ShowView(ActApplication.CompanyView)
            Assert.Single(host.MenuItems())
        End Using
    End Sub

    <Fact>
    Public Sub InsertTabWritesACopyWithTheQBDataTabAfterTheLastTabForEachVersion()
        Using host As New HostSession()
            ' Setting Version before each pass changes what ACTFunctions.GetCurrentVersionOfACT
            ' reports, since it casts the host's Version to ActVersion; the layouts are the same
            ' for every version.
            For Each version As Integer In {2010, 2011, 2012, 2013}
                host.App.Version = version
                CheckCopy(host.Folder, "Main.cly", LayoutType.Contact, "Notes")
                CheckCopy(host.Folder, "Company.aly", LayoutType.Company, "Contacts")
            Next
        End Using
    End Sub

    Private Shared Sub CheckCopy(ByVal folder As String, ByVal name As String, ByVal type As LayoutType, ByVal firstTab As String)
        Dim original As String = Path.Combine(folder, name)
        Dim before As String = File.ReadAllText(original)
        ' InsertTab returns 1 here and must leave the original file unchanged; its result goes to
        ' a sibling file with _QB before the extension, so Main.cly gives Main_QB.cly.
        Assert.Equal(1, New QBLayoutManager().InsertTab(original, type))
        Assert.Equal(before, File.ReadAllText(original))
        Dim copy As String = Path.Combine(folder, Path.GetFileNameWithoutExtension(name) & "_QB" & Path.GetExtension(name))
        Dim doc As New XmlDocument
        doc.Load(copy)
        ' This path takes every Object under Tabs, not only tab pages, so the expected three names
        ' also show that nothing else was added there.
        Dim pages As XmlNodeList = doc.SelectNodes("/Layout/Object/Object/Object[@name='Tabs']/Object")
        Assert.Equal({firstTab, "History", "QB Data"}, pages.Cast(Of XmlElement).Select(Function(p) p.GetAttribute("name")))
        Assert.Equal("2", pages(2).SelectSingleNode("Property[@name='TabIndex']").InnerText)
        ' Deleting the copy makes the next version's pass check a file it wrote itself, not one
        ' left by the pass before.
        File.Delete(copy)
    End Sub

    <Fact>
    Public Sub InsertTabReportsEachLayoutItCannotChange()
        Using host As New HostSession()
            ' Writes a test layout into the session folder, which Dispose deletes, and returns its
            ' full path.
            Dim write As Func(Of String, String, String) =
                Function(name, xml)
                    File.WriteAllText(Path.Combine(host.Folder, name), xml)
                    Return Path.Combine(host.Folder, name)
                End Function
            Dim manager As New QBLayoutManager
            ' Each failure has its own code: 9991 for an empty path, 9992 for a file that does not
            ' exist, 9993 for XML that does not parse, 9995 when no object is named Tabs, and 9996
            ' when Tabs holds no TabPage.
            Assert.Equal(9991, manager.InsertTab("", LayoutType.Contact))
            Assert.Equal(9992, manager.InsertTab(Path.Combine(host.Folder, "Missing.cly"), LayoutType.Contact))
            Assert.Equal(9993, manager.InsertTab(write("Broken.cly", "<Layout><Object>"), LayoutType.Contact))
            Assert.Equal(9995, manager.InsertTab(write("NoTabs.cly", "<Layout><Object name='L'><Object name='D'><Object name='Notes'/></Object></Object></Layout>"), LayoutType.Contact))
            Assert.Equal(9996, manager.InsertTab(write("NoPage.aly", "<Layout><Object name='L'><Object name='D'><Object name='Tabs'><Object type='System.Windows.Forms.Label' name='Title'/></Object></Object></Object></Layout>"), LayoutType.Company))
        End Using
    End Sub

    <Fact>
    Public Sub DialogOkWithTheFollowingLayoutWritesTheCopyAndLoadsIt()
        Using host As New HostSession()
            ' The add-on's form is set to the Other choice with Main.cly and confirmed; every
            ' other dialog, here the result message box, is answered with OK.
            host.Answer = Sub(dialog)
                              Dim form As frmInterface = TryCast(dialog, frmInterface)
                              If form Is Nothing Then
                                  dialog.DialogResult = DialogResult.OK
                              Else
                                  form.rbOther.Checked = True
                                  form.txtLayout.Text = Path.Combine(host.Folder, "Main.cly")
                                  form.btnOK.PerformClick()
                              End If
                          End Sub
            host.ClickMenuItem()
            ' Two dialogs are expected in order: the form, then the message box, whose text
            ' follows its type name in Seen.
            host.WaitFor(Function() host.Seen.Count = 2)
            Assert.StartsWith("MessageBoxForm Operation completed successfully!", host.Seen(1))
            Assert.True(File.Exists(Path.Combine(host.Folder, "Main_QB.cly")))
            Dim list As ComboBox = SearchLayout.ControlByType("DevComponents.Editors.ComboBoxEx", host.App)
            ' The stub's manager keeps the folder's file list until RefreshAvailableLayouts runs
            ' again, so the copy is listed only if the list is filled anew after the copy was
            ' written.
            Assert.Equal({"Main.cly", "Main_QB.cly"}, list.Items.Cast(Of String))
            Dim tabs As TabControl = SearchLayout.ControlByType("System.Windows.Forms.TabControl", host.App.CurrentView)
            ' The stub's LoadLayout builds a new TabControl with its first page selected, so QB
            ' Data is selected only if that page is chosen after the load.
            Assert.Equal("QB Data", tabs.SelectedTab.Name)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheHostLogsOffWithoutErrorAndRemovesTheMenuItem()
        ' No Using block: Dispose is called directly so the checks run after the host has closed.
        Dim host As New HostSession()
        Dim shown As New List(Of Integer)
        ' FormClosed comes after the UIClosing and BeforeLogoff events that OnFormClosing raises,
        ' so these views are shown after the add-on has handled both.
        AddHandler host.App.FormClosed,
            Sub()
                For Each view As String In {ActApplication.ContactView, ActApplication.CompanyView, ActApplication.GroupView}
                    host.App.ShowView(view)
                    shown.Add(host.MenuItems().Length)
                Next
            End Sub
        host.Dispose()
        ' The session's timer records every modal dialog, so an empty list means closing opened
        ' none.
        Assert.Empty(host.Seen)
        ' Zero in all three views, including the contact and company views that show the item
        ' while logged on, means the item stays removed after closing.
        Assert.Equal({0, 0, 0}, shown)
    End Sub

    <Fact>
    Public Sub OnlyAnAdministratorGetsTheDialog()
        ' The stub's isAdministrator compares the role to "Administrator" exactly, so "Standard"
        ' gets only the refusal message, while the default role opens the form, which the session
        ' cancels.
        Using host As New HostSession(role:="Standard")
            host.ClickMenuItem()
            Assert.Equal({"MessageBoxForm You must be an ACT! administrator to run this function!"}, host.Seen)
        End Using
        Using host As New HostSession()
            host.ClickMenuItem()
            Assert.Equal({"frmInterface"}, host.Seen)
        End Using
    End Sub

End Class
