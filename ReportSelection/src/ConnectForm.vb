' A dialog that lets the user pick a SharePoint web application, site or list from a tree that
' loads one level at a time, and returns the chosen node's URL in SelectedTarget.
' SetTitleAndScopeLevel turns the option value and level into a scope level, which decides how
' deep nodes may expand; AfterSelect uses the same pair to decide which node kinds may enable OK.
' Loading runs through processStatusUpdater: the refresh timer, the Name/Title options and node
' expansion call StartProcess, and the ProcessStart handler picks a loader from the expanded
' node's tag. Every node tag has the form URL|scope|kind, where the scope picks the loader on
' expansion and the kind is checked on selection. The loaders queue tree changes through Invoke or
' BeginInvoke and poll the updater for cancellation between items.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic


Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application
Imports Pelvera.DirectoryServices
Imports System.Threading

Partial Public Class ConnectForm
Inherits System.Windows.Forms.Form

''' <summary>
''' The tree data supplies the option value, level and label that SetTitleAndScopeLevel, AfterSelect
''' and LoadTopLevelSites read; isSourceTree is kept in mbLoadingSourceTree.
''' </summary>
Public Sub New(ByVal m_targetinfo As TreeNodeData, Optional ByVal isSourceTree As Boolean = False)
MyBase.New()

_options = m_targetinfo

'This call is required by the Windows Form Designer.
InitializeComponent()

mbLoadingSourceTree = isSourceTree

End Sub

'Checks whether the representing selected objects for load sub nodes are source tree or target tree.
Dim mbLoadingSourceTree As Boolean
''' <summary>
''' Scratch array for splitting a node tag on '|'. OkButton_Click and the ProcessStart handler fill
''' it and reset it to Nothing after reading the parts they need.
''' </summary>
Dim tagParts() As String
''' <summary>
''' Set by OkButton_Click to the URL part of the selected node's tag, so it holds the dialog's
''' result when it closes with OK.
''' </summary>
Public SelectedTarget As String

''' <summary>
''' Stays 0 until SetTitleAndScopeLevel matches the option value. At 1 the tree stops at web
''' applications, at 2 web applications and sites can expand, and at 3 each site's lists are also
''' listed under it.
''' </summary>
Private _scopeLevel As Integer

''' <summary>
''' Set when the updater raises ProcessCancel, and cleared at the start of the web application, site
''' and subsite loaders.
''' </summary>
Dim mbCancellingProcess As Boolean = False
''' <summary>
''' Count of items the running loader has handled so far. Each loader resets it at its start and
''' uses it as the numerator of the progress percentage.
''' </summary>
Private TotalItems As Double = 0
''' <summary>
''' Holds the option value (web application, site or list) and the level that SetTitleAndScopeLevel
''' and AfterSelect both compare against, plus the label that decides whether site collection nodes
''' get dummy children.
''' </summary>
Public _options As New TreeNodeData
''' <summary>
''' Runs loads as named processes: StartProcess raises ProcessStart, handled below, and the loaders
''' report progress and check for cancellation through this object.
''' </summary>
Private WithEvents processStatusUpdater As New Pelvera.Office.Application.UI.ProcessStatusUpdater(True)
''' <summary>
''' Raised around whole-tree rebuilds so that AfterExpand does not start a load for nodes expanded
''' during the rebuild, and AfterSelect keeps OK disabled.
''' </summary>
Dim bIsCancelWhileRefeshing As Boolean = False

''' <summary>
''' Parameterless delegate used to marshal calls such as Nodes.Clear and Expand to the tree through
''' Invoke or BeginInvoke.
''' </summary>
Public Delegate Sub NodeAction()
''' <summary>
''' Matches AddNodeToTree, so a node insertion can be queued on the tree's thread together with its
''' three arguments.
''' </summary>
Public Delegate Sub AddNodeHandler(ByVal selectedNode As System.Windows.Forms.TreeNode, ByVal newNode As System.Windows.Forms.TreeNode, ByVal topNode As String)


Public Property Options() As TreeNodeData
    Get
        Return _options
    End Get
    Set(ByVal Value As TreeNodeData)
        _options = Value
    End Set
End Property

''' <summary>
''' Written by SetTitleAndScopeLevel and read by the loaders when they decide whether a node gets a
''' 'Searching...' child.
''' </summary>
Public ReadOnly Property ScopeLevel() As Integer
    Get
        Return _scopeLevel
    End Get
End Property

