Imports System.Reflection

''' <summary>
''' Each test drives a frmProjectExplorer through its toolbar buttons, menu items and tree, then
''' checks the result through Shown, which compares the tree below the positions folder with the
''' document model.
''' </summary>
Public Class ExplorerTests

    ''' <summary>
    ''' Displays the given document, or a freshly loaded sample when none is given. Most tests
    ''' dispose the form through Using, while the closing test disposes it through Close with
    ''' DoClose set.
    ''' </summary>
    Private Shared Function Open(Optional data As StructureData = Nothing) As frmProjectExplorer
        Dim form As New frmProjectExplorer
        form.Display(If(data, TestData.Loaded()))
        Return form
    End Function

    ''' <summary>A node below the positions folder, by indexes.</summary>
    Private Shared Function Node(form As frmProjectExplorer, ParamArray path As Integer()) As TreeNode
        ' The first root node is the project folder, whose children are the project node (index 0)
        ' and the positions folder (index 1). With no indexes the positions folder itself comes
        ' back, and in the sample Node(form, 0, 1) is Rafter under Roof.
        Dim result As TreeNode = form.TreeViewProject.Nodes(0).Nodes(1)
        For Each i In path
            result = result.Nodes(i)
        Next
        Return result
    End Function

    Private Shared Function Texts(nodes As TreeNodeCollection) As String
        ' Writes nodes as a comma list with children in parentheses. A node with image index 3,
        ' which the tests expect on component nodes, also gets parentheses when empty, so a new
        ' component prints as "New component()" while a childless position prints as its bare
        ' text.
        Return String.Join(",", nodes.Cast(Of TreeNode).Select(Function(n) If(n.Nodes.Count > 0 OrElse n.ImageIndex = 3, n.Text & "(" & Texts(n.Nodes) & ")", n.Text)))
    End Function

    ''' <summary>The tree below the positions folder and the model, which must agree.</summary>
    Private Shared Function Shown(form As frmProjectExplorer) As String
        ' StructureDataTests.Texts builds the same string from the model by element type, so every
        ' Shown call also fails when tree and document drift apart. The returned string is then
        ' what the caller compares.
        Assert.Equal(StructureDataTests.Texts(form.Data.RootComponent), Texts(Node(form).Nodes))
        Return Texts(Node(form).Nodes)
    End Function

    Private Shared Function ElementOf(node As TreeNode) As DataElement
        ' Reads the NodeDataElement property through reflection from the node's runtime type. A
        ' node type without that property makes GetProperty return Nothing, and the call then
        ' throws.
        Return CType(node.GetType().GetProperty("NodeDataElement").GetValue(node), DataElement)
    End Function

    Private Shared Sub Invoke(target As Object, name As String, ParamArray args As Object())
        ' Finds an instance method by name, public or not, so protected handlers such as
        ' OnAfterLabelEdit, OnDragDrop and OnDoubleClick can be called without real input. An
        ' overloaded name makes GetMethod throw AmbiguousMatchException.
        Dim method = target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        method.Invoke(target, args)
    End Sub

    ''' <summary>Runs the action and answers the message box it opens.</summary>
    Friend Shared Sub Answer(result As DialogResult, action As Action)
        Dim answered As Boolean
        ' The Windows Forms timer ticks through the message loop that a modal ShowDialog runs, so
        ' its handler still gets called while action is blocked inside the dialog. Disposing it at
        ' End Using stops further ticks.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       ' Every modal form open at the tick gets the result, and
                                       ' setting DialogResult on a modal form closes it and ends
                                       ' its ShowDialog with that value. ToList takes a snapshot
                                       ' of the forms before the loop.
                                       For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                                           answered = True
                                           box.DialogResult = result
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        ' answered is set only when a tick found a modal form, so an action that opened no dialog
        ' fails here.
        Assert.True(answered)
    End Sub

    <Fact>
    Public Sub Display_ShowsTheDocumentAndFollowsItsUpdates()
        Dim data = TestData.Loaded()
        Using form = Open(data)
            Assert.True(form.Visible)
            Assert.Equal("Project folder(Project,Positions(Roof(Purlin,Rafter),Column))", Texts(form.TreeViewProject.Nodes))
            ' After Display the first top-level element, Roof, is selected in the tree and in the
            ' model alike.
            Assert.Same(data.RootComponent.List(0), ElementOf(form.TreeViewProject.SelectedNode))
            ' Adding straight to the component leaves the tree as it was, and only the refresh
            ' button makes Beam appear.
            data.RootComponent.Add(New TestPosition With {.Text = "Beam"})
            Assert.Equal("Roof(Purlin,Rafter),Column", Texts(Node(form).Nodes))
            form.ToolBar_Project.PerformClick(form.TBB_TreeViewRefresh)
            Assert.Equal("Roof(Purlin,Rafter),Column,Beam", Shown(form))
            ' Removing through List.RemoveAt goes past the component, and the call to data.Update
            ' is what brings the tree back in line.
            data.RootComponent.List.RemoveAt(2)
            data.Update()
            Assert.Equal("Roof(Purlin,Rafter),Column", Shown(form))
            ' Loading another sample into the same data object redraws the tree without a second
            ' Display.
            data.Load(TestData.Loaded(TestData.Sample("Wall")).FileName)
            Assert.Equal("Wall(Purlin,Rafter),Column", Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub NewComponentAndPosition_GoToTheSelectedNode()
        Using form = Open()
            ' Trace: with the positions folder selected, the new component goes to the end of the
            ' top level. With Rafter selected, the new position goes to the end of Roof. With Roof
            ' selected, both menu items add into Roof, so the second new position lands in Roof
            ' after the new component, not inside it.
            form.TreeViewProject.SelectedNode = Node(form)
            form.ToolBar_Project.PerformClick(form.TBB_NewComponent)
            form.TreeViewProject.SelectedNode = Node(form, 0, 1)
            form.ToolBar_Project.PerformClick(form.TBB_NewPosition)
            form.TreeViewProject.SelectedNode = Node(form, 0)
            form.NewComponentToolStripMenuItem.PerformClick()
            form.NewPositionToolStripMenuItem.PerformClick()
            Assert.Equal("Roof(Purlin,Rafter,New position,New component(),New position),Column,New component()", Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_AsksFirst()
        Using form = Open()
            ' Answer closes the confirmation. No leaves Purlin in place, and Yes removes it.
            form.TreeViewProject.SelectedNode = Node(form, 0, 0)
            Answer(DialogResult.No, Sub() form.ToolBar_Project.PerformClick(form.TBB_Delete))
            Assert.Equal("Roof(Purlin,Rafter),Column", Shown(form))
            Answer(DialogResult.Yes, Sub() form.DeleteToolStripMenuItem.PerformClick())
            Assert.Equal("Roof(Rafter),Column", Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub CutCopyAndPaste_MoveAndCopyElements()
        Using form = Open()
            form.TreeViewProject.SelectedNode = Node(form, 0, 0)
            ' Copying enables Insert. With a position selected, Insert puts the copy before it at
            ' the same level, so Purlin lands between Roof and Column.
            form.ToolBar_Project.PerformClick(form.TBB_Copy)
            Assert.True(form.TBB_Insert.Enabled)
            form.TreeViewProject.SelectedNode = Node(form, 1)
            form.ToolBar_Project.PerformClick(form.TBB_Insert)
            Assert.Equal("Roof(Purlin,Rafter),Purlin,Column", Shown(form))
            form.TreeViewProject.SelectedNode = Node(form, 0)
            ' Cut removes Roof at once. Pasting with Column selected then brings Roof back before
            ' Column.
            form.CutToolStripMenuItem.PerformClick()
            Assert.Equal("Purlin,Column", Shown(form))
            form.TreeViewProject.SelectedNode = Node(form, 1)
            form.InsertToolStripMenuItem.PerformClick()
            Assert.Equal("Purlin,Roof(Purlin,Rafter),Column", Shown(form))
            form.TreeViewProject.SelectedNode = Node(form, 1)
            ' With a component selected, Insert adds the copy inside it at the end, which is why
            ' the copy of Roof appears as Roof's own last child.
            form.CopyToolStripMenuItem.PerformClick()
            form.InsertToolStripMenuItem.PerformClick()
            Assert.Equal("Purlin,Roof(Purlin,Rafter,Roof(Purlin,Rafter)),Column", Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub Paste_WithNoElementSelected_GoesToTheTopLevel()
        Using form = Open()
            form.TreeViewProject.SelectedNode = Node(form, 0, 1)
            form.ToolBar_Project.PerformClick(form.TBB_Copy)
            ' With the positions folder selected, the paste goes to the end of the top level. The
            ' NotSame check below shows that each paste makes its own copy.
            form.TreeViewProject.SelectedNode = Node(form)
            form.ToolBar_Project.PerformClick(form.TBB_Insert)
            form.ToolBar_Project.PerformClick(form.TBB_Insert)
            Assert.Equal("Roof(Purlin,Rafter),Column,Rafter,Rafter", Shown(form))
            Assert.NotSame(form.Data.RootComponent.List(2), form.Data.RootComponent.List(3))
        End Using
    End Sub

    <Fact>
    Public Sub Rename_SetsTheTextAndTheNodeFollowsIt()
        Using form = Open()
            form.TreeViewProject.SelectedNode = Node(form, 1)
            ' The Edit menu item turns LabelEdit on. Calling OnAfterLabelEdit with "Post" stands
            ' in for the user finishing the edit, after which LabelEdit is off again and the new
            ' text is in the model.
            form.EditToolStripMenuItem.PerformClick()
            Assert.True(form.TreeViewProject.LabelEdit)
            Invoke(form.TreeViewProject, "OnAfterLabelEdit", New NodeLabelEditEventArgs(Node(form, 1), "Post"))
            Assert.False(form.TreeViewProject.LabelEdit)
            Assert.Equal("Roof(Purlin,Rafter),Post", Shown(form))
            ' Changing the text in the model, not in the tree, also updates the node.
            form.Data.SelectedElement.Text = "Pillar"
            Assert.Equal("Roof(Purlin,Rafter),Pillar", Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub DragAndDrop_MovesBeforeAPositionOrIntoAComponent()
        Using form = Open()
            Dim drop = Sub(dragged As TreeNode, target As TreeNode)
                           ' DragEventArgs carries screen coordinates, so a point 2 pixels inside
                           ' the target's bounds is converted with PointToScreen. The DataObject
                           ' holds the dragged TreeNode itself.
                           Dim point = form.TreeViewProject.PointToScreen(New Point(target.Bounds.X + 2, target.Bounds.Y + 2))
                           Invoke(form.TreeViewProject, "OnDragDrop", New DragEventArgs(New DataObject(dragged), 0, point.X, point.Y, DragDropEffects.Move, DragDropEffects.Move))
                       End Sub
            ' Dropping Column on the position Rafter puts it before Rafter inside Roof. Dropping
            ' Purlin on the component Roof appends it to Roof.
            drop(Node(form, 1), Node(form, 0, 1))
            Assert.Equal("Roof(Purlin,Column,Rafter)", Shown(form))
            drop(Node(form, 0, 0), Node(form, 0))
            Assert.Equal("Roof(Column,Rafter,Purlin)", Shown(form))
            ' Dropping Roof on its own child Purlin changes nothing.
            drop(Node(form, 0), Node(form, 0, 2))
            Assert.Equal("Roof(Column,Rafter,Purlin)", Shown(form))
            ' onto a later position under the same component
            drop(Node(form, 0, 0), Node(form, 0, 2))
            ' Trace: Column leaves index 0, so Purlin shifts from 2 to 1, and Column goes in
            ' before it, giving Rafter, Column, Purlin.
            Assert.Equal("Roof(Rafter,Column,Purlin)", Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub Search_ListsMatchingNodesAndSelectsTheChosenOne()
        Using form = Open()
            ' Expanding the search frame shows the splitter, and collapsing it at the end hides it
            ' again.
            form.ExpandFrame1.Expand = True
            Assert.True(form.Splitter1.Visible)
            form.cbSearch.Text = "^r"
            form.btnSearch.PerformClick()
            ' The test expects "^r" to match at the start of the text regardless of case, so of
            ' all nodes only Roof and Rafter are listed, in tree order. The term also goes to the
            ' top of the combo box history.
            Assert.Equal({"Roof", "Rafter"}, form.listboxSearch.Items.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal("^r", form.cbSearch.Items(0))
            ' Picking a list entry selects its node and makes the node's component, Roof, current.
            ' btnDelete then empties the list and the search text.
            form.listboxSearch.SelectedIndex = 1
            Assert.Same(Node(form, 0, 1), form.TreeViewProject.SelectedNode)
            Assert.Same(form.Data.RootComponent.List(0), form.Data.CurrentComponent)
            form.btnDelete.PerformClick()
            Assert.Empty(form.listboxSearch.Items)
            Assert.Equal("", form.cbSearch.Text)
            form.ExpandFrame1.Expand = False
            Assert.False(form.Splitter1.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Language_AppliesItsTextsAndUpdateCultureRestoresTheResources()
        Dim file = Path.GetTempFileName()
        ' The language file has one element per key inside a frmProjectExplorer section. The
        ' asserts below map TBB_Delete_TTT to the tooltip, TVNode_Root to the root node,
        ' mnuConRename to EditToolStripMenuItem and lblSearch to the search frame header.
        IO.File.WriteAllText(file, "<Language><frmProjectExplorer><Caption>Explorer</Caption><TBB_Delete_TTT>Loeschen</TBB_Delete_TTT>" &
                             "<TVNode_Root>Ordner</TVNode_Root><mnuConRename>Umbenennen</mnuConRename><NewPosition>Neue Position</NewPosition>" &
                             "<lblSearch>Suche</lblSearch></frmProjectExplorer></Language>")
        Try
            Using form As New frmProjectExplorer
                Dim language As New SellaVia.Language.Language
                form.Language = language
                ' The file is set before Display and the texts are read afterwards. The
                ' NewPosition key also lands in the shared StructurePosition.DefaulText.
                language.FileName = file
                form.Display(TestData.Loaded())
                Assert.Equal({"Explorer", "Loeschen", "Ordner", "Umbenennen", "Suche"},
                             {form.Text, form.TBB_Delete.ToolTipText, form.TreeViewProject.Nodes(0).Text, form.EditToolStripMenuItem.Text, form.ExpandFrame1.HeaderText})
                Assert.Equal("Neue Position", StructurePosition.DefaulText)
                ' UpdateCulture puts back the built-in texts for the controls checked. The window
                ' caption is not checked again.
                form.UpdateCulture()
                Assert.Equal({"Delete", "Project folder", "Rename", "Search"},
                             {form.TBB_Delete.ToolTipText, form.TreeViewProject.Nodes(0).Text, form.EditToolStripMenuItem.Text, form.ExpandFrame1.HeaderText})
            End Using
        Finally
            ' DefaulText of both classes is shared, so it is reset here even on failure, keeping
            ' the translated "Neue Position" out of later tests.
            StructurePosition.DefaulText = ""
            StructureComponent.DefaulText = ""
        End Try
    End Sub

    <Fact>
    Public Sub ImageLists_AreCheckedAndStatusIconsFollowThePositionStatus()
        Dim data = TestData.Loaded()
        ' Column is marked uncalc and Purlin overloaded, while Rafter keeps the status the sample
        ' gives it.
        CType(data.RootComponent.List(1), TestPosition).TestStatus = PositionStatus.uncalc
        CType(CType(data.RootComponent.List(0), StructureComponent).List(0), TestPosition).TestStatus = PositionStatus.overloaded
        Using form = Open(data), images As New ImageList, few As New ImageList
            For i = 1 To 7
                images.Images.Add(New Bitmap(16, 16))
            Next
            few.Images.Add(New Bitmap(16, 16))
            ' A list of one image is refused by both setters, while seven images are accepted. The
            ' toolbar list also gives the menu items their images.
            Assert.ThrowsAny(Of Exception)(Sub() form.TreeViewImageList = few)
            Assert.ThrowsAny(Of Exception)(Sub() form.ToolBarImageList = few)
            form.ToolBarImageList = images
            Assert.Same(images, form.ToolBar_Project.ImageList)
            Assert.NotNull(form.DeleteToolStripMenuItem.Image)
            form.TreeViewImageList = images
            ' The tree's list ends with 13 images, six more than were given.
            Assert.Equal(13, form.TreeViewProject.ImageList.Images.Count)
            form.ShowStatusInIcon = True
            ' The tree is refreshed after ShowStatusInIcon is set and before the indexes are read.
            ' Each position's index follows its status, while the component Roof shows 3.
            form.ToolBar_Project.PerformClick(form.TBB_TreeViewRefresh)
            Assert.Equal({9, 11, 7}, {Node(form, 0, 0).ImageIndex, Node(form, 0, 1).ImageIndex, Node(form, 1).ImageIndex})
            Assert.Equal(3, Node(form, 0).ImageIndex)
        End Using
    End Sub

    <Fact>
    Public Sub Selection_SelectsTheElementAndEnablesTheButtonsThatApply()
        Using form = Open()
            ' Reads the Enabled states in the fixed order New component, New position, Delete,
            ' Copy, Cut, Insert.
            Dim buttons = Function() {form.TBB_NewComponent, form.TBB_NewPosition, form.TBB_Delete, form.TBB_Copy, form.TBB_Cut, form.TBB_Insert}.Select(Function(b) b.Enabled).ToArray()
            form.SetSelectedNode_Project()
            Assert.Same(form.Data.Project, form.Data.SelectedElement)
            Assert.Equal({False, False, False, False, False, False}, buttons())
            ' Selecting the positions entry clears the selected element but still allows creating
            ' components and positions.
            form.SetSelectedNode_Position()
            Assert.Null(form.Data.SelectedElement)
            Assert.Equal({True, True, False, False, False, False}, buttons())
            ' The root folder node enables nothing. With Rafter selected, everything but Insert is
            ' on, since nothing has been copied in this test.
            form.TreeViewProject.SelectedNode = form.TreeViewProject.Nodes(0)
            Assert.Equal({False, False, False, False, False, False}, buttons())
            form.TreeViewProject.SelectedNode = Node(form, 0, 1)
            Assert.Same(form.Data.RootComponent.List(0), form.Data.CurrentComponent)
            Assert.Equal({True, True, True, True, True, False}, buttons())

            Dim restored As Integer
            AddHandler form.Data.SelectedElementChanged, Sub() restored += 1
            ' A double-click on the tree raises SelectedElementChanged exactly once.
            Invoke(form.TreeViewProject, "OnDoubleClick", EventArgs.Empty)
            Assert.Equal(1, restored)
        End Using
    End Sub

    <Fact>
    Public Sub Closing_HidesTheWindowUnlessDoClose()
        Dim form = Open()
        ' Without DoClose, Close only hides the form, so it can be shown again. With DoClose set,
        ' Close disposes it, which is why this test needs no Using.
        form.Close()
        Assert.False(form.Visible)
        Assert.False(form.IsDisposed)
        form.Show()
        form.DoClose = True
        form.Close()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub AddedAndReplacedElements_ShowInTheTree()
        Dim data = TestData.Loaded()
        Using form = Open(data)
            ' AddElement puts Beam into Roof, the component selected after Display, and selects it
            ' in both tree and model.
            data.AddElement(New TestPosition With {.Text = "Beam"})
            Assert.Equal("Roof(Purlin,Rafter,Beam),Column", Shown(form))
            Assert.Same(Node(form, 0, 2), form.TreeViewProject.SelectedNode)
            Assert.Same(data.SelectedElement, ElementOf(Node(form, 0, 2)))
            ' The node at Column's place holds the replacement element afterwards.
            Dim replacement = data.ReplaceElement(CType(data.RootComponent.List(1), StructureElement), New TestPosition With {.Text = "Post"})
            Assert.Same(replacement, ElementOf(Node(form, 1)))
        End Using
    End Sub
End Class
