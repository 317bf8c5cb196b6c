Imports Act.UI
Imports Exponenciel.ACTExpo

''' <summary>
''' Plugin entry point that the host loads. It attaches the session handlers at logon and detaches
''' them before logoff. The AfterLogon subscription made in OnLoad is never removed, so each new
''' logon rebuilds the command and the log.
''' </summary>
Friend Class Plugin : Implements Act.UI.IPlugin

  Public Shared ThisAddon As New Exponenciel.ACTExpo.ExponencielAddon("JallaNia Tab Install", 0, Exponenciel.ACTExpo.ExponencielAddon.ActVersion.ACT2011, "", "")

  Public Shared WithEvents ACTAPPL As Act.UI.ActApplication
  Public Shared AddonCommandInterface As Exponenciel.ACTExpo.Command
  Public Shared Log As Exponenciel.ACTExpo.Files.TraceLog

  Public Shared DataPath As String = ""
  Public Shared AppSettingsLocation As Exponenciel.ACTExpo.ApplicationSettings.Location

  Public Sub OnLoad(ByVal actApp As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad
    Try
      ' Stored in a Shared field so that QBLayoutManager can read the host through Plugin.ACTAPPL
      ' when it asks for the running version.
      ACTAPPL = actApp

      ' Only AfterLogon is attached here. The view, logoff and closing handlers are added per
      ' session in ACTAPP_AfterLogon because they use the Log and the command created there.
      AddHandler actApp.AfterLogon, AddressOf ACTAPP_AfterLogon

      Dim handler As New Exponenciel.ACTExpo.ErrorHandler(ThisAddon)
      ' Exceptions on any thread that nothing else catches are routed to the add-on's error
      ' handler.
      AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf handler.UnhandledException
      ' Exceptions raised on the Windows Forms UI thread go through the same handler object.
      AddHandler Application.ThreadException, AddressOf handler.GlobalExceptionControl

      ThisAddon.Registration = New Exponenciel.ACTExpo.Registration.AddonRegistration(ACTAPPL, ThisAddon, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}, False)

    Catch ex As Exception
      ' A failure anywhere in OnLoad is shown to the user in a modal dialog instead of propagating
      ' into the host.
      Dim errorForm As New Exponenciel.ACTExpo.Forms.FormError(ThisAddon, ex.ToString)
      errorForm.ShowDialog()
    End Try

  End Sub

  ''' <summary>
  ''' Runs at each logon. It opens the trace log before registration is initialised, then builds the
  ''' command whose callback is ShowInterface, and only after that subscribes the handlers that use
  ''' the command.
  ''' </summary>
  Private Sub ACTAPP_AfterLogon(ByVal Sender As Object, ByVal e As System.EventArgs)

    Log = New Exponenciel.ACTExpo.Files.TraceLog(ThisAddon)
    ThisAddon.Registration.InitializationAfterLogon()

    AddonCommandInterface = New Exponenciel.ACTExpo.Command(ACTAPPL, ThisAddon, Nothing, AddressOf ShowInterface)
    ' The flags below leave the menu item visible only in the company and contact detail views.
    ' Every toolbar button and every other view is switched off.
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.CompanyView) = True
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.ContactView) = True
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.LeadView) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.OpportunityView) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.CompanyView) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.ContactView) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.LeadView) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.OpportunityView) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.CompanyList) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.ContactList) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.LeadList) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.OpportunityList) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.CompanyList) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.ContactList) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.LeadList) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.OpportunityList) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.Schedule) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.Group) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.Attachment) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.All) = False
    AddonCommandInterface.ShouldShowMenuItem(Exponenciel.ACTExpo.ACTFunctions.ViewType.CustomActionWindow) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.Schedule) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.Group) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.Attachment) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.All) = False
    AddonCommandInterface.ShouldShowToolbarButton(Exponenciel.ACTExpo.ACTFunctions.ViewType.CustomActionWindow) = False


    ' These three handlers are removed again in ACTAPP_BeforeLogoff, so a second logon does not
    ' stack duplicate subscriptions.
    AddHandler ACTAPPL.ViewLoaded, AddressOf ACTAPP_ViewLoaded
    AddHandler ACTAPPL.BeforeLogoff, AddressOf ACTAPP_BeforeLogoff
    AddHandler ACTAPPL.UIClosing, AddressOf ACTAPP_UIClosing

  End Sub
  ' --------------------------------------------------------------------------------
  Private Sub ACTAPP_ViewLoaded(ByVal Sender As Object, ByVal e As Act.UI.ViewEventArgs)
    ' Fired for every view switch. The visibility flags set at logon decide whether anything is
    ' actually added for the view type found here.
    AddonCommandInterface.AddToolbarButtonAndMenuItem(ACTFunctions.GetCurrentViewType(ACTAPPL))
  End Sub
  ' --------------------------------------------------------------------------------
  Private Sub ACTAPP_UIClosing(ByVal sender As Object, ByVal e As System.EventArgs)

    ' the next line should be never commented unless we do not want to remove the ACT! menu button and the toolbar button
    AddonCommandInterface.RemoveToolbarButtonsAndMenuItemFromAllViews()


  End Sub
  ' --------------------------------------------------------------------------------
  Private Sub ACTAPP_BeforeLogoff(ByVal sender As Object, ByVal e As System.EventArgs)
    ' The handlers are detached before the Log is closed, so no later ViewLoaded or UIClosing call
    ' can reach a command or log from the ended session.
    RemoveHandler ACTAPPL.BeforeLogoff, AddressOf ACTAPP_BeforeLogoff
    RemoveHandler ACTAPPL.ViewLoaded, AddressOf ACTAPP_ViewLoaded
    RemoveHandler ACTAPPL.UIClosing, AddressOf ACTAPP_UIClosing

    ' Log is closed and cleared here and rebuilt by the next AfterLogon.
    Log.Close()
    Log = Nothing
    ThisAddon.Registration.ResetUser()
  End Sub
  ' --------------------------------------------------------------------------------
  Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad
  End Sub
  ''' <summary>
  ''' Callback given to the Command at logon. The text argument is not used.
  ''' </summary>
  Private Sub ShowInterface(ByVal text As String)

    ' check if the user doesn't have the administrator level
    If Not Exponenciel.ACTExpo.UserRoles.isAdministrator(ACTAPPL) Then
      ' Non-administrators get an error box and the form is never created.
      MessageBox.Show("You must be an ACT! administrator to run this function!", ThisAddon.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Sub
    End If

    Dim frmACTInterface As New frmInterface
    ' Modal, so the host UI is blocked until the user closes the form.
    frmACTInterface.ShowDialog()

  End Sub

End Class
''' <summary>
''' Adds a "QB Data" tab page, taken from an XML layout embedded in this assembly, to a copy of a
''' host layout file. Results are reported as the integer codes listed in InsertTab rather than as
''' exceptions.
''' </summary>
Friend Class QBLayoutManager

  ''' <summary>
  ''' Public entry point. It validates the path and passes existing files to InsertNewTab, whose
  ''' code becomes the result.
  ''' </summary>
  Function InsertTab(ByVal LayoutName As String, lt As Act.UI.LayoutDesigner.LayoutType) As Integer
    ' this function checks if the layout file exists and if yes, it calls another function
    ' to import the QB Data tab into the layout 
    ' 1 = OK
    ' 9991 = layout path null or empty
    ' 9992 = layout file doesn't exist
    ' 9993 = couldn't load layout XML document
    ' 9994 = couldn't import QB Data node
    ' 9995 = couldn't find insert position to import QB Data node at
    ' 9996 = couldn't find a tab page to insert QB Data node after
    ' 9997 = couldn't save layout or choose no to override
    ' 9999 = unexpected

    Dim myLayout As System.IO.FileInfo = Nothing
    ' For an Integer this sets 0. Every branch below overwrites it.
    InsertTab = Nothing

    'check if LayoutName is not null, then open the layout file
    If LayoutName <> String.Empty Then

      ' The FileInfo constructor throws on a malformed path. That case is reported as 9992, and
      ' myLayout stays Nothing so the existence check is skipped.
      Try
        myLayout = New System.IO.FileInfo(LayoutName)
      Catch ex As Exception
        InsertTab = 9992
      End Try

      'after opening the file, check if it exists
      If myLayout IsNot Nothing Then
        If myLayout.Exists Then
          InsertTab = InsertNewTab(myLayout, lt)
        Else
          InsertTab = 9992
        End If
      End If

    Else
      ' A Nothing path also lands here, because VB's = and <> treat Nothing as equal to
      ' String.Empty.
      InsertTab = 9991
    End If

  End Function

  ''' <summary>
  ''' Works on an in-memory XmlDocument and writes the result to a new "_QB" file beside the source,
  ''' so the original layout is never modified.
  ''' </summary>
  Private Function InsertNewTab(ByVal fLayoutToBeModified As System.IO.FileInfo, lt As Act.UI.LayoutDesigner.LayoutType) As Integer

    ' 1 = OK
    ' 9991 = layout path null or empty
    ' 9992 = layout file doesn't exist
    ' 9993 = couldn't load layout XML document
    ' 9994 = couldn't import QB Data node
    ' 9995 = couldn't find insert position to import QB Data node at
    ' 9996 = couldn't find a tab page to insert QB Data node after
    ' 9997 = couldn't save layout or choose no to override
    ' 9999 = unexpected

    Try
      Dim MyLayoutDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
      ' With no resolver, Load does not fetch external DTDs or entities referenced by the layout.
      MyLayoutDoc.XmlResolver = Nothing
      Dim myParentOfImportedNode As System.Xml.XmlNode = Nothing

      Try
        MyLayoutDoc.Load(fLayoutToBeModified.FullName)
      Catch ex As Exception
        Return 9993
      End Try

      ' Scans the third-level Object elements for the one named "Tabs". Each of them must carry a
      ' name attribute, otherwise reading .Value throws and the outer handler returns 9999.
      Dim tabs As System.Xml.XmlNodeList = MyLayoutDoc.SelectNodes("/Layout/Object/Object/Object")

      For Each myTab As System.Xml.XmlNode In tabs
        Dim attrName As String = myTab.Attributes.GetNamedItem("name").Value

        If attrName = "Tabs" Then
          myParentOfImportedNode = myTab
          Exit For
        End If

      Next

      If myParentOfImportedNode Is Nothing Then
        Return 9995
      End If

      Dim TabIndex As Integer
      Dim myNodeAfterWhichToInsert As System.Xml.XmlNode = Nothing

      ' Keeps the last child whose type attribute starts with the TabPage type name (IndexOf = 0),
      ' so the new tab lands after the final existing page.
      For Each item As System.Xml.XmlNode In myParentOfImportedNode.ChildNodes
        If item.Attributes.GetNamedItem("type") IsNot Nothing Then
          If item.Attributes.GetNamedItem("type").Value.IndexOf("System.Windows.Forms.TabPage") = 0 Then
            myNodeAfterWhichToInsert = item
          End If
        End If

      Next

      If myNodeAfterWhichToInsert Is Nothing Then
        Return 9996
      End If

      ' The String (or Nothing) returned is converted to Integer. Nothing becomes 0, and
      ' non-numeric text throws, which is caught below as 9999.
      TabIndex = Me.GetPropertyValue("TabIndex", myNodeAfterWhichToInsert)
      Dim myQBTabNode As System.Xml.XmlNode = Me.GetQBTabNode(lt)

      If myQBTabNode Is Nothing Then
        Return 9994
      End If

      ' A deep import is required because the tab node belongs to the resource document.
      ' InsertAfter would reject a node owned by another document.
      Dim myNodeToInsert As System.Xml.XmlNode = MyLayoutDoc.ImportNode(myQBTabNode, True)

      If myNodeToInsert Is Nothing Then
        Return 9994
      End If

      ' Example: if the last page has TabIndex "3", the new tab gets "4". If the imported node has
      ' no TabIndex property, SetPropertyValue returns False and this is silently ignored.
      Me.SetPropertyValue("TabIndex", myNodeToInsert, TabIndex + 1)
      myParentOfImportedNode.InsertAfter(myNodeToInsert, myNodeAfterWhichToInsert)

      Try
        ' "C:\L\Contact.cly" becomes "C:\L\Contact" & "_QB" & ".cly", giving
        ' "C:\L\Contact_QB.cly".
        Dim myOutputFileName As String = System.IO.Path.ChangeExtension(fLayoutToBeModified.FullName, Nothing) & "_QB" & fLayoutToBeModified.Extension
        Dim myOutputFile As New System.IO.FileInfo(myOutputFileName)

        If myOutputFile.Exists Then

          ' No is the default button, so pressing Enter keeps the existing file and returns 9997.
          If MessageBox.Show("A layout with the same name already exists. Do you want to overwrite it?", Plugin.ThisAddon.Name, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
            Return 9997
          End If

        End If

        MyLayoutDoc.Save(myOutputFileName)
        Return 1

      Catch ex As Exception
        Return 9997
      End Try

    Catch ex As Exception
      ' Any other failure is shown as its inner exception and then its message before returning
      ' the catch-all code.
      MsgBox(ex.InnerException)
      MsgBox(ex.Message)
      Return 9999
    End Try

  End Function

  ''' <summary>
  ''' Returns True only when a matching Property child was found and its text replaced. The value
  ''' arrives as a String, so numbers are stored in their text form.
  ''' </summary>
  Private Function SetPropertyValue(ByVal propertyName As String, ByVal node As System.Xml.XmlNode, ByVal value As String) As Boolean

    Dim resultBool As Boolean = False
    Dim myPropertyNode As System.Xml.XmlNode

    myPropertyNode = Me.GetPropertyNode(propertyName, node)

    If myPropertyNode IsNot Nothing Then
      myPropertyNode.InnerText = value
      resultBool = True
    Else
      resultBool = False
    End If

    Return resultBool

  End Function

  ''' <summary>
  ''' Returns the Property child's inner text, or Nothing when no child with that name exists.
  ''' </summary>
  Private Function GetPropertyValue(ByVal propertyName As String, ByVal node As System.Xml.XmlNode) As Object

    Dim resultValue As String = Nothing
    Dim myPropertyNode As System.Xml.XmlNode

    myPropertyNode = Me.GetPropertyNode(propertyName, node)

    If myPropertyNode IsNot Nothing Then
      resultValue = myPropertyNode.InnerText
    End If

    Return resultValue

  End Function

  ''' <summary>
  ''' Walks the direct children of topNode and matches Property elements by their name attribute. No
  ''' loop exit is taken, so with duplicates the last match is returned.
  ''' </summary>
  Private Function GetPropertyNode(ByVal propertyName As String, ByVal topNode As System.Xml.XmlNode) As System.Xml.XmlNode

    Dim resultProp As System.Xml.XmlNode = Nothing

    For Each item As System.Xml.XmlNode In topNode

      If item.Name = "Property" Then

        If item.Attributes.GetNamedItem("name") IsNot Nothing Then

          If item.Attributes.GetNamedItem("name").Value = propertyName Then
            resultProp = item
          End If

        End If

      End If

    Next

    Return resultProp

  End Function

  ''' <summary>
  ''' Loads the embedded layout resource that matches the layout type and the running host version,
  ''' then returns its "QB Data" tab node. The node still belongs to a private document, so callers
  ''' must import it.
  ''' </summary>
  Private Function GetQBTabNode(ByVal lt As Act.UI.LayoutDesigner.LayoutType) As System.Xml.XmlNode


    Dim resultTabNode As System.Xml.XmlNode = Nothing
    Dim myLayoutDoc As New System.Xml.XmlDocument()

    'load stream with layout xml file
    Dim myLayoutStream As System.IO.Stream = Nothing

    Try
      ' Only Company and Contact are handled. Any other LayoutType leaves the stream Nothing, and
      ' the caller then reports 9994.
      Select Case lt
        Case Act.UI.LayoutDesigner.LayoutType.Company

          ' The resource name is the assembly's simple name (the text before the first comma of
          ' FullName) plus version and extension, e.g. "<name>.2012.aly". Any version other than
          ' 2010, 2011 or 2012 falls through to the 2013 resource.
          If Exponenciel.ACTExpo.ACTFunctions.GetCurrentVersionOfACT(Plugin.ACTAPPL) = Exponenciel.ACTExpo.ExponencielAddon.ActVersion.ACT2012 Then
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2012.aly")
          ElseIf Exponenciel.ACTExpo.ACTFunctions.GetCurrentVersionOfACT(Plugin.ACTAPPL) = Exponenciel.ACTExpo.ExponencielAddon.ActVersion.ACT2011 Then
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2011.aly")
          ElseIf Exponenciel.ACTExpo.ACTFunctions.GetCurrentVersionOfACT(Plugin.ACTAPPL) = Exponenciel.ACTExpo.ExponencielAddon.ActVersion.ACT2010 Then
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2010.aly")
          Else
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2013.aly")
          End If

        Case Act.UI.LayoutDesigner.LayoutType.Contact

          If Exponenciel.ACTExpo.ACTFunctions.GetCurrentVersionOfACT(Plugin.ACTAPPL) = Exponenciel.ACTExpo.ExponencielAddon.ActVersion.ACT2012 Then
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2012.cly")
          ElseIf Exponenciel.ACTExpo.ACTFunctions.GetCurrentVersionOfACT(Plugin.ACTAPPL) = Exponenciel.ACTExpo.ExponencielAddon.ActVersion.ACT2011 Then
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2011.cly")
          ElseIf Exponenciel.ACTExpo.ACTFunctions.GetCurrentVersionOfACT(Plugin.ACTAPPL) = Exponenciel.ACTExpo.ExponencielAddon.ActVersion.ACT2010 Then
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2010.cly")
          Else
            myLayoutStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(0) & ".2013.cly")
          End If

      End Select
    Catch ex As Exception
      ' A failure here is only shown to the user. The stream stays Nothing, so Nothing is
      ' returned.
      MsgBox(ex.Message)
    End Try


    ' GetManifestResourceStream yields Nothing for a missing resource name, which also leads to a
    ' Nothing result.
    If myLayoutStream IsNot Nothing Then

      myLayoutDoc.Load(myLayoutStream)
      myLayoutStream.Close()

      'find the QB Data node in the XML
      Dim tabs As System.Xml.XmlNodeList = myLayoutDoc.SelectNodes("/Layout/Object/Object/Object")

      For Each myTab As System.Xml.XmlNode In tabs
        Dim attrName As String = myTab.Attributes.GetNamedItem("name").Value

        If attrName = "Tabs" Then

          For Each child As System.Xml.XmlNode In myTab.ChildNodes

            If child.Attributes.GetNamedItem("name") IsNot Nothing Then

              If child.Attributes.GetNamedItem("name").Value = "QB Data" Then
                resultTabNode = child
                ' This leaves only the inner loop. The outer scan continues, so a later "Tabs"
                ' element holding a "QB Data" child would replace this result.
                Exit For
              End If

            End If


          Next

        End If

      Next

    End If


    ' Nothing when no "QB Data" child was found.
    Return resultTabNode

  End Function

End Class