''' <summary>
''' Replaces the children of objSourceNode with one node per web application of the content service,
''' followed by a node for Central Administration. When the scope level is above 1, each node gets a
''' 'Searching...' child so that it shows an expander and its expansion later loads its site
''' collections. Tags end in Site|VirtualServer, which sends expansion to LoadTopLevelSites and lets
''' AfterSelect accept the node for a web application selection.
''' </summary>
Public Sub LoadWebApplications(ByVal objSourceNode As Windows.Forms.TreeNode)

Dim stepCount As Integer

Try

    ' Tree and cursor changes are queued with BeginInvoke so they run on the thread that owns the
    ' tree. The clear is queued first, so it removes the dummy child before the real nodes queued
    ' behind it are added.
    TargetTree.BeginInvoke(New VoidHandler(Sub()
                                               Me.Cursor = Cursors.WaitCursor
                                               objSourceNode.Nodes.Clear()
                                           End Sub))

    'Display status as starting
    processStatusUpdater.CanCancel = True
    mbCancellingProcess = False
    processStatusUpdater.OnProcessStatusUpdate("Connecting to SharePoint...", 0)

    Dim InsertCallback As AddNodeHandler = AddressOf AddNodeToTree
    TotalItems = 0

    ' Obtaining all web applications
    Dim spWebCol As SPWebService = SPWebService.ContentService
    ' obtaining all web applications within content web service
    If Not spWebCol Is Nothing Then
        'get the web app collection
        Dim webAppCol As SPWebApplicationCollection = spWebCol.WebApplications
        If Not webAppCol Is Nothing Then

            ' The count includes central administration so the percentage reaches 100 only after
            ' it. For example, 3 web applications give stepCount 4, and the first one reports CInt(1 /
            ' 4 * 100) = 25.
            stepCount = webAppCol.Count + 1
            ' adding 1 for the central administration web app

            ' repeat for each web application
            For Each spWebApp As SPWebApplication In webAppCol
                ' Each web application is handled in its own Try, so a failure on one is logged
                ' and the rest still load.
                Try
                    ' Cancellation is checked before each item. Exit Sub still runs the outer
                    ' Finally, which restores the cursor and expands the first root node.
                    If processStatusUpdater.IsCancelRequested Then
                        processStatusUpdater.CancelProcess()
                        Exit Sub
                    End If

                    TotalItems = TotalItems + 1

                    If Not spWebApp Is Nothing Then

                        'this line to bind webapp nodes into Treeview
                        Dim objTargetNode As New Windows.Forms.TreeNode(spWebApp.Name)

                        If _scopeLevel > 1 Then
                            ' adding a dummy node
                            objTargetNode.Nodes.Add("", "Searching...", 27, 27).ForeColor = Color.Blue
                        End If
                        objTargetNode.ImageIndex = 5
                        objTargetNode.SelectedImageIndex = 5
                        ' The default zone URL goes into the first tag part. It becomes
                        ' SelectedTarget on OK and is the URL passed to LoadTopLevelSites when the
                        ' node is expanded.
                        objTargetNode.Tag = spWebApp.GetResponseUri(SPUrlZone.Default).ToString() + "|" + "Site" + "|" + "VirtualServer"

                        TargetTree.BeginInvoke(InsertCallback, objSourceNode, objTargetNode, "")
                        ' Progress uses the count taken before the loop. For example, the second
                        ' of 3 web applications gives CInt(2 / 4 * 100) = 50.
                        processStatusUpdater.OnProcessStatusUpdate(spWebApp.Name.ToString, CInt(TotalItems / stepCount * 100))

                    End If

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect ", "LoadWebApplications", "enumeration", ex.Message)
                End Try

            Next
        End If

        Dim webapp As SPWebApplication

        Try

            webapp = Nothing

            ' stepCount stays 0 when the web application collection is Nothing, so progress is
            ' reported without a percentage rather than dividing by zero.
            If stepCount > 0 Then
                TotalItems = TotalItems + 1
                processStatusUpdater.OnProcessStatusUpdate("Central Administration", CInt(TotalItems / stepCount * 100))
            Else
                processStatusUpdater.OnProcessStatusUpdate("Central Administration")
            End If
            ' A cancel requested after the last web application is caught here, before Central
            ' Administration is opened.
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Exit Sub
            End If
            ' open the central administration web app
            webapp = SPAdministrationWebApplication.Local

            If Not webapp Is Nothing Then
                ' The Central Administration node is labelled with its URL passed through
                ' UriTextFormatter rather than with a name. Its tag holds the raw URL, built the
                ' same way as for the other web application nodes.
                Dim itemNode As New Windows.Forms.TreeNode(UriTextFormatter.ValidationRules.ModifyTreeNodeText(webapp.GetResponseUri(SPUrlZone.Default).ToString()))


                If _scopeLevel > 1 Then
                    ' adding a dummy node
                    itemNode.Nodes.Add("", "Searching...", 27, 27).ForeColor = Color.Blue

                End If
                'Set Icons for nodes
                itemNode.ImageIndex = 5
                itemNode.SelectedImageIndex = 5
                itemNode.Tag = webapp.GetResponseUri(SPUrlZone.Default).ToString() + "|" + "Site" + "|" + "VirtualServer"
                TargetTree.BeginInvoke(InsertCallback, objSourceNode, itemNode, "")
            End If
        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect ", "LoadWebApplications", "central administration", ex.Message)

        Finally
            webapp = Nothing
            webAppCol = Nothing
        End Try

    End If
    Return

Catch ex As Exception
    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect ", "LoadWebApplications", ex.Message)
Finally
    ' Queued after every insertion, so the refresh and the expansion of the first root node see
    ' the added children.
    TargetTree.BeginInvoke(New VoidHandler(Sub()
                                               TargetTree.Refresh()
                                               If TargetTree.Nodes.Count > 0 Then
                                                   TargetTree.Nodes(0).Expand()
                                               End If
                                               Me.Cursor = Cursors.Default
                                           End Sub))
End Try

End Sub

''' <summary>
''' Loads the site collections of the web application at strURL under objSourceNode. A node is
''' labelled with its last URL segment when NameOption is checked, and otherwise with its root web's
''' title. The site collection whose URL equals strURL without its last character is shown bold.
''' Tags use SubSite|Site, so expanding one of these nodes goes to LoadSubsites.
''' </summary>
Public Sub LoadTopLevelSites(ByVal strURL As String, ByVal objSourceNode As Windows.Forms.TreeNode)


Try

    TargetTree.BeginInvoke(New VoidHandler(Sub()
                                               Me.Cursor = Cursors.WaitCursor
                                           End Sub))
    'Display status as starting
    processStatusUpdater.CanCancel = True
    mbCancellingProcess = False
    processStatusUpdater.OnProcessStatusUpdate("Connecting to SharePoint...", 0)
    Dim InsertCallback As AddNodeHandler = AddressOf AddNodeToTree
    Dim webapp As SPWebApplication = Nothing
    Dim sitecol As SPSiteCollection = Nothing
    Dim strWebTitle As String = ""
    TotalItems = 0
    ' open the web app containing the top level sites
    webapp = SPWebApplication.Lookup(New System.Uri(strURL))
    If Not webapp Is Nothing Then

        sitecol = webapp.Sites

        If Not sitecol Is Nothing Then
            ' BeginUpdate suspends repainting while site nodes are queued. Both the cancel path
            ' and the normal end of the loop queue a matching EndUpdate.
            TargetTree.BeginInvoke(New VoidHandler(Sub()
                                                       objSourceNode.Nodes.Clear()
                                                       TargetTree.BeginUpdate()
                                                   End Sub))

            ' repeat for each site collection.

            Dim site As SPSite

            For Each site In sitecol


                Try
                    If processStatusUpdater.IsCancelRequested Then
                        processStatusUpdater.CancelProcess()
                        TargetTree.BeginInvoke(New VoidHandler(Sub()
                                                                   TargetTree.EndUpdate()
                                                               End Sub))
                        Exit Sub
                    End If


                    If Not site Is Nothing Then
                        ' The root web is opened only for its title and is disposed by the Using;
                        ' the SPSite itself is disposed in the Finally below.
                        Using web As SPWeb = site.OpenWeb

                            ' add the site collection top level node
                            strWebTitle = web.Title

                            TotalItems = TotalItems + 1

                            Dim itemnode As Windows.Forms.TreeNode
                            If NameOption.Checked Then
                                ' LastIndexOf is zero-based and Mid is one-based, so adding 2
                                ' starts just after the last slash. A URL ending in /sites/hr
                                ' gives hr.
                                itemnode = New Windows.Forms.TreeNode(Mid(site.Url, (site.Url.LastIndexOf("/") + 2)))
                                ' Mid(strURL, 1, Length - 1) drops the last character, so a web
                                ' application URL ending with a slash matches the URL of the site
                                ' collection at its root, and that node is made bold.
                                If Trim(Mid(strURL, 1, strURL.Length - 1)) = Trim(site.Url) Then
                                    itemnode.NodeFont = New Font(TargetTree.Font, FontStyle.Bold)
                                End If
                            Else
                                itemnode = New Windows.Forms.TreeNode(strWebTitle)
                                If Trim(Mid(strURL, 1, strURL.Length - 1)) = Trim(site.Url) Then
                                    itemnode.NodeFont = New Font(TargetTree.Font, FontStyle.Bold)
                                End If
                            End If


                            itemnode.ImageIndex = 4
                            itemnode.SelectedImageIndex = 4
                            itemnode.ToolTipText = "URL: " & site.Url & ControlChars.NewLine & "Title: " & strWebTitle & ControlChars.NewLine & "Name: " & Mid(site.Url, (site.Url.LastIndexOf("/") + 2))
                            'since some node structure has to be maintained for webapp and sites
                            itemnode.Tag = site.Url + "|" + "SubSite" + "|" + "Site"


                            Dim sDisplayText As String = ""
                            ' The report that decides dummy children is the option label when it
                            ' is set, and otherwise the current report's name.
                            If Options.Label <> "" Then
                                sDisplayText = Options.Label
                            Else
                                sDisplayText = ReportManager.CurrentReport.ReportName
                            End If

                            ' The listed report names give site collection nodes no 'Searching...'
                            ' child, so those nodes cannot be expanded into subsites. Any other
                            ' name adds the child when the scope level is 2 or more.
                            Select Case sDisplayText

                                Case "Audit Page Visits"

                                Case "Audit Deleted Sites"

                                Case "Audit Deleted Lists"

                                Case "Audit Search"

                                Case "Audit Group Member Changes"

                                Case "Audit Permission Level Changes"

                                Case "Audit Permission Changes"

                                Case "Audit Settings Changes"

                                Case "Audit Log Trimming"

                                Case "Site Templates"

                                Case "Site Collection Inventory"


                                Case Else
                                    If _scopeLevel >= 2 Then

                                        ' adding a dummy node
                                        itemnode.Nodes.Add("", "Searching...", 27, 27).ForeColor = System.Drawing.Color.Blue

                                    End If


                            End Select


                            TargetTree.BeginInvoke(InsertCallback, objSourceNode, itemnode, "")
                            ' The percentage is taken against the collection's Count. For example,
                            ' the third of 4 site collections gives CInt(3 / 4 * 100) = 75.
                            processStatusUpdater.OnProcessStatusUpdate(site.Url, CInt(TotalItems / sitecol.Count * 100))

                        End Using
                    End If

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "LoadTopLevelsites", "Enumeration", ex.Message)
                Finally
                    ' Each SPSite from the enumeration is disposed here, whether or not its node
                    ' was added.
                    If Not site Is Nothing Then
                        site.Dispose()
                        site = Nothing
                    End If

                End Try

            Next
        End If

        TargetTree.BeginInvoke(New VoidHandler(Sub()
                                                   TargetTree.EndUpdate()
                                               End Sub))
    End If
Catch ex As Exception
    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "LoadTopLevelsites", ex.Message)
Finally
    TargetTree.BeginInvoke(New VoidHandler(Sub()
                                               TargetTree.Refresh()
                                               Me.Cursor = Cursors.Default
                                           End Sub))
End Try


End Sub

''' <summary>
''' Opens the web at strURL, because SPSite.OpenWeb with no arguments opens the web that the URL
''' points to, and lists its child webs as nodes under objSourceNode. At scope level 3 it also adds
''' that web's lists to the same node. Child nodes get a 'Searching...' child at scope 2 or more,
''' plus SubSite|Site tags, so expanding one calls this method again with the child's URL and the
''' tree can go down any number of web levels.
''' </summary>
Public Sub LoadSubsites(ByVal strURL As String, ByVal objSourceNode As Windows.Forms.TreeNode)

