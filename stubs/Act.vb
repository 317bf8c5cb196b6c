' Stand-in for the host CRM's SDK (Act.UI, Act.UI.LayoutDesigner, Act.Framework), which no registry
' serves: a plain window with a menu strip and a tool strip for plug-in commands, a list of the current
' view's layouts and a view that shows the loaded layout's tabs. It is not the host program.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Act.Framework.Common.SupplementalFiles
Imports Act.UI.LayoutDesigner

Namespace Act.UI

    Public Interface IPlugin
        Sub OnLoad(ByVal actApp As ActApplication)
        Sub OnUnLoad()
    End Interface

    Public Class ViewEventArgs
        Inherits EventArgs
    End Class

    Public Class ApplicationState
        Public Event LayoutLoaded(ByVal layout As LayoutFileInfo)

        Friend Sub RaiseLayoutLoaded(ByVal layout As LayoutFileInfo)
            RaiseEvent LayoutLoaded(layout)
        End Sub
    End Class

    ''' <summary>The host's main window.</summary>
    Public Class ActApplication
        Inherits Form

        Public Const ContactView As String = "Contact Detail"
        Public Const CompanyView As String = "Company Detail"
        Public Const GroupView As String = "Group Detail"

        Public Event AfterLogon As EventHandler
        Public Event ViewLoaded(ByVal sender As Object, ByVal e As ViewEventArgs)
        Public Event BeforeLogoff As EventHandler
        Public Event UIClosing As EventHandler

        Public ReadOnly Property ActFramework As Act.Framework.ActFramework
        Public ReadOnly Property UILayoutDesignerManager As UILayoutDesignerManager
        Public ReadOnly Property ApplicationState As New ApplicationState
        Public ReadOnly Property CurrentView As New Panel With {.Dock = DockStyle.Fill}
        Public ReadOnly Property CommandToolStrip As New ToolStrip
        Public Property CurrentViewName As String
        Public Property UserName As String
        Public Property UserRole As String
        Public Property Version As Integer

        Private ReadOnly layoutList As New DevComponents.Editors.ComboBoxEx With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}

        Public Sub New(ByVal layoutsFolder As String)
            ActFramework = New Act.Framework.ActFramework(layoutsFolder)
            UILayoutDesignerManager = New UILayoutDesignerManager(ActFramework)
            Text = "CRM host (stand-in)"
            Size = New Size(640, 420)
            MainMenuStrip = New MenuStrip
            Dim views As New ToolStripMenuItem("View")
            For Each view As String In {ContactView, CompanyView, GroupView}
                views.DropDownItems.Add(view, Nothing, Sub() ShowView(view))
            Next
            MainMenuStrip.Items.Add(views)
            AddHandler layoutList.SelectedIndexChanged, AddressOf LayoutChosen
            Controls.AddRange(New Control() {CurrentView, layoutList, CommandToolStrip, MainMenuStrip})
        End Sub

        Public Sub LogOn(ByVal user As String, ByVal role As String)
            UserName = user
            UserRole = role
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Shows a view: lists its layouts, loads its current one, then raises ViewLoaded.</summary>
        Public Sub ShowView(ByVal view As String)
            CurrentViewName = view
            CurrentView.Controls.Clear()
            layoutList.Items.Clear()
            Dim type As LayoutType? = LayoutTypeOf(view)
            If type.HasValue Then
                For Each ly As LayoutFileInfo In UILayoutDesignerManager.GetAvailableLayouts(type.Value)
                    layoutList.Items.Add(ly.layoutName)
                Next
                Dim current As LayoutFileInfo = UILayoutDesignerManager.GetCurrentLayout(type.Value)
                If current IsNot Nothing Then layoutList.SelectedItem = current.layoutName
            End If
            RaiseEvent ViewLoaded(Me, New ViewEventArgs)
        End Sub

        Private Shared Function LayoutTypeOf(ByVal view As String) As LayoutType?
            Select Case view
                Case ContactView : Return LayoutType.Contact
                Case CompanyView : Return LayoutType.Company
                Case Else : Return Nothing
            End Select
        End Function

        Private Sub LayoutChosen(ByVal sender As Object, ByVal e As EventArgs)
            Dim type As LayoutType? = LayoutTypeOf(CurrentViewName)
            If layoutList.SelectedIndex < 0 OrElse Not type.HasValue Then Return
            Dim ly As LayoutFileInfo = UILayoutDesignerManager.GetAvailableLayouts(type.Value).FirstOrDefault(Function(l) l.layoutName = CStr(layoutList.SelectedItem))
            If ly IsNot Nothing Then LoadLayout(ly, type.Value)
        End Sub

        ''' <summary>Shows the layout's tab pages (the TabPage objects under the object named "Tabs").</summary>
        Private Sub LoadLayout(ByVal ly As LayoutFileInfo, ByVal type As LayoutType)
            Dim doc As New XmlDocument
            doc.Load(ly.fileName)
            Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
            For Each page As XmlElement In doc.SelectNodes("/Layout/Object/Object/Object[@name='Tabs']/Object[starts-with(@type,'System.Windows.Forms.TabPage')]")
                tabs.TabPages.Add(New TabPage(page.GetAttribute("name")) With {.Name = page.GetAttribute("name")})
            Next
            CurrentView.Controls.Clear()
            CurrentView.Controls.Add(tabs)
            UILayoutDesignerManager.SetCurrentLayout(type, ly)
            ApplicationState.RaiseLayoutLoaded(ly)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            RaiseEvent UIClosing(Me, EventArgs.Empty)
            RaiseEvent BeforeLogoff(Me, EventArgs.Empty)
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace

Namespace Act.UI.LayoutDesigner

    Public Enum LayoutType
        Contact
        Company
    End Enum

    Public Class LayoutFileInfo
        Public fileName As String
        Public layoutName As String

        Public Sub New(ByVal path As String)
            fileName = path
            layoutName = IO.Path.GetFileName(path)
        End Sub
    End Class

    ''' <summary>Lists the layout files of the layouts folder: .cly for contacts, .aly for companies.</summary>
    Public Class UILayoutDesignerManager
        Private ReadOnly framework As Act.Framework.ActFramework
        Private ReadOnly available As New Dictionary(Of LayoutType, LayoutFileInfo())
        Private ReadOnly current As New Dictionary(Of LayoutType, LayoutFileInfo)

        Friend Sub New(ByVal framework As Act.Framework.ActFramework)
            Me.framework = framework
            RefreshAvailableLayouts()
        End Sub

        Public Sub RefreshAvailableLayouts()
            available(LayoutType.Contact) = FindLayouts(SupplementalType.ContactLayout, "*.cly")
            available(LayoutType.Company) = FindLayouts(SupplementalType.CompanyLayout, "*.aly")
        End Sub

        Private Function FindLayouts(ByVal type As SupplementalType, ByVal pattern As String) As LayoutFileInfo()
            Dim folder As String = framework.SupplementalFileManager.Workgroup.GetTypePath(type, True)
            Return Directory.GetFiles(folder, pattern).OrderBy(Function(f) f).Select(Function(f) New LayoutFileInfo(f)).ToArray()
        End Function

        Public Function GetAvailableLayouts(ByVal type As LayoutType) As LayoutFileInfo()
            Return available(type)
        End Function

        ''' <summary>The layout last loaded for this type, else the first one listed.</summary>
        Public Function GetCurrentLayout(ByVal type As LayoutType) As LayoutFileInfo
            Dim ly As LayoutFileInfo = Nothing
            If current.TryGetValue(type, ly) Then Return ly
            Return available(type).FirstOrDefault()
        End Function

        Friend Sub SetCurrentLayout(ByVal type As LayoutType, ByVal ly As LayoutFileInfo)
            current(type) = ly
        End Sub
    End Class

End Namespace

Namespace Act.Framework

    Public Class ActFramework
        Public ReadOnly Property SupplementalFileManager As SupplementalFileManager

        Public Sub New(ByVal layoutsFolder As String)
            SupplementalFileManager = New SupplementalFileManager(layoutsFolder)
        End Sub
    End Class

End Namespace

Namespace Act.Framework.Common.SupplementalFiles

    Public Enum SupplementalType
        ContactLayout
        CompanyLayout
    End Enum

    Public Class SupplementalFileManager
        Public ReadOnly Property Workgroup As SupplementalFileLocation

        Public Sub New(ByVal layoutsFolder As String)
            Workgroup = New SupplementalFileLocation(layoutsFolder)
        End Sub
    End Class

    ''' <summary>Where the workgroup's supplemental files lie: one folder holds both kinds of layout.</summary>
    Public Class SupplementalFileLocation
        Private ReadOnly folder As String

        Public Sub New(ByVal folder As String)
            Me.folder = folder
        End Sub

        Public Function GetTypePath(ByVal type As SupplementalType, ByVal create As Boolean) As String
            If create Then Directory.CreateDirectory(folder)
            Return folder
        End Function
    End Class

End Namespace
