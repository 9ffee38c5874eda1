' Shows a StructureData model as a tree with a fixed root folder, a project node and a positions
' folder that holds the component and position hierarchy, and edits that model from a toolbar, a
' context menu, label editing, drag and drop and a regex search. Tree nodes carry their model
' element, so each user action changes the model first and then the matching node. Model events
' (Updating, AddNewElement, ElementReplaced) and the selected element's TextChanged flow the other
' way and refresh nodes. Data must be assigned, normally through Display, before the form loads,
' because Load subscribes to its events and builds the tree. Display text comes either from a
' Language object or from the project resources.
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports SellaVia.Language
Imports System.Resources
Partial Public Class frmProjectExplorer
    Inherits System.Windows.Forms.Form

#Region "Member"
    ''' <summary>
    ''' A tree node that keeps a reference to the model element it shows; the root and positions
    ''' folder nodes leave it Nothing, which is how they are told apart from real elements.
    ''' </summary>
    Private Class DataTreeNode
        Inherits TreeNode
        Private _NodeDataElement As DataElement = Nothing

        Public Property NodeDataElement() As DataElement
            Get
                Return _NodeDataElement
            End Get
            Set(ByVal Value As DataElement)
                _NodeDataElement = Value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal Text As String)
            MyBase.New(Text)
        End Sub
        Public Sub New(ByVal Text As String, ByVal children() As TreeNode)
            MyBase.New(Text, children)
        End Sub
        Public Sub New(ByVal Text As String, ByVal ImageIndex As Integer, ByVal SelectedImageIndex As Integer)
            MyBase.New(Text, ImageIndex, SelectedImageIndex)
        End Sub
        Public Sub New(ByVal Text As String, ByVal ImageIndex As Integer, ByVal SelectedImageIndex As Integer, ByVal children() As TreeNode)
            MyBase.New(Text, ImageIndex, SelectedImageIndex, children)
        End Sub

        ''' <summary>
        ''' Returning the bare Text, instead of the default TreeNode text with its type prefix, is
        ''' what the search list box shows and what SearchNode matches the regex against.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Text
        End Function

    End Class

    ''' <summary>
    ''' The model shown; its Project, RootComponent, SelectedElement, CurrentComponent and
    ''' CopyElement drive every tree and toolbar action.
    ''' </summary>
    Private _Data As StructureData
    ''' <summary>
    ''' The positions folder node; top-level elements of RootComponent hang under it, and new
    ''' elements fall back to it when no component is selected.
    ''' </summary>
    Private _NodePos As DataTreeNode
    ''' <summary>
    ''' The node whose label follows the selected element's TextChanged; AfterSelect and
    ''' Data_AddNewElement keep it equal to the current selection.
    ''' </summary>
    Private _BeforeSelectNode As DataTreeNode
    Private _CopyNode As StructureElement
    ''' <summary>
    ''' While False, closing only hides the form so the same instance can be shown again by Display.
    ''' </summary>
    Private _DoClose As Boolean = False
    Private _ShowStatusInIcon As Boolean = False
    ''' <summary>
    ''' True only while the Insert button adds a clipboard copy, so Data_AddNewElement does not move
    ''' the selection to the new node.
    ''' </summary>
    Private _IsCopyFromClipBoard As Boolean = False

    Private _Language As Language.Language = Nothing
    ''' <summary>
    ''' Node captions by index: 0 root folder, 1 project, 2 positions folder, 3 set from the
    ''' language file.
    ''' </summary>
    Private _NodeTexts(4) As String
    ''' <summary>
    ''' Slot 0 holds the delete confirmation text.
    ''' </summary>
    Private _msg(0) As String
    ''' <summary>
    ''' Set once SetLanguage has run, so Load does not overwrite its texts with the resource
    ''' defaults.
    ''' </summary>
    Private _LanguageUsed As Boolean = False

#End Region



#Region "Properties"
    Public Property Data() As StructureData
        Get
            Return _Data
        End Get
        Set(ByVal Value As StructureData)
            _Data = Value
        End Set
    End Property

    Public Property DoClose() As Boolean
        Get
            Return _DoClose
        End Get
        Set(ByVal Value As Boolean)
            _DoClose = Value
        End Set
    End Property

    Public Property Language() As Language.Language
        Get
            Return _Language
        End Get
        Set(ByVal Value As Language.Language)
            ' A replaced instance is unsubscribed before the new one gets the Changed handler.
            If Not _Language Is Nothing Then
                RemoveHandler _Language.Changed, AddressOf _Language_Changed
            End If
            _Language = Value
            If Not _Language Is Nothing Then
                AddHandler _Language.Changed, AddressOf _Language_Changed
            End If
        End Set
    End Property

    ''' <summary>
    ''' The replacement list must hold at least as many images as the designer list, because nodes
    ''' use fixed indexes 0 to 6; status overlays are then appended to it.
    ''' </summary>
    Public Property TreeViewImageList() As ImageList
        Get
            Return TreeViewProject.ImageList
        End Get
        Set(ByVal Value As ImageList)
            If Value.Images.Count < ImageListTreeView.Images.Count Then
                Throw New Exception(String.Format( _
                      "TreeViewImageList: Es müssen mindestens {0} Elemente in der ImageList vorhanden sein!", _
                      ImageListTreeView.Images.Count.ToString))
            End If
            TreeViewProject.ImageList = Value
            ShowStatusInIconsInImageList()
        End Set
    End Property

    ''' <summary>
    ''' Menu icons are taken by fixed index from the new list: 0 new component, 1 new position, 2
    ''' delete, 3 copy, 4 insert, 5 cut, 6 rename.
    ''' </summary>
    Public Property ToolBarImageList() As ImageList
        Get
            Return ToolBar_Project.ImageList
        End Get
        Set(ByVal Value As ImageList)
            If Value.Images.Count < ImageListToolBar.Images.Count Then
                Throw New Exception(String.Format( _
                      "ToolBarImageList: Es müssen mindestens {0} Elemente in der ImageList vorhanden sein!", _
                      ImageListToolBar.Images.Count.ToString))
            End If
            ToolBar_Project.ImageList = Value
            NewComponentToolStripMenuItem.Image = ToolBar_Project.ImageList.Images(0)
            NewPositionToolStripMenuItem.Image = ToolBar_Project.ImageList.Images(1)
            EditToolStripMenuItem.Image = ToolBar_Project.ImageList.Images(6)
            CutToolStripMenuItem.Image = ToolBar_Project.ImageList.Images(5)
            CopyToolStripMenuItem.Image = ToolBar_Project.ImageList.Images(3)
            InsertToolStripMenuItem.Image = ToolBar_Project.ImageList.Images(4)
            DeleteToolStripMenuItem.Image = ToolBar_Project.ImageList.Images(2)
        End Set
    End Property

    ''' <summary>
    ''' Only read when nodes are created or replaced, so changing it affects only nodes built
    ''' afterwards.
    ''' </summary>
    Public Property ShowStatusInIcon() As Boolean
        Get
            Return _ShowStatusInIcon
        End Get
        Set(ByVal Value As Boolean)
            _ShowStatusInIcon = Value
        End Set
    End Property
#End Region

    Private Sub _Language_Changed(ByVal Sender As Object, ByVal e As EventArgs)
        SetLanguage()
    End Sub

    ''' <summary>
    ''' Loads the string set named after this form, applies captions, tooltips, menu texts, node
    ''' captions and the default texts for new components and positions, then clears the loaded
    ''' strings.
    ''' </summary>
    Private Sub SetLanguage()
        With _Language
            _LanguageUsed = True
            .Load(Me.Name)
            Me.Text = .GetString("Caption")
            TBB_NewComponent.ToolTipText = .GetString("TBB_NewComponent_TTT")
            TBB_NewPosition.ToolTipText = .GetString("TBB_NewPosition_TTT")
            TBB_Delete.ToolTipText = .GetString("TBB_Delete_TTT")
            TBB_Cut.ToolTipText = .GetString("TBB_Cut_TTT")
            TBB_Copy.ToolTipText = .GetString("TBB_Copy_TTT")
            TBB_Insert.ToolTipText = .GetString("TBB_Insert_TTT")
            _NodeTexts(0) = .GetString("TVNode_Root")
            _NodeTexts(1) = .GetString("TVNode_Projekt")
            _NodeTexts(2) = .GetString("TVNode_Positions")
            _NodeTexts(3) = .GetString("TVNode_Pos")
            _msg(0) = .GetString("msg_1")
            NewComponentToolStripMenuItem.Text = .GetString("mnuNewComponent")
            NewPositionToolStripMenuItem.Text = .GetString("mnuNewPosition")
            CutToolStripMenuItem.Text = .GetString("mnuCut")
            EditToolStripMenuItem.Text = .GetString("mnuConRename")
            CopyToolStripMenuItem.Text = .GetString("mnuConCopy")
            InsertToolStripMenuItem.Text = .GetString("mnuConInsert")
            DeleteToolStripMenuItem.Text = .GetString("mnuConDelete")

            StructureComponent.DefaulText = .GetString("NewComponent")
            StructurePosition.DefaulText = .GetString("NewPosition")

            ExpandFrame1.HeaderText = .GetString("lblSearch")
            .Clear()
        End With
    End Sub

    ''' <summary>
    ''' A Language created here is assigned to the field, not through the property, so it gets no
    ''' Changed handler.
    ''' </summary>
    Private Sub frmProjectExplorer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If _Language Is Nothing Then
            _Language = New Language.Language
        End If
        If Not _LanguageUsed Then
            _NodeTexts(0) = My.Resources.Resources.Projectfolder
            _NodeTexts(1) = My.Resources.Resources.Project
            _NodeTexts(2) = My.Resources.Resources.Positions
            _msg(0) = My.Resources.Resources.DoYouWantToDeleteThisItem
            ExpandFrame1.HeaderText = My.Resources.Resources.Search
        End If

        ' Selection handlers are attached in code, not with Handles, so Data_AddNewElement can
        ' detach them while it changes the selection.
        AddHandler TreeViewProject.BeforeSelect, AddressOf TreeViewProject_BeforeSelect
        AddHandler TreeViewProject.AfterSelect, AddressOf TreeViewProject_AfterSelect
        ' With no menu image set, the designer list is applied through the property, which also
        ' assigns the menu icons.
        If NewComponentToolStripMenuItem.Image Is Nothing Then
            Me.ToolBarImageList = ImageListToolBar
        End If
        ExpandFrame1.Expand = False

        AddHandler _Data.Updating, AddressOf Data_Updating
        AddHandler _Data.PositionHandlingChanged, AddressOf Data_PositionHandlingChanged
        AddHandler _Data.AddNewElement, AddressOf Data_AddNewElement
        AddHandler _Data.ElementReplaced, AddressOf Data_ElementReplaced
        NewTreeView()
    End Sub

    ''' <summary>
    ''' All toolbar and context menu commands end here; any exception is reported in a message box
    ''' and not passed on.
    ''' </summary>
    Private Sub ToolBar_Project_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar_Project.ButtonClick
        Try
            ' With nothing selected, the positions folder is used as the target.
            If TreeViewProject.SelectedNode Is Nothing Then
                TreeViewProject.SelectedNode = _NodePos
            End If
            ' Chooses the parent node: a selected component is the parent itself, a selected
            ' position gives its parent node; anything else falls back to the positions folder
            ' with the model's current component reset to the root.
            If e.Button Is TBB_NewComponent Or e.Button Is TBB_NewPosition Then
                Dim A_Node As DataTreeNode = Nothing
                If TypeOf DirectCast(TreeViewProject.SelectedNode, DataTreeNode).NodeDataElement Is StructureComponent Then
                    A_Node = DirectCast(TreeViewProject.SelectedNode, DataTreeNode)

                ElseIf TypeOf DirectCast(TreeViewProject.SelectedNode, DataTreeNode).NodeDataElement Is StructurePosition Then
                    A_Node = DirectCast(TreeViewProject.SelectedNode.Parent, DataTreeNode)
                End If
                If A_Node Is Nothing Then
                    A_Node = _NodePos
                    _Data.SetCurrentComponentToRoot()
                ElseIf Not TypeOf A_Node.NodeDataElement Is StructureComponent And Not TypeOf A_Node.NodeDataElement Is StructurePosition Then
                    A_Node = _NodePos
                    _Data.SetCurrentComponentToRoot()
                End If


                ' The element added to the model's current component is mirrored as a new child
                ' node of A_Node.
                If e.Button Is TBB_NewComponent Then
                    AddDataTreeNode(A_Node, _Data.CurrentComponent.AddComponent)
                Else
                    AddDataTreeNode(A_Node, _Data.CurrentComponent.AddPosition)
                End If


            ElseIf e.Button Is TBB_Copy Or e.Button Is TBB_Cut Then

                'Kopie
                If TypeOf _Data.SelectedElement Is StructureElement Then
                    ' Copy and Cut both store a clone in the model; Cut then deletes the element
                    ' and removes its node.
                    _Data.Refresh()
                    _Data.CreateClone()
                    SetEnabledTreeViewButtons()
                    If e.Button Is TBB_Cut Then
                        _Data.DeleteCurrentElement()
                        TreeViewProject.SelectedNode.Remove()
                    End If
                End If

            ElseIf e.Button Is TBB_Insert Then

                ' With a copy and a selected element: on a component the copy is added to the
                ' current component, otherwise it is inserted at the current element and its node
                ' placed before the selected node.
                If Not _Data.CopyElement Is Nothing And TypeOf _Data.SelectedElement Is StructureElement Then

                    _IsCopyFromClipBoard = True
                    If TypeOf DirectCast(TreeViewProject.SelectedNode, DataTreeNode).NodeDataElement Is StructureComponent Then
                        _Data.AddCopyAtCurrentComponent()

                    Else
                        Dim A_Element As StructureElement = _Data.InsertCopyAtCurrentElement
                        InsertDataTreeNode(DirectCast(TreeViewProject.SelectedNode, DataTreeNode), A_Element)
                    End If

                    _IsCopyFromClipBoard = False
                Else
                    ' Without a selected element, a fresh clone of the copy is added at the root
                    ' and shown under the positions folder.
                    _IsCopyFromClipBoard = True

                    Dim A_Node As DataTreeNode = _NodePos
                    _Data.SetCurrentComponentToRoot()
                    If TypeOf _Data.CopyElement Is StructureComponent Then
                        AddDataTreeNode(A_Node, _Data.CurrentComponent.AddComponent(DirectCast(_Data.CopyElement.Clone(), StructureComponent), True))
                    ElseIf TypeOf _Data.CopyElement Is StructurePosition Then
                        AddDataTreeNode(A_Node, _Data.CurrentComponent.AddPosition(DirectCast(_Data.CopyElement.Clone(), StructurePosition), True))
                    End If

                    _IsCopyFromClipBoard = False
                End If


            ElseIf e.Button Is TBB_Delete Then
                ' The second button, No, is the default, so pressing Enter keeps the element.
                If MessageBox.Show(_msg(0), My.Resources.Messages.Warning, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                    _Data.DeleteCurrentElement()
                    TreeViewProject.SelectedNode.Remove()
                End If

            ElseIf e.Button Is TBB_TreeViewRefresh Then

                ' Refresh rebuilds the whole tree from the model.
                NewTreeView()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.Messages.ErrorText, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Closing is turned into hiding unless DoClose was set first.
    ''' </summary>
    Private Sub frmProjectExplorer_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not _DoClose Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    'nimmt aus einer Image die Hintergrundfarbe (pixel(0,0))
    Private Function BackgroundImageColor(ByVal image As Image) As Color
        Using bmp As Bitmap = New Bitmap(image)
            Return bmp.GetPixel(0, 0)
        End Using
    End Function

    ''' <summary>
    ''' For every status icon and for each of the two leaf images 5 and 6, draws the icon over the
    ''' leaf with its top-left colour made transparent and appends the result, so each status adds
    ''' one pair of images. Status pair n is read back as 5 + (n + 1) * 2, which fits only when the
    ''' appended images begin at index 7.
    ''' </summary>
    Private Sub ShowStatusInIconsInImageList()
        If Not (TreeViewProject.ImageList Is Nothing Or StatusIconImageList.Images Is Nothing) Then

            For Index As Integer = 0 To StatusIconImageList.Images.Count - 1
                For Index2 As Integer = 5 To 6
                    Dim img As Image = TreeViewProject.ImageList.Images(Index2)   'Das Blatt!
                    Dim graph As Graphics = Graphics.FromImage(img)
                    Dim statusIcon As Image = StatusIconImageList.Images(Index)
                    Dim attr As ImageAttributes = New ImageAttributes
                    attr.SetColorKey(BackgroundImageColor(statusIcon), BackgroundImageColor(statusIcon))
                    Dim rect As Rectangle = New Rectangle(0, 0, img.Width, img.Height)
                    graph.DrawImage(statusIcon, rect, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attr)
                    TreeViewProject.ImageList.Images.Add(img)
                    graph.Dispose()
                    attr.Dispose()
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the model and shows the form; a hidden instance is reused because closing only hides
    ''' it.
    ''' </summary>
    Public Sub Display(ByVal Data As StructureData)
        _Data = Data
        If _Language Is Nothing Then
            _Language = New Language.Language
        End If
        Show()
    End Sub

    ''' <summary>
    ''' Node cases: nothing selected, the root folder or the project node disable every button; the
    ''' positions folder allows only New and Insert; a real element allows all. Insert in either
    ''' case needs a copy in the model.
    ''' </summary>
    Private Sub SetEnabledTreeViewButtons()
        If Not TreeViewProject.SelectedNode Is Nothing Then
            Dim A_Node As DataTreeNode = DirectCast(TreeViewProject.SelectedNode, DataTreeNode)
            If IsNothing(A_Node.NodeDataElement) Then
                If TreeViewProject.SelectedNode Is TreeViewProject.Nodes.Item(0) Then
                    TBB_NewComponent.Enabled = False
                    TBB_NewPosition.Enabled = False
                    TBB_Delete.Enabled = False
                    TBB_Copy.Enabled = False
                    TBB_Insert.Enabled = False
                    TBB_Cut.Enabled = False

                Else
                    TBB_NewComponent.Enabled = True
                    TBB_NewPosition.Enabled = True
                    TBB_Delete.Enabled = False
                    TBB_Copy.Enabled = False
                    TBB_Insert.Enabled = Not _Data.CopyElement Is Nothing
                    TBB_Cut.Enabled = False
                End If

            ElseIf TypeOf A_Node.NodeDataElement Is StructureProject Then
                TBB_NewComponent.Enabled = False
                TBB_NewPosition.Enabled = False
                TBB_Delete.Enabled = False
                TBB_Copy.Enabled = False
                TBB_Insert.Enabled = False
                TBB_Cut.Enabled = False

            Else
                TBB_NewComponent.Enabled = True
                TBB_NewPosition.Enabled = True
                TBB_Delete.Enabled = True
                TBB_Copy.Enabled = True
                TBB_Cut.Enabled = True
                TBB_Insert.Enabled = Not _Data.CopyElement Is Nothing
            End If

        Else
            TBB_NewComponent.Enabled = False
            TBB_NewPosition.Enabled = False
            TBB_Delete.Enabled = False
            TBB_Insert.Enabled = False
            TBB_Copy.Enabled = False
            TBB_Cut.Enabled = False
        End If
    End Sub


    'füllt die Treeview neu
    Private Sub NewTreeView()
        ' BeginUpdate and EndUpdate wrap the rebuild so the control repaints once.
        With TreeViewProject
            .BeginUpdate()
            .Nodes.Clear()

            Dim A_Node As DataTreeNode
            Dim A_Index As Integer
            ' Fixed layout: root folder (image 0) with the project node (image 1) and the
            ' positions folder (image 2) as children 0 and 1, which SetSelectedNode_Project and
            ' SetSelectedNode_Position rely on.
            A_Index = .Nodes.Add(New DataTreeNode(_NodeTexts(0), 0, 0))
            A_Node = DirectCast(.Nodes.Item(A_Index), DataTreeNode)

            A_Index = A_Node.Nodes.Add(New DataTreeNode(_NodeTexts(1), 1, 1))
            DirectCast(A_Node.Nodes.Item(A_Index), DataTreeNode).NodeDataElement = _Data.Project

            A_Index = A_Node.Nodes.Add(New DataTreeNode(_NodeTexts(2), 2, 2))
            _NodePos = DirectCast(A_Node.Nodes.Item(A_Index), DataTreeNode)

            'Hier die Position einfügen!
            For Each Item As StructureElement In _Data.RootComponent.List
                AddDataTreeNode(_NodePos, Item)
            Next

            'TreeviewProject.SelectNode setzen je nach  SelectedElement
            If Not _Data.SelectedElement Is Nothing Then
                If TypeOf _Data.SelectedElement Is StructureProject Then
                    TreeViewProject.SelectedNode = TreeViewProject.Nodes(0)
                Else
                    TreeViewProject.SelectedNode = GetDataTreeNode(TreeViewProject.Nodes(0), DirectCast(_Data.SelectedElement, StructureElement))
                End If
                'falls es einen Fehler gibt! z.B. Es ist nichts ausgewählt also Root auswählen.
                If TreeViewProject.SelectedNode Is Nothing Then
                    TreeViewProject.SelectedNode = TreeViewProject.Nodes(0)
                End If
            Else
                TreeViewProject.SelectedNode = TreeViewProject.Nodes(0)
            End If

            'für das erste mal
            .ExpandAll()

            .EndUpdate()
        End With
    End Sub


    'fügt einen Knoten hinzu
    Private Function AddDataTreeNode(ByVal ParentNode As DataTreeNode, ByVal NewElement As StructureElement) As DataTreeNode
        ' Components get images 3 and 4 and their child lists are added recursively; positions get
        ' the leaf pair 5 and 6, or with status icons the pair at 5 + (Status + 1) * 2, so status
        ' 1 gives 9 and 10. Other element types add nothing and return Nothing.
        Dim A_Index As Integer = 0
        Dim A_Node As DataTreeNode = Nothing
        Dim A_Component As StructureComponent
        If TypeOf NewElement Is StructureComponent Then
            A_Index = ParentNode.Nodes.Add(New DataTreeNode(NewElement.Text, 3, 4))
            A_Node = DirectCast(ParentNode.Nodes.Item(A_Index), DataTreeNode)
            A_Node.NodeDataElement = NewElement

            A_Component = CType(NewElement, StructureComponent)

            For Each item As StructureElement In A_Component.List
                AddDataTreeNode(A_Node, item)
            Next

            '5=Ready-gruen, 6=attention-gelb

        ElseIf TypeOf NewElement Is StructurePosition Then
            Dim A_Img1 As Integer = 5
            Dim A_Img2 As Integer = 6
            If _ShowStatusInIcon Then
                A_Img1 += (CType(CType(NewElement, StructurePosition).Status, Integer) + 1) * 2
                A_Img2 = A_Img1 + 1
            End If
            A_Index = ParentNode.Nodes.Add(New DataTreeNode(NewElement.Text, A_Img1, A_Img2))
            A_Node = DirectCast(ParentNode.Nodes.Item(A_Index), DataTreeNode)
            A_Node.NodeDataElement = NewElement
        End If
        Return A_Node
    End Function

    'fügt einen Knoten vor dem aktuellen Knoten AtNode ein!
    Private Function InsertDataTreeNode(ByVal AtNode As DataTreeNode, ByVal NewElement As StructureElement) As DataTreeNode
        ' Returns Nothing for missing input; otherwise builds the node like AddDataTreeNode but
        ' inserts it at AtNode's index, so it appears before AtNode under the same parent.
        If AtNode Is Nothing Or NewElement Is Nothing Then
            Return Nothing
        End If
        Dim A_Index As Integer
        Dim A_Node As DataTreeNode = Nothing
        Dim A_ParentNode As TreeNode = AtNode.Parent
        A_Index = AtNode.Index
        Dim A_Component As StructureComponent
        If TypeOf NewElement Is StructureComponent Then
            A_Node = New DataTreeNode(NewElement.Text, 3, 4)
            A_ParentNode.Nodes.Insert(AtNode.Index, A_Node)
            A_Node.NodeDataElement = NewElement

            A_Component = CType(NewElement, StructureComponent)

            For Each item As StructureElement In A_Component.List
                AddDataTreeNode(A_Node, item)
            Next

            '5=Ready-gruen, 6=attention-gelb

        ElseIf TypeOf NewElement Is StructurePosition Then
            Dim A_Img1 As Integer = 5
            Dim A_Img2 As Integer = 6
            If _ShowStatusInIcon Then
                A_Img1 += (CType(CType(NewElement, StructurePosition).Status, Integer) + 1) * 2
                A_Img2 = A_Img1 + 1
            End If
            A_Node = New DataTreeNode(NewElement.Text, A_Img1, A_Img2)
            A_ParentNode.Nodes.Insert(AtNode.Index, A_Node)
            A_Node.NodeDataElement = NewElement
        End If
        Return A_Node
    End Function


    'fuehrt einen Suchlauf in der Treeview durch und gibt den Verweisenden TreeNode zurück
    Private Function GetDataTreeNode(ByVal node As TreeNode, ByVal element As StructureElement) As DataTreeNode
        ' Depth-first pre-order search that compares elements by reference and returns the first
        ' match, or Nothing. Each child is cast to DataTreeNode, so only such nodes may be in the
        ' tree.
        Dim SearchedTreeNode As DataTreeNode

        For Each nde As DataTreeNode In node.Nodes
            If nde.NodeDataElement Is element Then
                GetDataTreeNode = nde
                Exit Function
            Else
                SearchedTreeNode = GetDataTreeNode(nde, element)
                If Not SearchedTreeNode Is Nothing Then
                    GetDataTreeNode = SearchedTreeNode
                    Exit Function
                End If
            End If
        Next

        Return Nothing
    End Function

#Region "Treeview"
    ''' <summary>
    ''' Index 0 under the root is the project node as built by NewTreeView.
    ''' </summary>
    Public Sub SetSelectedNode_Project()
        TreeViewProject.SelectedNode = TreeViewProject.Nodes(0).Nodes(0)
    End Sub

    ''' <summary>
    ''' Index 1 under the root is the positions folder.
    ''' </summary>
    Public Sub SetSelectedNode_Position()
        TreeViewProject.SelectedNode = TreeViewProject.Nodes(0).Nodes(1)
    End Sub

    'Treeview Selection Change
    Private Sub TreeViewProject_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        ' Records the node being left before the selection changes.
        _BeforeSelectNode = DirectCast(TreeViewProject.SelectedNode, DataTreeNode)
    End Sub
    ''' <summary>
    ''' Moves the TextChanged subscription from the previous model selection to the new one, so only
    ''' the selected element renames a node, then refreshes the buttons.
    ''' </summary>
    Private Sub TreeViewProject_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Dim A_Node As DataTreeNode = DirectCast(TreeViewProject.SelectedNode, DataTreeNode)
        If A_Node Is Nothing Then
            Exit Sub
        End If
        Dim A_Data As DataElement = _Data.SelectedElement
        _Data.SelectedElement = A_Node.NodeDataElement

        If Not A_Data Is Nothing Then
            RemoveHandler A_Data.TextEvent.TextChanged, AddressOf DataElement_TextChanged
        End If
        If Not _Data.SelectedElement Is Nothing Then
            AddHandler _Data.SelectedElement.TextEvent.TextChanged, AddressOf DataElement_TextChanged
        End If
        _BeforeSelectNode = DirectCast(TreeViewProject.SelectedNode, DataTreeNode)


        SetEnabledTreeViewButtons()

    End Sub

    Private Sub TreeViewProject_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeViewProject.DoubleClick
        _Data.Restore()
    End Sub
#End Region

#Region "Treeview Drag and Drop"
    ''' <summary>
    ''' Every drag over the tree is shown as a move; DragDrop checks what is actually dropped.
    ''' </summary>
    Private Sub TreeView_List_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewProject.DragEnter
        e.Effect = DragDropEffects.Move
    End Sub

    Private Sub TreeView_List_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TreeViewProject.ItemDrag
        ' The dragged node itself is the drag data, read back in DragDrop as a DataTreeNode.
        DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

    ''' <summary>
    ''' Walks up from BaseNode and returns True when CompareNode is one of its ancestors; the root,
    ''' which has no parent, ends the walk with False.
    ''' </summary>
    Private Function IsParentItSelf(ByVal BaseNode As TreeNode, ByVal CompareNode As TreeNode) As Boolean
        Dim A_Parent As TreeNode = BaseNode.Parent
        If Not A_Parent Is Nothing Then
            If A_Parent Is CompareNode Then
                Return True
            Else
                Return IsParentItSelf(A_Parent, CompareNode)
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Dropping on a position, or on any element with only Ctrl held (KeyState 8), moves the
    ''' dragged element before the target within the target's parent; dropping on a component
    ''' otherwise appends it as the component's last child. Model list and tree are changed in the
    ''' same order, and the node caption is resynced from the element.
    ''' </summary>
    Private Sub TreeView_List_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewProject.DragDrop
        Try
            Dim A_TargetNode As DataTreeNode
            Dim A_DraggedNode As DataTreeNode
            If e.Data.GetDataPresent(GetType(DataTreeNode)) Then
                Dim pt As Point = TreeViewProject.PointToClient(New Point(e.X, e.Y))
                A_TargetNode = DirectCast(TreeViewProject.GetNodeAt(pt), DataTreeNode)
                A_DraggedNode = DirectCast(e.Data.GetData(GetType(DataTreeNode)), DataTreeNode)
                If Not A_TargetNode Is Nothing Then
                    If Not A_TargetNode.Equals(A_DraggedNode) And TypeOf A_TargetNode.NodeDataElement Is StructureElement Then
                        'Nicht den eigenen Children das Parent auf die Kindknoten ziehen
                        If TypeOf A_DraggedNode.NodeDataElement Is StructureComponent Then
                            ' A component may not be dropped onto one of its own descendants,
                            ' which would cut the subtree off from the tree.
                            If IsParentItSelf(A_TargetNode, A_DraggedNode) Then
                                Exit Sub
                            End If
                        End If
                        'Move the node to the former parents child collection 
                        If TypeOf A_TargetNode.NodeDataElement Is StructurePosition Or e.KeyState = 8 Then
                            Dim A_ParentComponent As StructureComponent = DirectCast(A_TargetNode.NodeDataElement, StructureElement).Parent
                            Dim A_Element As StructureElement = DirectCast(A_DraggedNode.NodeDataElement, StructureElement)

                            ' The element leaves its old parent's list before it is inserted, so
                            ' it is never in two lists. The target index is read from the list
                            ' after that, so the element lands before the target as in the tree.
                            A_Element.Parent.List.Remove(A_Element)
                            A_ParentComponent.Insert(A_ParentComponent.List.IndexOf(A_TargetNode.NodeDataElement), A_Element)
                            A_DraggedNode.Remove()
                            A_TargetNode.Parent.Nodes.Insert(A_TargetNode.Index, A_DraggedNode)
                            If Not A_DraggedNode.Text.Equals(A_Element.Text) Then
                                A_DraggedNode.Text = A_Element.Text
                            End If

                        ElseIf TypeOf A_TargetNode.NodeDataElement Is StructureComponent Then
                            Dim A_ParentComponent As StructureComponent = DirectCast(A_TargetNode.NodeDataElement, StructureComponent)
                            Dim A_Element As StructureElement = DirectCast(A_DraggedNode.NodeDataElement, StructureElement)

                            ' Removing from the old parent's list before adding keeps the element
                            ' in one list only.
                            A_Element.Parent.List.Remove(A_Element)
                            A_ParentComponent.Add(A_Element)


                            A_DraggedNode.Remove()
                            A_TargetNode.Nodes.Add(A_DraggedNode)

                            If Not A_DraggedNode.Text.Equals(A_Element.Text) Then
                                A_DraggedNode.Text = A_Element.Text
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.Messages.ErrorText, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Keeps the selected node's caption equal to the selected element's text.
    ''' </summary>
    Private Sub DataElement_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not _BeforeSelectNode Is Nothing Then
            _BeforeSelectNode.Text = _Data.SelectedElement.Text
        End If
    End Sub


    ''' <summary>
    ''' Any model update rebuilds the tree completely.
    ''' </summary>
    Private Sub Data_Updating(ByVal sender As Object, ByVal e As EventArgs)
        NewTreeView()
    End Sub

    Private Sub Data_PositionHandlingChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Finds the parent node of a newly added element (the positions folder for root children,
    ''' otherwise by search) and appends its node; elements whose parent has no node are not shown.
    ''' </summary>
    Private Sub Data_AddNewElement(ByVal sender As Object, ByVal e As AddNewStructureElementEventArgs)
        Dim A_Node As DataTreeNode = Nothing

        If e.Element.Parent Is _Data.RootComponent Then
            A_Node = AddDataTreeNode(_NodePos, e.Element)
        Else
            Dim A_ParentNode As DataTreeNode = GetDataTreeNode(TreeViewProject.Nodes(0), e.Element.Parent)

            If Not A_ParentNode Is Nothing Then
                A_Node = AddDataTreeNode(A_ParentNode, e.Element)
            End If
        End If

        ' Unless a clipboard insert is running, the new node becomes selected with selection
        ' handlers detached and model events paused, so the change neither runs AfterSelect nor
        ' echoes back from the model; the handlers and the text subscription are then restored by
        ' hand.
        If Not A_Node Is Nothing And Not _IsCopyFromClipBoard Then
            RemoveHandler TreeViewProject.BeforeSelect, AddressOf TreeViewProject_BeforeSelect
            RemoveHandler TreeViewProject.AfterSelect, AddressOf TreeViewProject_AfterSelect
            If Not _Data.SelectedElement Is Nothing Then
                RemoveHandler _Data.SelectedElement.TextEvent.TextChanged, AddressOf DataElement_TextChanged
            End If
            TreeViewProject.SelectedNode = A_Node
            _Data.AllowingSendEvents = False
            _Data.SelectedElement = DirectCast(TreeViewProject.SelectedNode, DataTreeNode).NodeDataElement
            _BeforeSelectNode = DirectCast(TreeViewProject.SelectedNode, DataTreeNode)
            _Data.AllowingSendEvents = True
            AddHandler TreeViewProject.BeforeSelect, AddressOf TreeViewProject_BeforeSelect
            AddHandler TreeViewProject.AfterSelect, AddressOf TreeViewProject_AfterSelect
            AddHandler _Data.SelectedElement.TextEvent.TextChanged, AddressOf DataElement_TextChanged
            SetEnabledTreeViewButtons()
        End If

    End Sub

    ''' <summary>
    ''' Only the positions subtree is searched; the node is rebound to the new element and, with
    ''' status icons on, gets the pair for its status, so status 0 gives 7 and 8.
    ''' </summary>
    Private Sub Data_ElementReplaced(ByVal sender As Object, ByVal e As ElementReplacedEventArgs)
        Dim A_Node As DataTreeNode = GetDataTreeNode(_NodePos, e.OldElement)
        If Not A_Node Is Nothing Then
            A_Node.NodeDataElement = e.NewElement
            If TypeOf e.NewElement Is StructurePosition And _ShowStatusInIcon Then
                A_Node.ImageIndex = 5 + (CType(CType(e.NewElement, StructurePosition).Status, Integer) + 1) * 2
                A_Node.SelectedImageIndex = A_Node.ImageIndex + 1
            End If
        End If

    End Sub

    'Kontext-Menu!
    Private Sub ContextMenuStrip1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' Selects the node under the mouse first, so the menu acts on the clicked node and the
        ' button states read below match it.
        Dim A_Node As TreeNode = TreeViewProject.GetNodeAt(TreeViewProject.PointToClient(System.Windows.Forms.Control.MousePosition))
        If Not A_Node Is Nothing Then
            If Not TreeViewProject.SelectedNode Is A_Node Then
                TreeViewProject.SelectedNode = A_Node
            End If
        End If
        NewComponentToolStripMenuItem.Enabled = TBB_NewComponent.Enabled
        NewPositionToolStripMenuItem.Enabled = TBB_NewPosition.Enabled
        ' Rename is hidden while the model handles positions in CreatePosition mode, otherwise
        ' shown only for positions.
        If _Data.PositionHandling = StructureData.Handling.CreatePosition Then
            EditToolStripMenuItem.Visible = False
        Else
            EditToolStripMenuItem.Visible = TypeOf DirectCast(TreeViewProject.SelectedNode, DataTreeNode).NodeDataElement Is StructurePosition
        End If
        CutToolStripMenuItem.Enabled = TBB_Cut.Enabled
        CopyToolStripMenuItem.Enabled = TBB_Copy.Enabled
        InsertToolStripMenuItem.Enabled = TBB_Insert.Enabled
        DeleteToolStripMenuItem.Enabled = TBB_Delete.Enabled
    End Sub

    ''' <summary>
    ''' Each menu item runs its toolbar button, so menu and toolbar share one code path.
    ''' </summary>
    Private Sub ContextMenu1_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles NewComponentToolStripMenuItem.Click, _
        NewPositionToolStripMenuItem.Click, _
        CutToolStripMenuItem.Click, _
        CopyToolStripMenuItem.Click, _
        InsertToolStripMenuItem.Click, _
        DeleteToolStripMenuItem.Click
        If sender Is NewComponentToolStripMenuItem Then
            ToolBar_Project.PerformClick(TBB_NewComponent)
        ElseIf sender Is NewPositionToolStripMenuItem Then
            ToolBar_Project.PerformClick(TBB_NewPosition)
        ElseIf sender Is CutToolStripMenuItem Then
            ToolBar_Project.PerformClick(TBB_Cut)
        ElseIf sender Is CopyToolStripMenuItem Then
            ToolBar_Project.PerformClick(TBB_Copy)
        ElseIf sender Is InsertToolStripMenuItem Then
            ToolBar_Project.PerformClick(TBB_Insert)
        ElseIf sender Is DeleteToolStripMenuItem Then
            ToolBar_Project.PerformClick(TBB_Delete)
        End If
    End Sub

    ''' <summary>
    ''' Label editing is enabled only for this rename and turned off again in AfterLabelEdit.
    ''' </summary>
    Private Sub mnuConRename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditToolStripMenuItem.Click
        TreeViewProject.LabelEdit = True
        TreeViewProject.SelectedNode.BeginEdit()
    End Sub

    Private Sub TreeViewProject_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeViewProject.AfterLabelEdit
        ' A cancelled edit gives a Nothing label and leaves the element unchanged; an accepted
        ' label is written to the element.
        If Not e.Label Is Nothing And Not TreeViewProject.SelectedNode Is Nothing Then
            DirectCast(TreeViewProject.SelectedNode, DataTreeNode).NodeDataElement.Text = e.Label
        End If
        TreeViewProject.LabelEdit = False
    End Sub

    Private Sub ExpandFrame1_ExpandChanged(ByVal sender As Object, ByVal e As SellaVia.Windows.ExpandChangedEventArgs) Handles ExpandFrame1.ExpandChanged
        Splitter1.Visible = e.Expand
    End Sub
    'Suchfunktion


    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        listboxSearch.Items.Clear()
        If cbSearch.Text.Length > 0 Then
            Me.Cursor = Cursors.WaitCursor
            Try
                For Each nde As TreeNode In _NodePos.Nodes
                    SearchNode(nde, cbSearch.Text)
                Next
                If cbSearch.Items.Contains(cbSearch.Text) = False Then
                    cbSearch.Items.Insert(0, cbSearch.Text)
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, My.Resources.Messages.ErrorText, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Me.Cursor = Cursors.Default
        End If

    End Sub

    Private Sub SearchNode(ByVal node As TreeNode, ByVal pattern As String)
        ' The text is used as a case-insensitive regular expression, so a plain word matches
        ' anywhere in the caption.
        If Regex.Match(node.ToString, pattern, RegexOptions.IgnoreCase).Success Then
            listboxSearch.Items.Add(node)
        End If
        For Each subnode As TreeNode In node.Nodes
            SearchNode(subnode, pattern)
        Next
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        cbSearch.Text = String.Empty
        listboxSearch.Items.Clear()
    End Sub

    Private Sub listboxSearch_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listboxSearch.SelectedIndexChanged
        ' Picking a result selects its node in the tree.
        TreeViewProject.SelectedNode = DirectCast(listboxSearch.SelectedItem, TreeNode)

    End Sub

    ''' <summary>
    ''' Reloads captions from the resources for the current UI culture and rebuilds the tree with
    ''' them. Tooltips and menu texts are read from this form's resources under the designer keys,
    ''' "&lt;control name&gt;.Text" for the menu items.
    ''' </summary>
    Public Sub UpdateCulture()
        _NodeTexts(0) = My.Resources.Resources.Projectfolder
        _NodeTexts(1) = My.Resources.Resources.Project
        _NodeTexts(2) = My.Resources.Resources.Positions
        _msg(0) = My.Resources.Resources.DoYouWantToDeleteThisItem
        ExpandFrame1.HeaderText = My.Resources.Resources.Search
        NewTreeView()

        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(Me.[GetType]())
        Me.TBB_NewComponent.ToolTipText = resources.GetString("TBB_NewComponent.ToolTipText")
        Me.TBB_NewPosition.ToolTipText = resources.GetString("TBB_NewPosition.ToolTipText")
        Me.TBB_Delete.ToolTipText = resources.GetString("TBB_Delete.ToolTipText")
        Me.TBB_Cut.ToolTipText = resources.GetString("TBB_Cut.ToolTipText")
        Me.TBB_Copy.ToolTipText = resources.GetString("TBB_Copy.ToolTipText")
        Me.TBB_Insert.ToolTipText = resources.GetString("TBB_Insert.ToolTipText")

        For Each menuItm As ToolStripMenuItem In Me.ContextMenuStrip1.Items.OfType(Of ToolStripMenuItem)()
            menuItm.Text = resources.GetString(String.Format("{0}.Text", menuItm.Name))
        Next
    End Sub


End Class