Try

    TargetTree.BeginInvoke(New VoidHandler(Sub()
                                               Me.Cursor = Cursors.WaitCursor
                                           End Sub))
    'Display the status as starting
    processStatusUpdater.CanCancel = True
    mbCancellingProcess = False
    processStatusUpdater.OnProcessStatusUpdate("Connecting to SharePoint...", 0)

    Dim InsertCallback As AddNodeHandler = AddressOf AddNodeToTree

    Using spSiteCol As New SPSite(strURL)
        ' open site contained by the site collection
        Using spWeb As SPWeb = spSiteCol.OpenWeb ' root web
            ' obtain collection of sites from the root web object
            TotalItems = 0
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Exit Sub
            End If

            ' The old children, the dummy included, are cleared only after the cancel check, so a
            ' cancel at that point leaves the node as it was.
            TargetTree.BeginInvoke(New VoidHandler(Sub()
                                                       objSourceNode.Nodes.Clear()
                                                   End Sub))
            Dim spWebColl As SPWebCollection
            Try
                ' obtain the web collection
                spWebColl = spWeb.Webs
                If Not spWebColl Is Nothing Then

                    'enumerate through each child web
                    For Each chWeb As SPWeb In spWebColl
                        Try
                            If processStatusUpdater.IsCancelRequested Then
                                processStatusUpdater.CancelProcess()
                                Exit Sub
                            End If

                            TotalItems = TotalItems + 1
                            Dim itemnode As Windows.Forms.TreeNode
                            ' NameOption selects the web's URL name, and otherwise its title is
                            ' used. The tooltip shows both, along with the URL.
                            If NameOption.Checked Then
                                itemnode = New Windows.Forms.TreeNode(chWeb.Name)
                            Else
                                itemnode = New Windows.Forms.TreeNode(chWeb.Title)
                            End If
                            itemnode.ImageIndex = 4
                            itemnode.SelectedImageIndex = 4
                            itemnode.Tag = chWeb.Url + "|" + "SubSite" + "|" + "Site"
                            itemnode.ToolTipText = "URL: " & chWeb.Url & ControlChars.NewLine & "Title: " & chWeb.Title & ControlChars.NewLine & "Name: " & Mid(chWeb.Url, (chWeb.Url.LastIndexOf("/") + 2))
                            If _scopeLevel >= 2 Then

                                ' adding a dummy node
                                itemnode.Nodes.Add("", "Searching...", 27, 27).ForeColor = System.Drawing.Color.Blue

                            End If


                            TargetTree.BeginInvoke(InsertCallback, objSourceNode, itemnode, "")

                            ' The percentage is taken against the child web count. For example,
                            ' the first of 3 gives CInt(1 / 3 * 100) = 33 and the second gives
                            ' CInt(66.67) = 67.
                            processStatusUpdater.OnProcessStatusUpdate(chWeb.Url, CInt(TotalItems / spWebColl.Count * 100))
                            ' Each child web is disposed after use and set to Nothing. The Finally
                            ' repeats the check, so a web is also disposed when building its node
                            ' throws.
                            If Not chWeb Is Nothing Then
                                chWeb.Dispose()
                                chWeb = Nothing
                            End If

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "LoadSubsites", "enumeration", ex.Message)
                        Finally
                            If Not chWeb Is Nothing Then
                                chWeb.Dispose()
                                chWeb = Nothing
                            End If
                        End Try
                    Next

                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "LoadSubsites", "getting webs collection", ex.Message)
            End Try

            ' Lists are added only at scope level 3, after the child webs, while spWeb is still
            ' open inside the Using blocks. The Exit Sub still runs the outer Finally.
            If _scopeLevel > 2 Then
                LoadLists(spWeb, objSourceNode)
            Else
                Exit Sub

            End If

        End Using
    End Using

