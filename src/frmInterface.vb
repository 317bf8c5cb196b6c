' Lets the user choose either the layout currently shown in the Contact or Company view or a
' layout file picked from disk, and passes that file and its type to QBLayoutManager.InsertTab.
' When InsertTab returns 1, the form hides itself, refreshes the available layouts and rebuilds
' the application's layout combo box. It then starts a one-second timer that keeps selecting the
' new "_QB" layout in that combo. When the application reports that layout as loaded, the
' LayoutLoaded handler stops the timer, brings the "QB Data" tab forward, detaches itself and
' informs the user. The fields cboLayout and newLayoutName are set in btnOK_Click and read by both
' later handlers.
Imports System.Windows.Forms
Imports Act.UI.LayoutDesigner
Imports Act.Framework.Common
Imports System.Windows.Forms.Control
Imports Act.Framework
Imports System.IO
Imports Exponenciel.ACTExpo

Public Class frmInterface
    ''' <summary>
    ''' Drives the repeated selection in tmr_tick; it is enabled after a successful insert and
    ''' disabled in ACTAPP_LayoutLoaded once the new layout has loaded.
    ''' </summary>
    Dim tmr As New Timer
    ''' <summary>
    ''' Layout combo box found among the application's controls by SearchLayout.ControlByType; set
    ''' in btnOK_Click and read by tmr_tick.
    ''' </summary>
    Dim cboLayout As DevComponents.Editors.ComboBoxEx
    ''' <summary>
    ''' File name of the modified layout, for example Main_QB.cly; matched against combo items in
    ''' tmr_tick and against the loaded layout's name in ACTAPP_LayoutLoaded.
    ''' </summary>
    Dim newLayoutName As String

    Private Sub frmInterface_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Sets the dialog filter and start folder from the current view: contact layouts use the
    ''' workgroup ContactLayout path, and company layouts use the CompanyLayout path. The start
    ''' folder is applied only when that directory exists.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        'Open file dialog
        Dim baseDirectory As String = vbNullString

        'Applying file filter
        Select Case Exponenciel.ACTExpo.ACTFunctions.GetCurrentViewType(Plugin.ACTAPPL)
            Case Exponenciel.ACTExpo.ACTFunctions.ViewType.ContactView
                Me.OpenFileDialog1.Filter = "Contact Layouts (*.cly)|*cly"
                baseDirectory = Plugin.ACTAPPL.ActFramework.SupplementalFileManager.Workgroup.GetTypePath(SupplementalFiles.SupplementalType.ContactLayout, True)
            Case Exponenciel.ACTExpo.ACTFunctions.ViewType.CompanyView
                Me.OpenFileDialog1.Filter = "Company Layouts (*.aly)|*aly"
                baseDirectory = Plugin.ACTAPPL.ActFramework.SupplementalFileManager.Workgroup.GetTypePath(SupplementalFiles.SupplementalType.CompanyLayout, True)
        End Select

        'Applying directory filter
        Me.OpenFileDialog1.CheckFileExists = True
        Dim di As New DirectoryInfo(baseDirectory)
        If di.Exists Then
            Me.OpenFileDialog1.InitialDirectory = di.FullName
        End If

        If Me.OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.txtLayout.Text = Me.OpenFileDialog1.FileName
        End If

        ' The "other layout" option is selected even when the dialog is cancelled, so btnOK_Click
        ' then checks txtLayout for a file name.
        Me.rbOther.Checked = True

    End Sub

  
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Dim lyType As LayoutType
        Dim layoutFile, fileExt As String
        Dim ly As LayoutFileInfo

        ' With the current layout selected, both the file and its type come from the layout shown
        ' in the active view.
        If rbCurrent.Checked Then
            Select Case Exponenciel.ACTExpo.ACTFunctions.GetCurrentViewType(Plugin.ACTAPPL)
                Case Exponenciel.ACTExpo.ACTFunctions.ViewType.ContactView
                    ly = Plugin.ACTAPPL.UILayoutDesignerManager.GetCurrentLayout(LayoutType.Contact)
                    layoutFile = ly.fileName
                    lyType = LayoutType.Contact
                Case Exponenciel.ACTExpo.ACTFunctions.ViewType.CompanyView
                    ly = Plugin.ACTAPPL.UILayoutDesignerManager.GetCurrentLayout(LayoutType.Company)
                    layoutFile = ly.fileName
                    lyType = LayoutType.Company
            End Select
        Else
            If txtLayout.Text = String.Empty Then
                MessageBox.Show("You need to select a layout.", Plugin.ThisAddon.Name)
                btnBrowse.Focus()
                Exit Sub
            Else
                layoutFile = txtLayout.Text
                ' The type comes from the last three characters, compared case-insensitively:
                ' "Sales.CLY" gives Contact and "Acme.aly" gives Company.
                fileExt = Microsoft.VisualBasic.Right(txtLayout.Text, 3)
                If fileExt.ToLower = "cly" Then
                    lyType = LayoutType.Contact
                ElseIf fileExt.ToLower = "aly" Then
                    lyType = LayoutType.Company
                End If
            End If

        End If


        Dim qbLy As New QBLayoutManager
        Dim result As Integer

        ' Returns 1 on success, or one of the 999x codes that each produce only a message below.
        result = qbLy.InsertTab(layoutFile, lyType)

        Dim nfo As New IO.FileInfo(layoutFile)

        Select Case result
            Case 1 'success
                Me.Hide()
                ' Available layouts are refreshed before the combo is rebuilt, so that the newly
                ' written _QB file is listed.
                Plugin.ACTAPPL.UILayoutDesignerManager.RefreshAvailableLayouts()
                Select Case lyType
                    Case LayoutType.Contact
                        ' For example "Main.cly" becomes "Main_QB.cly". The extension follows the
                        ' type of the layout that was copied (lyType).
                        newLayoutName = IO.Path.GetFileNameWithoutExtension(nfo.Name) & "_QB.cly"
                    Case LayoutType.Company
                        newLayoutName = IO.Path.GetFileNameWithoutExtension(nfo.Name) & "_QB.aly"
                End Select
                ' If no such combo is found, neither the load handler nor the timer is set up, and
                ' the new layout is not selected automatically.
                cboLayout = TryCast(SearchLayout.ControlByType("DevComponents.Editors.ComboBoxEx", Plugin.ACTAPPL), DevComponents.Editors.ComboBoxEx)
                If Not cboLayout Is Nothing Then
                    ' The handler is attached before the combo is changed, so that the load of the
                    ' new layout is seen.
                    AddHandler Plugin.ACTAPPL.ApplicationState.LayoutLoaded, AddressOf ACTAPP_LayoutLoaded
                    cboLayout.Items.Clear()

                    Select Case Exponenciel.ACTExpo.ACTFunctions.GetCurrentViewType(Plugin.ACTAPPL)
                        Case Exponenciel.ACTExpo.ACTFunctions.ViewType.ContactView
                            Dim c As LayoutFileInfo
                            For Each c In Plugin.ACTAPPL.UILayoutDesignerManager.GetAvailableLayouts(LayoutType.Contact)
                                cboLayout.Items.Add(c.layoutName)
                            Next
                        Case Exponenciel.ACTExpo.ACTFunctions.ViewType.CompanyView
                            Dim c As LayoutFileInfo
                            For Each c In Plugin.ACTAPPL.UILayoutDesignerManager.GetAvailableLayouts(LayoutType.Company)
                                cboLayout.Items.Add(c.layoutName)
                            Next
                    End Select

                    cboLayout.Refresh()
                    ' Ticks every second until ACTAPP_LayoutLoaded disables the timer once the new
                    ' layout has loaded.
                    tmr.Enabled = True
                    tmr.Interval = 1000
                    AddHandler tmr.Tick, AddressOf Me.tmr_tick
                End If

            Case 9991
                MessageBox.Show("No layout name supplied!", Plugin.ThisAddon.Name)

            Case 9992
                MessageBox.Show("Supplied layout file does not exist!", Plugin.ThisAddon.Name)

            Case 9993
                MessageBox.Show("Can't read the file - Check access!", Plugin.ThisAddon.Name)

            Case 9994
                MessageBox.Show("Can't find tab to insert!", Plugin.ThisAddon.Name)

            Case 9995 'noTabControl
                MessageBox.Show("Can't find the tabcontrol in the supplied layout!", Plugin.ThisAddon.Name)

            Case 9996
                MessageBox.Show("Can't find any tabpage in the supplied layout!", Plugin.ThisAddon.Name)

            Case 9997 'save
                MessageBox.Show("Can't save the modified layout - Check that you have access rights to the Layout folder!", Plugin.ThisAddon.Name)

            Case 9999
                MessageBox.Show("Unknown Error!", Plugin.ThisAddon.Name)

        End Select

        ' Set for every result, including each error code.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    ''' <summary>
    ''' Selecting index 0 and then the match forces a selection change on every tick, even when the
    ''' new layout is already selected. This repeats until the timer is stopped.
    ''' </summary>
    Private Sub tmr_tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To cboLayout.Items.Count - 1
            If cboLayout.Items(i) = newLayoutName Then
                cboLayout.SelectedIndex = 0
                cboLayout.SelectedIndex = i
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads of other layouts are ignored. For the new layout, it stops the timer, makes the "QB
    ''' Data" tab page of the current view the selected tab of its TabControl, detaches itself so
    ''' that later loads are ignored, and reports success.
    ''' </summary>
    Private Sub ACTAPP_LayoutLoaded(ByVal ly As Act.UI.LayoutDesigner.LayoutFileInfo)
        If ly.layoutName = newLayoutName Then
            tmr.Enabled = False
            Dim tp As TabPage = TryCast(SearchLayout.ControlByNameAndType("QB Data", "System.Windows.Forms.TabPage", Plugin.ACTAPPL.CurrentView), TabPage)
            If Not tp Is Nothing Then
                Dim tc As TabControl = TryCast(tp.Parent, TabControl)
                If Not tc Is Nothing Then
                    tc.SelectedTab = tp
                End If
            End If
            RemoveHandler Plugin.ACTAPPL.ApplicationState.LayoutLoaded, AddressOf Me.ACTAPP_LayoutLoaded
            MessageBox.Show("Operation completed successfully! The modified layout has now been loaded." & vbCrLf & _
            "See the final instructions under the QB Sales tab.", Plugin.ThisAddon.Name, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Closes with a Cancel result, and nothing is inserted.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class
