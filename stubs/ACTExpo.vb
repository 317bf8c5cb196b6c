' Stand-in for the add-on library Exponenciel.ACTExpo, which no registry serves: a small working
' replacement, written from the plug-in's calls, with only the members that it uses.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Act.UI

Namespace Exponenciel.ACTExpo

    Public Class ExponencielAddon
        Public Enum ActVersion
            ACT2010 = 2010
            ACT2011 = 2011
            ACT2012 = 2012
            ACT2013 = 2013
        End Enum

        Public ReadOnly Property Name As String
        Public Property Registration As Global.Exponenciel.ACTExpo.Registration.AddonRegistration

        Public Sub New(ByVal name As String, ByVal id As Integer, ByVal minimumVersion As ActVersion, ByVal author As String, ByVal website As String)
            Me.Name = name
        End Sub
    End Class

    Public Delegate Sub CommandHandler(ByVal text As String)

    ''' <summary>The add-on's menu item and toolbar button, shown in the views whose flag is set.</summary>
    Public Class Command
        Private ReadOnly app As ActApplication
        Private ReadOnly addon As ExponencielAddon
        Private ReadOnly image As Image
        Private ReadOnly handler As CommandHandler
        Private ReadOnly menuViews As New HashSet(Of ACTFunctions.ViewType)
        Private ReadOnly buttonViews As New HashSet(Of ACTFunctions.ViewType)
        Private menuItem As ToolStripMenuItem
        Private button As ToolStripButton

        Public Sub New(ByVal app As ActApplication, ByVal addon As ExponencielAddon, ByVal image As Image, ByVal handler As CommandHandler)
            Me.app = app
            Me.addon = addon
            Me.image = image
            Me.handler = handler
        End Sub

        Public Property ShouldShowMenuItem(ByVal view As ACTFunctions.ViewType) As Boolean
            Get
                Return menuViews.Contains(view)
            End Get
            Set(ByVal value As Boolean)
                If value Then menuViews.Add(view) Else menuViews.Remove(view)
            End Set
        End Property

        Public Property ShouldShowToolbarButton(ByVal view As ACTFunctions.ViewType) As Boolean
            Get
                Return buttonViews.Contains(view)
            End Get
            Set(ByVal value As Boolean)
                If value Then buttonViews.Add(view) Else buttonViews.Remove(view)
            End Set
        End Property

        Public Sub AddToolbarButtonAndMenuItem(ByVal view As ACTFunctions.ViewType)
            RemoveToolbarButtonsAndMenuItemFromAllViews()
            If ShouldShowMenuItem(view) Then
                menuItem = New ToolStripMenuItem(addon.Name, image, AddressOf Clicked)
                app.MainMenuStrip.Items.Add(menuItem)
            End If
            If ShouldShowToolbarButton(view) Then
                button = New ToolStripButton(addon.Name, image, AddressOf Clicked)
                app.CommandToolStrip.Items.Add(button)
            End If
        End Sub

        Public Sub RemoveToolbarButtonsAndMenuItemFromAllViews()
            If menuItem IsNot Nothing Then menuItem.Dispose()
            If button IsNot Nothing Then button.Dispose()
            menuItem = Nothing
            button = Nothing
        End Sub

        Private Sub Clicked(ByVal sender As Object, ByVal e As EventArgs)
            handler(CType(sender, ToolStripItem).Text)
        End Sub
    End Class

    Public NotInheritable Class ACTFunctions
        Public Enum ViewType
            ContactView
            CompanyView
            LeadView
            OpportunityView
            ContactList
            CompanyList
            LeadList
            OpportunityList
            Schedule
            Group
            Attachment
            CustomActionWindow
            All
        End Enum

        Public Shared Function GetCurrentViewType(ByVal app As ActApplication) As ViewType
            Select Case app.CurrentViewName
                Case ActApplication.ContactView : Return ViewType.ContactView
                Case ActApplication.CompanyView : Return ViewType.CompanyView
                Case ActApplication.GroupView : Return ViewType.Group
                Case Else : Return ViewType.All
            End Select
        End Function

        Public Shared Function GetCurrentVersionOfACT(ByVal app As ActApplication) As ExponencielAddon.ActVersion
            Return CType(app.Version, ExponencielAddon.ActVersion)
        End Function
    End Class

    Public NotInheritable Class UserRoles
        Public Shared Function isAdministrator(ByVal app As ActApplication) As Boolean
            Return app.UserRole = "Administrator"
        End Function
    End Class

    Public NotInheritable Class SearchLayout
        Public Shared Function ControlByType(ByVal typeName As String, ByVal root As Control) As Control
            Return FindControl(root, Function(c) c.GetType().FullName = typeName)
        End Function

        Public Shared Function ControlByNameAndType(ByVal name As String, ByVal typeName As String, ByVal root As Control) As Control
            Return FindControl(root, Function(c) c.Name = name AndAlso c.GetType().FullName = typeName)
        End Function

        Private Shared Function FindControl(ByVal root As Control, ByVal fits As Func(Of Control, Boolean)) As Control
            If fits(root) Then Return root
            For Each child As Control In root.Controls
                Dim found As Control = FindControl(child, fits)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>Shows an exception that nothing caught in the add-on's error dialog.</summary>
    Public Class ErrorHandler
        Private ReadOnly addon As ExponencielAddon

        Public Sub New(ByVal addon As ExponencielAddon)
            Me.addon = addon
        End Sub

        Public Sub UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
            ShowError(e.ExceptionObject.ToString())
        End Sub

        Public Sub GlobalExceptionControl(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
            ShowError(e.Exception.ToString())
        End Sub

        Private Sub ShowError(ByVal text As String)
            Using errorForm As New Global.Exponenciel.ACTExpo.Forms.FormError(addon, text)
                errorForm.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace

Namespace Exponenciel.ACTExpo.Forms

    Public Class FormError
        Inherits Form

        Public Sub New(ByVal addon As ExponencielAddon, ByVal text As String)
            Me.Text = addon.Name
            Size = New Size(520, 300)
            Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = text})
            Controls.Add(ok)
            AcceptButton = ok
        End Sub
    End Class

End Namespace

Namespace Exponenciel.ACTExpo.Registration

    ''' <summary>The add-on's licence registration. This stand-in holds no licence and never registers
    ''' the add-on: it only notes the logged-on user and forgets it again.</summary>
    Public Class AddonRegistration
        Private ReadOnly app As ActApplication
        Private user As String

        Public Sub New(ByVal app As ActApplication, ByVal addon As ExponencielAddon, ByVal key As Byte(), ByVal iv As Byte(), ByVal flag As Boolean)
            Me.app = app
        End Sub

        Public Sub InitializationAfterLogon()
            user = app.UserName
        End Sub

        Public Sub ResetUser()
            user = Nothing
        End Sub
    End Class

End Namespace

Namespace Exponenciel.ACTExpo.Files

    ''' <summary>The add-on's trace file, in the temporary folder and named after the add-on.</summary>
    Public Class TraceLog
        Private ReadOnly writer As StreamWriter

        Public Sub New(ByVal addon As ExponencielAddon)
            writer = New StreamWriter(New FileStream(Path.Combine(Path.GetTempPath(), addon.Name & ".log"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
        End Sub

        Public Sub Close()
            writer.Close()
        End Sub
    End Class

End Namespace

Namespace Exponenciel.ACTExpo.ApplicationSettings

    Public Class Location
    End Class

End Namespace