Catch ex As Exception
    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "LoadSubsites", ex.Message)
Finally
    TargetTree.BeginInvoke(New VoidHandler(Sub()
                                               TargetTree.Refresh()
                                               Me.Cursor = Cursors.Default
                                           End Sub))
End Try

End Sub

''' <summary>
''' Adds one node per list of spWeb under objSourceNode and picks the icon from the list's base
''' template; the caller opens spWeb and keeps it open. List tags end in List|List and get no
''' 'Searching...' child, so list nodes are leaves, which AfterSelect accepts only for a List option
''' at level 3.
''' </summary>
Public Sub LoadLists(ByVal spWeb As SPWeb, ByVal objSourceNode As Windows.Forms.TreeNode)

Dim InsertCallback As AddNodeHandler = AddressOf AddNodeToTree

Try

    If processStatusUpdater.IsCancelRequested Then
        processStatusUpdater.CancelProcess()
        Exit Sub
    End If

    ' enumerate each list
    Dim splistCol As SPListCollection = spWeb.Lists
    ' TotalItems restarts at 0 here, so list progress starts again from 0 after the child webs
    ' have reached 100.
    TotalItems = 0
    For Each splist As SPList In splistCol
        Try
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Exit Sub
            End If

            TotalItems = TotalItems + 1

            ' adding List item reference to tree view
            Dim itemnode As New Windows.Forms.TreeNode(splist.Title)

            'Set the ImageIcons for ListNodes
            Select Case splist.BaseTemplate
                Case SPListTemplateType.Announcements
                    itemnode.ImageIndex = 15
                    itemnode.SelectedImageIndex = 15
                    ' Every branch builds the same tag from the parent web URL and the root folder
                    ' URL; only the icon differs.
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.CustomGrid
                    itemnode.ImageIndex = 30
                    itemnode.SelectedImageIndex = 30
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.Contacts
                    itemnode.ImageIndex = 16
                    itemnode.SelectedImageIndex = 16
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.DiscussionBoard
                    itemnode.ImageIndex = 24
                    itemnode.SelectedImageIndex = 24
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.DocumentLibrary
                    itemnode.ImageIndex = 0
                    itemnode.SelectedImageIndex = 0
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.Events
                    itemnode.ImageIndex = 18
                    itemnode.SelectedImageIndex = 18
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.GenericList
                    itemnode.ImageIndex = 30
                    itemnode.SelectedImageIndex = 30
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                ' Numeric template values are matched directly. Templates not listed fall to Case
                ' Else and get icon 30, the same icon as GenericList.
                Case 150
                    itemnode.ImageIndex = 19
                    itemnode.SelectedImageIndex = 19
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case 1100
                    itemnode.ImageIndex = 19
                    itemnode.SelectedImageIndex = 19
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.Links
                    itemnode.ImageIndex = 20
                    itemnode.SelectedImageIndex = 20
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.PictureLibrary
                    itemnode.ImageIndex = 21
                    itemnode.SelectedImageIndex = 21
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.Survey
                    itemnode.ImageIndex = 23
                    itemnode.SelectedImageIndex = 23
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.Tasks
                    itemnode.ImageIndex = 23
                    itemnode.SelectedImageIndex = 23
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.UserInformation
                    itemnode.ImageIndex = 7
                    itemnode.SelectedImageIndex = 7
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.WebPageLibrary
                    itemnode.ImageIndex = 0
                    itemnode.SelectedImageIndex = 0
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case SPListTemplateType.XMLForm
                    itemnode.ImageIndex = 0
                    itemnode.SelectedImageIndex = 0
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case 1301
                    itemnode.ImageIndex = 29
                    itemnode.SelectedImageIndex = 29
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case 2100
                    itemnode.ImageIndex = 31
                    itemnode.SelectedImageIndex = 31
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

                Case Else
                    itemnode.ImageIndex = 30
                    itemnode.SelectedImageIndex = 30
                    itemnode.Tag = splist.ParentWeb.Url & "/" & splist.RootFolder.Url & "|" & "List" & "|" & "List"

            End Select

            If itemnode.Tag IsNot Nothing Then
                TargetTree.BeginInvoke(InsertCallback, objSourceNode, itemnode, "")

                ' The percentage is taken against the number of lists. For example, the 5th of 20
                ' gives CInt(5 / 20 * 100) = 25.
                processStatusUpdater.OnProcessStatusUpdate(itemnode.Text, CInt(TotalItems / splistCol.Count * 100))
            End If


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "LoadLists", "Enumeration", ex.Message)
        End Try
    Next
