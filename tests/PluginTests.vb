Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Act.UI
Imports Act.UI.LayoutDesigner
Imports Exponenciel.ACTExpo
Imports JallaNia.Exp.QInstallTab

Public Class PluginTests

    <Fact>
    Public Sub MenuItemIsShownInTheContactAndCompanyViewsOnly()
        Using host As New HostSession()
            Assert.Single(host.MenuItems())
            host.App.ShowView(ActApplication.GroupView)
            Assert.Empty(host.MenuItems())
            host.App.ShowView(ActApplication.CompanyView)
            Assert.Single(host.MenuItems())
        End Using
    End Sub

End Class