Catch ex As Exception
    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "LoadLists", ex.Message)
End Try
End Sub


''' <summary>
''' Maps the option value and level to the scope level and window title. Web application values give
''' 1. Site gives 1 at level 1, and 2 at levels 2 or 3. List gives 2 at levels 1 or 2, and 3 at
''' level 3. Any other value or level leaves the scope level unchanged (0 by default), so web
''' application nodes get no 'Searching...' child.
''' </summary>
Public Sub SetTitleAndScopeLevel()

Try
    Me.Cursor = Cursors.WaitCursor


    Dim checkScope As String = _options.Value

    ' For example, the value 'List' with Level 3 gives scope 3 and the title 'Select a SharePoint
    ' List'.
    Select Case checkScope


        Case "WEBAPPLICATION", "Web Application"
            _scopeLevel = 1
            Me.Text = "Select a SharePoint Web Application"

        Case "SITE", "Site"
            If _options.Level = 1 Then

                _scopeLevel = 1
                Me.Text = "Select a SharePoint Web Application"
            ElseIf _options.Level = 2 Or _options.Level = 3 Then

                _scopeLevel = 2
                Me.Text = "Select a SharePoint Site"
            End If


        Case "LIST", "List"
            If _options.Level = 1 Or _options.Level = 2 Then
                _scopeLevel = 2
                Me.Text = "Select a SharePoint Site"
            ElseIf _options.Level = 3 Then
                _scopeLevel = 3
                Me.Text = "Select a SharePoint List"
            End If

    End Select
Catch ex As Exception
    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "SetTitleandScopeLevel()", ex.Message)
Finally
    Me.Cursor = Cursors.Default

End Try
End Sub

''' <summary>
''' Opens the web at strSiteURL and returns True only when the current user has both
''' BrowseDirectories and ViewPages on it; otherwise it shows a message listing the basic rights
''' needed and returns False. If OpenWeb returns Nothing, the function returns its default of False
''' without a message. Any error jumps to ErrHandler, which disposes what was opened, shows and logs
''' the error, and returns False.
''' </summary>
Public Function CheckPermission(ByVal strSiteURL As String, ByVal strTag As String) As Boolean
On Error GoTo ErrHandler

Dim Message As String
Dim bSecurity As Boolean
bSecurity = True

' The default text starts with two line breaks, so prefixing the 'Unable to connect' line leaves a
' blank line before the list of rights.
Message = vbCrLf & vbCrLf & "- Basic rights (View Pages, Browse Directories, Manage Lists) are enabled for the corresponding web application" & vbCrLf & "- Currently logged on user account has basic rights (View Pages, Browse Directories, Manage Lists) in the respective site"


Dim spSite As SPSite = New SPSite(strSiteURL)
Dim spWeb As SPWeb = spSite.OpenWeb()

If Not spWeb Is Nothing Then

    ' ViewPages is tested only when BrowseDirectories passes; a failure of either gives the same
    ' message.
    If Not spWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) Then
        bSecurity = False

    ElseIf Not spWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) Then
        bSecurity = False

    End If

    If Not spWeb Is Nothing Then
        spWeb.Close()
        spWeb.Dispose()
        spWeb = Nothing

    End If

    If bSecurity = False Then

        Message = "Unable to connect to '" & strSiteURL & "'. Please ensure the following:" & Message

        MsgBox(Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Product._shortName)
    End If

    CheckPermission = bSecurity

End If
If Not spSite Is Nothing Then
    spSite.Dispose()
    spSite = Nothing
End If
Exit Function

ErrHandler:
' Objects created before the error are disposed; each one is still Nothing if the error came
' before it was created.
If Not spWeb Is Nothing Then spWeb.Dispose()
If Not spSite Is Nothing Then spSite.Dispose()
Message = Err.Description & vbCrLf & vbCrLf & "Please ensure currently logged on user has permission to access the database."
MsgBox(Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Product._shortName)
ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "CheckPermission()", Err.Description)
CheckPermission = False
End Function

''' <summary>
''' Target of AddNodeHandler for Invoke and BeginInvoke calls. A topNode of 'Root' adds newNode at
''' the top of the tree, and any other value adds it under selectedNode. A Nothing newNode is
''' ignored, as is a Nothing selectedNode when topNode is not 'Root'. Exceptions are shown in a
''' message box rather than logged.
''' </summary>
Public Sub AddNodeToTree(ByVal selectedNode As System.Windows.Forms.TreeNode, ByVal newNode As System.Windows.Forms.TreeNode, ByVal topNode As String)

Try
    If Not newNode Is Nothing Then

        If topNode = "Root" Then
            TargetTree.Nodes.Add(newNode) 'selected object is root node of sharepoint servers tree
        Else
            'If refreshing is not cancelled then add nodes
            If selectedNode IsNot Nothing Then
                selectedNode.Nodes.Add(newNode)
            End If
        End If
    End If


Catch ex As Exception

    MsgBox(ex.Message(), MsgBoxStyle.Exclamation, DatabaseManager.ProductName)

End Try

End Sub

''' <summary>
''' Returns the URL part of the selected node's tag, so a tag 'U|SubSite|Site' gives SelectedTarget
''' 'U'. Setting DialogResult closes a dialog shown with ShowDialog.
''' </summary>
Private Sub OkButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OkButton.Click

tagParts = Split(TargetTree.SelectedNode.Tag, "|")
SelectedTarget = tagParts(0)
tagParts = Nothing

DialogResult = Windows.Forms.DialogResult.OK

End Sub
''' <summary>
''' Does nothing while IsNewSession is still True. Once the session has ended, the timer disables
''' itself so that the full load is not started again on the next tick.
''' </summary>
Private Sub RefreshTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RefreshTimer.Tick

If BrowserDialogSessionManager.IsNewSession = False Then

Try
    RefreshTimer.Enabled = False
    ' The flag stops the AfterExpand raised by expanding the new root node from starting a second
    ' load for that node, since its Root tag would load the web applications again.
    bIsCancelWhileRefeshing = True
    processStatusUpdater.StartProcess(Nothing, "Root", Nothing)

Catch ex As Exception
    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "Timer_Tick()", ex.Message)
Finally
    bIsCancelWhileRefeshing = False

End Try
End If

End Sub

Private Sub CancelButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelButton.Click

DialogResult = Windows.Forms.DialogResult.Cancel

End Sub

''' <summary>
''' Each expansion starts a load for the expanded node, and the loaders clear its children before
''' adding new ones, so collapsing and expanding again fetches them from SharePoint once more.
''' Nothing is started during a new session or during a full rebuild.
''' </summary>
Private Sub TargetTree_AfterExpand(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TargetTree.AfterExpand
If BrowserDialogSessionManager.IsNewSession = False Then
If bIsCancelWhileRefeshing = False Then
    processStatusUpdater.StartProcess(Nothing, "", eventArgs.Node)
End If
End If
End Sub

''' <summary>
''' Enables OK only when the selected node's tag kind matches what the option value and level ask
''' for. Nodes without a tag, red nodes, the machine root and selections made during a rebuild keep
''' OK disabled. The first selection of a new session is ignored and ends the session.
''' </summary>
Private Sub TargetTree_AfterSelect(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TargetTree.AfterSelect


Try

    If BrowserDialogSessionManager.IsNewSession = True Then
        BrowserDialogSessionManager.IsNewSession = False
        Exit Sub
    End If
    'If no node is selected, or it is red, or its tag is empty, the OK button is disabled
    If eventArgs.Node Is Nothing Then
        OkButton.Enabled = False
        Exit Sub
    ElseIf eventArgs.Node.ForeColor = System.Drawing.Color.Red Then
        OkButton.Enabled = False
        Exit Sub
    ElseIf eventArgs.Node.Tag Is Nothing Then
        OkButton.Enabled = False
        Exit Sub

    ElseIf eventArgs.Node.Tag.ToString().StartsWith("Root") Then
        OkButton.Enabled = False
        Exit Sub
    ElseIf bIsCancelWhileRefeshing = True Then
        OkButton.Enabled = False
        Exit Sub
    Else
        If eventArgs.Node.Tag <> "" Then
            Dim tagParts() As String = Nothing

            ' The tag parts are URL, scope and kind. A tag with fewer than three parts makes
            ' tagParts(2) throw, and the Catch logs it.
            tagParts = Split(Convert.ToString(eventArgs.Node.Tag), "|")

            If Not tagParts(2) Is Nothing Then

                Dim validate As String = _options.Value


                ' The option values matched here are the same forms SetTitleAndScopeLevel accepts.
                ' Any other value leaves OK disabled.
                Select Case validate


                    Case "WEBAPPLICATION", "Web Application"
                        If tagParts(2) = "VirtualServer" Then
                            OkButton.Enabled = True
                        End If

                    ' At level 1, a Site option accepts web application nodes, which matches scope
                    ' level 1 stopping the tree there.
                    Case "SITE", "Site"
                        If tagParts(2) = "VirtualServer" And _options.Level = 1 Then
                            OkButton.Enabled = True
                        ElseIf tagParts(2) = "Site" And _options.Level = 2 Then
                            OkButton.Enabled = True
                        ElseIf tagParts(2) = "Site" And _options.Level = 3 Then
                            OkButton.Enabled = True
                        Else
                            OkButton.Enabled = False
                        End If

                    ' A List option at level 1 or 2 accepts site nodes, which have no lists
                    ' beneath them below scope level 3; only level 3 accepts list nodes.
                    Case "LIST", "List"
                        If tagParts(2) = "Site" And _options.Level = 1 Then
                            OkButton.Enabled = True
                        ElseIf tagParts(2) = "Site" And _options.Level = 2 Then
                            OkButton.Enabled = True
                        ElseIf tagParts(2) = "List" And _options.Level = 3 Then
                            OkButton.Enabled = True
                        Else
                            OkButton.Enabled = False
                        End If

                    Case Else
                        OkButton.Enabled = False


                End Select
            End If

            tagParts = Nothing
        End If


    End If

Catch ex As Exception
    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "Tree_AfterSelect()", ex.Message)
End Try

End Sub

''' <summary>
''' Focusing either label option disables OK, because choosing one rebuilds the tree and clears the
''' current nodes.
''' </summary>
Private Sub ScopeOption_GotFocus(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TitleOption.GotFocus, NameOption.GotFocus
OkButton.Enabled = False
End Sub

''' <summary>
''' Records the cancel and stops further cancel requests. The loaders see the request through
''' IsCancelRequested between items and stop.
''' </summary>
Private Sub processStatusUpdater_ProcessCancel(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessCancelEventArgs) Handles processStatusUpdater.ProcessCancel
mbCancellingProcess = True
processStatusUpdater.CanCancel = False
e.Cancel = False
End Sub

''' <summary>
''' Runs each load that the updater starts. The Root process rebuilds the whole tree, and any other
''' process loads the children of the node passed as start info. The Finally restores focus and the
''' cursor on both paths.
''' </summary>
Private Sub processStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart

Dim delegateInstance As New AddNodeHandler(AddressOf Me.AddNodeToTree)

Try
    Select Case e.ProcessName
        Case "Root"
            ' The tree is cleared and the machine root is added with Invoke, which waits for
            ' completion, so the root exists before LoadWebApplications queues children under it.
            TargetTree.Invoke(New NodeAction(AddressOf TargetTree.Nodes.Clear))
            Cursor = Cursors.WaitCursor
            Dim dummyMissing As New Windows.Forms.TreeNode(System.Environment.MachineName)
            ' The root tag starts with 'Root'. AfterSelect refuses such a node for OK, and as the
            ' first part it makes a later expansion of the node reload the web applications.
            dummyMissing.Tag = "Root|" & System.Environment.MachineName & "|" & "Root"
            dummyMissing.ImageIndex = 8
            dummyMissing.SelectedImageIndex = 8
            dummyMissing.Nodes.Add("", "Searching...", 27, 27).ForeColor = System.Drawing.Color.Blue

            TargetTree.Invoke(delegateInstance, Nothing, dummyMissing, "Root")
            TargetTree.Invoke(New NodeAction(AddressOf dummyMissing.Expand))

            Cursor = Cursors.WaitCursor
            processStatusUpdater.OnProcessStatusUpdate("Checking user permission...")
            ' A non-empty message from the permission check is shown, but the web applications are
            ' still loaded.
            Dim errorMessage As String = CheckUserPermissionInSharePoint()
            Cursor = Cursors.Default
            If Not String.IsNullOrEmpty(errorMessage) Then
                MessageBox.Show(processStatusUpdater.UpdaterUI, errorMessage, Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            LoadWebApplications(dummyMissing)

            Cursor = Cursors.Default
        Case Else

            tagParts = Nothing
            Cursor = Cursors.WaitCursor
            If e.ProcessStartInfo IsNot Nothing Then
                ' The start info is the expanded node. Its tag's first part is the URL, and the
                ' second is the scope that picks the loader.
                tagParts = Split(CType(e.ProcessStartInfo.Tag, String), "|")

                Dim strURL As String = tagParts(0)
                Dim strScope As String = tagParts(1)


                tagParts = Nothing

                Dim objSourceNode As Windows.Forms.TreeNode = CType(e.ProcessStartInfo, Windows.Forms.TreeNode)

                If strURL = "Root" Then
                    TargetTree.Invoke(New NodeAction(AddressOf objSourceNode.Nodes.Clear))
                    TargetTree.Invoke(New NodeAction(AddressOf objSourceNode.Expand))

                    LoadWebApplications(objSourceNode)


                ElseIf strURL <> "" And strURL <> "Root" Then

                    ' Every non-root expansion first checks the user's rights on the URL. On
                    ' failure, the node's children, the dummy included, are removed so it shows no
                    ' 'Searching...' entry.
                    If CheckPermission(strURL, strScope) Then

                        ' 'Site' comes from web application tags and 'SubSite' from site tags; any
                        ' other scope loads nothing.
                        Select Case strScope

                            Case "Site"

                                LoadTopLevelSites(strURL, CType(e.ProcessStartInfo, Windows.Forms.TreeNode))
                            Case "SubSite"
                                LoadSubsites(strURL, CType(e.ProcessStartInfo, Windows.Forms.TreeNode))
                        End Select
                    Else
                        TargetTree.BeginInvoke(New NodeAction(AddressOf objSourceNode.Nodes.Clear))

                    End If
                End If


            End If


    End Select

Catch ex As Exception

    ErrorLog.ActiveErrorLogWriter.WriteToLog("frmConnect", "processStatusUpdater_ProcessStart()", ex.Message)
Finally
    TargetTree.Focus()
    Cursor = Cursors.Default

End Try

End Sub
''' <summary>
''' The scope level must be set here before any loader runs, because the loaders read it when
''' deciding on 'Searching...' children. Title is the default label option.
''' </summary>
Private Sub ConnectForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

SetTitleAndScopeLevel()
TargetTree.Focus()
TitleOption.Checked = True

End Sub


''' <summary>
''' Ending the new session here lets the refresh timer and node expansion start loads.
''' </summary>
Private Sub ConnectForm_Shown(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Shown
BrowserDialogSessionManager.IsNewSession = False
End Sub

''' <summary>
''' Rebuilds the whole tree so that node labels follow the newly checked option, which the site
''' loaders read when labelling nodes.
''' </summary>
Private Sub NameOption_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles NameOption.Click

Me.Cursor = Cursors.WaitCursor
bIsCancelWhileRefeshing = True
Try
    processStatusUpdater.StartProcess(Nothing, "Root", Nothing)
Finally
    bIsCancelWhileRefeshing = False
End Try
Me.Cursor = Cursors.Default

End Sub

''' <summary>
''' Same rebuild as NameOption_Click; with Name unchecked, the site loaders label nodes by their
''' titles.
''' </summary>
Private Sub TitleOption_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TitleOption.Click

Me.Cursor = Cursors.WaitCursor
bIsCancelWhileRefeshing = True
Try
    processStatusUpdater.StartProcess(Nothing, "Root", Nothing)
Finally
    bIsCancelWhileRefeshing = False
End Try
Me.Cursor = Cursors.Default

End Sub
End Class
