Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' These tests work on TestData, the sample document and the element classes directly. They use no
''' form except where a message box has to be answered or forms are activated.
''' </summary>
Public Class StructureDataTests

    ''' <summary>
    ''' Walks from the root component by indexes. path must hold at least one index, and every index
    ''' but the last must reach a StructureComponent, or CType throws. In the sample Root(data, 1)
    ''' is Column and Root(data, 0, 1) is Rafter.
    ''' </summary>
    Private Shared Function Root(data As StructureData, ParamArray path As Integer()) As StructureElement
        Dim element As StructureElement = data.RootComponent.List(path(0))
        For Each i In path.Skip(1)
            element = CType(element, StructureComponent).List(i)
        Next
        Return element
    End Function

    Friend Shared Function Texts(component As StructureComponent) As String
        ' Writes components with their children in parentheses and positions by text, so an empty
        ' component prints as "Name()". ExplorerTests.Shown compares the tree against this string.
        Return String.Join(",", component.List.Select(Function(e) If(TypeOf e Is StructureComponent, e.Text & "(" & Texts(CType(e, StructureComponent)) & ")", e.Text)))
    End Function

    <Fact>
    Public Sub Constructor_PicksTheCallersTypes()
        ' A bare TestData already has its root component, project and current component set up,
        ' and new positions use the caller's TestPosition type.
        Dim data As New TestData
        Assert.Same(GetType(TestPosition), data.RootComponent.PositionType)
        Assert.IsType(Of StructureProject)(data.Project)
        Assert.Same(data.RootComponent, data.CurrentComponent)
        Assert.IsType(Of TestPosition)(data.RootComponent.AddPosition())
    End Sub

    <Fact>
    Public Sub Load_ReadsHeaderTreeAndSelectsTheFirstElement()
        Dim readBack As XmlDocument = Nothing
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, TestData.Sample())
        ' ReadAppendXMLString is handed the loaded XmlDocument, which the test only checks for
        ' being non-null.
        Dim data As New TestData With {.ReadAppendXMLString = Sub(doc) readBack = doc}
        data.Load(file)
        ' A successful load leaves ErrorId at 0, selects the first top-level element, sets parents
        ' up to the root component and leaves Changed False.
        Assert.Equal(0, data.ErrorId)
        Assert.Equal("17", data.Project.PrNr)
        Assert.Equal("Hall", data.Project.BP(0))
        Assert.Equal("Roof(Purlin,Rafter),Column", Texts(data.RootComponent))
        Assert.Equal("North", CType(Root(data, 0), StructureComponent).Comment)
        Assert.Same(Root(data, 0), data.SelectedElement)
        Assert.Same(data.RootComponent, Root(data, 0, 1).Parent.Parent)
        Assert.NotNull(readBack)
        Assert.False(data.Changed)
    End Sub

    <Fact>
    Public Sub Load_ManyPositionsOnTasks_KeepsEachText()
        Dim body As New Text.StringBuilder
        Dim expected As New List(Of String)
        ' Sixty entries cycle through three kinds by i Mod 3: a plain position, a position given
        ' "OTHER_CALCULATION" as second argument, and a component holding one position. For
        ' example, i = 5 gives "C5(In5)". The expected list is built in document order, so any
        ' reordering or lost text fails.
        For i = 0 To 59
            Select Case i Mod 3
                Case 0 : body.Append(TestData.PositionXml("P" & i)) : expected.Add("P" & i)
                Case 1 : body.Append(TestData.PositionXml("O" & i, "OTHER_CALCULATION")) : expected.Add("O" & i)
                Case 2 : body.AppendFormat("<{0}><Text value=""C{1}""/>{2}</{0}>", StructureComponent.ComponentTag, i, TestData.PositionXml("In" & i)) : expected.Add("C" & i & "(In" & i & ")")
            End Select
        Next
        Dim data = TestData.Loaded("<DOCUMENT><HEADER/><CALCULATION_LIST>" & body.ToString & "</CALCULATION_LIST></DOCUMENT>")
        Assert.Equal(0, data.ErrorId)
        Assert.Equal(String.Join(",", expected), Texts(data.RootComponent))
    End Sub

    <Fact>
    Public Sub Load_BadFile_GivesError100WithoutABox()
        ' The document breaks off after an opened HEADER, which gives ErrorId 100 and an empty
        ' root. No Answer wraps the call, so a blocking message box would hang the test.
        Dim data = TestData.Loaded("<DOCUMENT><HEADER>")
        Assert.Equal(100, data.ErrorId)
        Assert.Empty(data.RootComponent.List)
        ' A good load afterwards resets ErrorId to 0.
        data.Load(TestData.Loaded().FileName)
        Assert.Equal(0, data.ErrorId)
    End Sub

    <Fact>
    Public Sub Save_WritesHeaderListAndAppendedXml()
        Dim data = TestData.Loaded()
        ' AppendXMLString output lands directly under DOCUMENT and HeaderAppendXMLString output
        ' inside HEADER, where the queries below read them.
        data.AppendXMLString = Function() "<EXTRA a='1'/>"
        data.HeaderAppendXMLString = Function() "<HEAD_EXTRA/>"
        ' Renaming an element sets Changed, and a successful save clears it.
        Root(data, 1).Text = "Post"
        Assert.True(data.Changed)
        Dim file = Path.GetTempFileName()
        data.Save(file)
        Assert.False(data.Changed)
        ' a save that fails leaves the work unsaved
        Root(data, 1).Text = "Beam"
        ' The target path lies below an existing file, so the save fails. Answer dismisses the
        ' error box with OK, Changed stays True, and the file keeps the first save with "Post".
        ExplorerTests.Answer(DialogResult.OK, Sub() data.Save(Path.Combine(file, "below a file.xml")))
        Assert.True(data.Changed)
        Dim doc As New XmlDocument
        doc.Load(file)
        Assert.Equal(1, doc.SelectSingleNode("/DOCUMENT/HEADER/Version").Attributes.Count)
        Assert.Equal("17", doc.SelectSingleNode("/DOCUMENT/HEADER/Project/PrNr/@value").Value)
        Assert.NotNull(doc.SelectSingleNode("/DOCUMENT/HEADER/HEAD_EXTRA"))
        Assert.Equal("1", doc.SelectSingleNode("/DOCUMENT/EXTRA/@a").Value)
        Dim list = doc.SelectSingleNode("/DOCUMENT/CALCULATION_LIST")
        ' The list keeps the top-level order: Roof under the component tag first, Column under the
        ' position tag second.
        Assert.Equal({StructureComponent.ComponentTag, StructurePosition.PositionTag}, list.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name))
        Assert.Equal("Post", list.ChildNodes(1).SelectSingleNode("Text/@value").Value)
    End Sub

    <Fact>
    Public Sub SaveThenLoad_GivesTheSameDocument()
        Dim data = TestData.Loaded()
        ' The text holds both quote kinds, angle brackets and an ampersand. The round trip checks
        ' that each comes back unchanged in a project address, an element text, a component
        ' comment and a position value.
        Const odd As String = "He said ""it's <5> & 'more'"""
        data.Project.Adr(1) = odd
        Root(data, 0, 0).Text = odd
        CType(Root(data, 0), StructureComponent).Comment = odd
        CType(Root(data, 1), TestPosition).Value = "v&<'"
        Dim file = Path.GetTempFileName()
        data.Save(file)

        Dim copy As New TestData
        copy.Load(file)
        Assert.Equal(0, copy.ErrorId)
        ' A fresh TestData reads the saved file back into the same tree and the same field values.
        Assert.Equal(Texts(data.RootComponent), Texts(copy.RootComponent))
        Assert.Equal(odd, copy.Project.Adr(1))
        Assert.Equal("Hall", copy.Project.BP(0))
        Assert.Equal(odd, CType(Root(copy, 0), StructureComponent).Comment)
        Assert.Equal("v&<'", CType(Root(copy, 1), TestPosition).Value)
    End Sub

    <Fact>
    Public Sub SaveUnderAnotherProductName_WritesPositionsUnderItsTag()
        ' PositionTag is shared. The Finally puts the old tag back whatever this save leaves in
        ' it, so later tests see the usual tag.
        Dim tag = StructurePosition.PositionTag
        Try
            Dim data = TestData.Loaded()
            Dim inner = CType(Root(data, 0), StructureComponent).AddComponent()
            inner.Text = "Ridge"
            inner.AddPosition().Text = "Tile"
            Dim file = Path.GetTempFileName()
            data.Save("OtherCalc", file)
            Dim doc As New XmlDocument
            doc.Load(file)
            ' Purlin, Rafter, Tile and Column make four positions, all written under
            ' OtherCalc_CALCULATION and none under the old tag. A fresh TestData still reads the
            ' file back, nested Ridge(Tile) included.
            Assert.Equal(4, doc.SelectNodes("//OtherCalc_CALCULATION").Count)
            Assert.Equal(0, doc.SelectNodes("//" & tag).Count)
            Dim copy As New TestData
            copy.Load(file)
            Assert.Equal("Roof(Purlin,Rafter,Ridge(Tile)),Column", Texts(copy.RootComponent))
        Finally
            StructurePosition.PositionTag = tag
        End Try
    End Sub

    <Fact>
    Public Sub Import_GivesADetachedComponent()
        Dim data As New TestData With {.FileName = "Own.xml"}
        ' Import reads another file into a new component without changing the data's FileName,
        ' ErrorId or own list. The component has no parent, and its positions are of the caller's
        ' TestPosition type.
        Dim imported = data.Import(TestData.Loaded().FileName)
        Assert.Equal(0, data.ErrorId)
        Assert.Equal("Own.xml", data.FileName)
        Assert.Equal("Roof(Purlin,Rafter),Column", Texts(imported))
        Assert.Empty(data.RootComponent.List)
        Assert.Null(imported.Parent)
        Assert.IsType(Of TestPosition)(imported.List(1))
    End Sub

    <Fact>
    Public Sub GetDataXML_WrapsOnePositionOrComponent()
        Dim data = TestData.Loaded()
        CType(Root(data, 1), TestPosition).Value = "42"
        Dim doc As New XmlDocument
        ' GetDataXML wraps a single element, position or component, in a full DOCUMENT with the
        ' project HEADER and a CALCULATION_LIST holding just that element.
        doc.LoadXml(data.GetDataXML(CType(Root(data, 1), IDataXMLValues)))
        Assert.Equal("42", doc.SelectSingleNode("/DOCUMENT/CALCULATION_LIST/" & StructurePosition.PositionTag & "/Value/@value").Value)
        Assert.Equal("17", doc.SelectSingleNode("/DOCUMENT/HEADER/Project/PrNr/@value").Value)
        doc.LoadXml(data.GetDataXML(CType(Root(data, 0), IDataXMLValues)))
        Assert.NotNull(doc.SelectSingleNode("/DOCUMENT/CALCULATION_LIST/" & StructureComponent.ComponentTag))
    End Sub

    <Fact>
    Public Sub Load_ConvertsOtherFormats()
        Dim converter As New LineConverter
        Dim data As New TestData With {.DefaultFileExtension = "xml"}
        ' Converters are registered by upper-case extension without the dot. The test expects each
        ' line of the text file to become a top-level element.
        data.FileConverterList.Add("TXT", converter)
        Dim file = Path.ChangeExtension(Path.GetTempFileName(), ".txt")
        IO.File.WriteAllLines(file, {"Beam", "Slab"})
        data.Load(file)
        Assert.Equal(0, data.ErrorId)
        Assert.Equal("Beam,Slab", Texts(data.RootComponent))

        ' a file of the default extension that is no XML goes to its registered converter
        data.FileConverterList.Add("XML", converter)
        Dim xmlFile = Path.ChangeExtension(file, ".xml")
        IO.File.WriteAllLines(xmlFile, {"Wall"})
        data.Load(xmlFile)
        Assert.Equal("Wall", Texts(data.RootComponent))

        ' GetFileConverter hands out a converter for what a converter made, so conversions chain
        data.Converter = New LineConverter
        ' FixedConverter ignores the file and yields "<OLD/>", so the text "Roof", which only the
        ' file holds, has to come from a LineConverter taking over the conversion.
        data.FileConverterList("TXT") = New FixedConverter("<OLD/>")
        IO.File.WriteAllLines(file, {"Roof"})
        data.Load(file)
        Assert.Equal("Roof", Texts(data.RootComponent))
    End Sub

    ''' <summary>Turns any file into the same document.</summary>
    Private Class FixedConverter
        Implements IFileXMLConverter
        Private ReadOnly _Xml As String
        Public Sub New(xml As String)
            _Xml = xml
        End Sub
        Public ReadOnly Property OuterXml As String Implements IFileXMLConverter.OuterXml
            Get
                Return _Xml
            End Get
        End Property
        ''' <summary>
        ''' fileName is never read and the result is always True, so OuterXml alone decides what the
        ''' data receives.
        ''' </summary>
        Public Function Load(fileName As String) As Boolean Implements IFileXMLConverter.Load
            Return True
        End Function
    End Class

    <Fact>
    Public Sub Restoration_SavesUnderTheRestorationFolderAndLoadsBack()
        Dim data = TestData.Loaded()
        Dim job = Path.Combine(Path.GetTempPath(), "Job.xml")
        data.FileName = job
        Root(data, 1).Text = "Post"
        ' SaveRestoration writes "~" plus the file name into the restoration folder. A separately
        ' created TestData lists that file too, so the folder does not depend on the instance.
        data.SaveRestoration()
        ' the user's file and unsaved state stay the document's
        Assert.Equal(job, data.FileName)
        Assert.True(data.Changed)
        Dim restoration = New TestData().RestorationFiles.Single(Function(f) f.Name = "~Job.xml").FullName

        Dim restored As New TestData
        ' Loading a restoration deletes the file, leaves FileName empty and marks the document
        ' changed, so the restored work still counts as unsaved.
        restored.LoadRestoration(restoration)
        Assert.Equal("Roof(Purlin,Rafter),Post", Texts(restored.RootComponent))
        Assert.False(IO.File.Exists(restoration))
        Assert.Equal(String.Empty, restored.FileName)
        Assert.True(restored.Changed)

        ' a restoration file that fails to load is kept and marks nothing changed
        IO.File.WriteAllText(restoration, "<DOCUMENT><HEADER>")
        ' MessageBoxHide keeps the failed load from opening a box. The damaged file stays, ErrorId
        ' is 100 and Changed stays False, so the test deletes the file by hand.
        restored = New TestData With {.MessageBoxHide = True}
        restored.LoadRestoration(restoration)
        Assert.Equal(100, restored.ErrorId)
        Assert.True(IO.File.Exists(restoration))
        Assert.False(restored.Changed)
        IO.File.Delete(restoration)
    End Sub

    <Fact>
    Public Sub CopyAndPaste_AddsIndependentDeepCopies()
        Dim data = TestData.Loaded()
        Dim changedTexts As Integer
        ' The handler on the original Roof counts text changes. It ends at 1 because the renames
        ' of the pasted and added copies below do not reach it.
        AddHandler Root(data, 0).TextEvent.TextChanged, Sub() changedTexts += 1
        ' CreateClone copies the selected Roof at once, so renaming the original afterwards leaves
        ' CopyElement as "Roof".
        data.CreateClone()
        Root(data, 0).Text = "Changed later"
        Assert.Equal("Roof", data.CopyElement.Text)

        data.SelectedElement = Root(data, 1)
        ' With Column selected, the copy is inserted before it at index 1. Its parent and its
        ' children's parents point at the new nodes.
        Dim pasted = data.InsertCopyAtCurrentElement()
        Assert.Same(pasted, Root(data, 1))
        Assert.Equal("Changed later(Purlin,Rafter),Roof(Purlin,Rafter),Column", Texts(data.RootComponent))
        Assert.Same(data.RootComponent, pasted.Parent)
        Assert.Same(pasted, Root(data, 1, 0).Parent)

        data.SelectedElement = Root(data, 0)
        ' With Roof selected, the copy is added inside Roof at the end. Both copies are
        ' independent, so renaming one or its child touches neither the other nor the original.
        Dim added = data.AddCopyAtCurrentComponent()
        Assert.Same(added, Root(data, 0, 2))
        added.Text = "Second copy"
        CType(pasted, StructureComponent).List(0).Text = "Copied purlin"
        Assert.Equal("Changed later(Purlin,Rafter,Second copy(Purlin,Rafter)),Roof(Copied purlin,Rafter),Column", Texts(data.RootComponent))
        Assert.Equal(1, changedTexts)
    End Sub

    <Fact>
    Public Sub AddElement_AddsToTheCurrentComponentAndTellsListeners()
        Dim data = TestData.Loaded()
        Dim added As AddNewStructureElementEventArgs = Nothing
        AddHandler data.AddNewElement, Sub(s, e) added = e
        ' Rafter is selected, so the current component is Roof and the added element lands at
        ' Roof's end.
        data.SelectedElement = Root(data, 0, 1)
        Dim template As New TestPosition With {.Text = "Template"}
        Dim element = data.AddElement(template, False)
        Assert.Same(element, added.Element)
        Assert.False(added.DoSelect)
        ' AddElement adds a copy, not the template itself, and hands it to AddNewElement with the
        ' DoSelect value given.
        Assert.NotSame(template, element)
        Assert.Same(Root(data, 0, 2), element)
        ' An element that is neither position nor component is not added, and Nothing comes back.
        Assert.Null(data.AddElement(New OtherElement))
    End Sub

    <Serializable()>
    Private Class OtherElement
        Inherits StructureElement
    End Class

    <Fact>
    Public Sub StructureComponent_AddsPositionsAndComponents()
        Dim data As New TestData
        Dim root = data.RootComponent
        Dim component = root.AddComponent()
        ' A new component takes the shared default text and inherits the root's position type.
        Assert.Equal(StructureComponent.DefaulText, component.Text)
        Assert.Same(GetType(TestPosition), component.PositionType)
        Assert.Equal("New position", component.AddPosition().Text)
        ' A type that is not a position gives Nothing.
        Assert.Null(component.AddPosition(GetType(String)))
        Try
            ' SpecificationForNewPosition is shared. New positions copy its values but are
            ' separate objects, and the Finally resets it for later tests.
            StructureComponent.SpecificationForNewPosition = New TestPosition With {.Value = "spec"}
            Dim fromSpecification = CType(root.AddPosition(), TestPosition)
            Assert.Equal("spec", fromSpecification.Value)
            Assert.NotSame(StructureComponent.SpecificationForNewPosition, fromSpecification)
        Finally
            StructureComponent.SpecificationForNewPosition = Nothing
        End Try
        Dim outside As New StructureComponent With {.Text = "Outside"}
        outside.Add(New TestPosition With {.Text = "Inner"})
        ' AddComponent with an outside component adds a copy whose children point at the copy as
        ' parent.
        Dim cloned = root.AddComponent(outside)
        Assert.Same(cloned, cloned.List(0).Parent)
        Dim first As New TestPosition With {.Text = "First"}
        root.Insert(0, first)
        Assert.Same(root, first.Parent)
        ' Trace: the new component, the position from the specification and the Outside copy were
        ' appended in that order, and First then went in at index 0.
        Assert.Equal("First,New component(New position),New position,Outside(Inner)", Texts(root))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheElementFromItsParent()
        Dim data = TestData.Loaded()
        ' DeleteElement removes a given element. DeleteCurrentElement removes the selected one and
        ' sets Changed again after it was cleared.
        data.DeleteElement(Root(data, 0, 0))
        Assert.Equal("Roof(Rafter),Column", Texts(data.RootComponent))
        data.SelectedElement = Root(data, 1)
        data.Changed = False
        data.DeleteCurrentElement()
        Assert.Equal("Roof(Rafter)", Texts(data.RootComponent))
        Assert.True(data.Changed)
    End Sub

    <Fact>
    Public Sub ReplaceElement_KeepsTheIndexAndMovesTheSelection()
        Dim data = TestData.Loaded()
        Dim replaced As ElementReplacedEventArgs = Nothing
        AddHandler data.ElementReplaced, Sub(s, e) replaced = e
        Dim old = Root(data, 0, 0)
        data.SelectedElement = old
        ' The replacement takes Purlin's index inside Roof and becomes the selection, and
        ' ElementReplaced reports the old and the new element.
        Dim result = data.ReplaceElement(old, New TestPosition With {.Text = "Beam"})
        Assert.Equal("Roof(Beam,Rafter),Column", Texts(data.RootComponent))
        Assert.Same(result, data.SelectedElement)
        Assert.Same(old, replaced.OldElement)
        Assert.Same(result, replaced.NewElement)
    End Sub

    <Fact>
    Public Sub Selection_FollowsTheElementUnlessVetoed()
        Dim data = TestData.Loaded()
        Dim log As New List(Of String)
        Dim veto As Boolean
        ' The handler vetoes by setting Handled when veto is on and the arguments are
        ' HandledEventArgs.
        AddHandler data.SelectedElementChanging, Sub(s, e)
                                                     log.Add("changing")
                                                     If veto AndAlso TypeOf e Is HandledEventArgs Then CType(e, HandledEventArgs).Handled = True
                                                 End Sub
        AddHandler data.SelectedElementChanged, Sub() log.Add("changed")
        AddHandler data.SelectedElementTypeChanged, Sub() log.Add("type")
        AddHandler data.PropertyChanged, Sub(s, e) log.Add(e.PropertyName)
        AddHandler data.Updating, Sub() log.Add("update")
        AddHandler data.PositionHandlingChanged, Sub() log.Add("handling")

        data.SelectedElement = Root(data, 0, 1)
        Assert.Same(Root(data, 0), data.CurrentComponent)
        ' The selection moves from the component Roof to the position Rafter, and the log shows
        ' changing, type, changed in that order.
        Assert.Equal({"changing", "type", "changed"}, log)
        log.Clear()
        Root(data, 0, 1).Text = "Renamed"
        Root(data, 1).Text = "Not selected"
        ' Renaming the selected element raises PropertyChanged named after its type plus
        ' ".TextChanged". Renaming another element logs nothing.
        Assert.Equal({GetType(TestPosition).ToString & ".TextChanged"}, log)

        veto = True
        log.Clear()
        ' With the veto on, the selection and current component stay as they were, and only
        ' changing events are logged, Restore's included.
        data.SelectedElement = Root(data, 1)
        Assert.Same(Root(data, 0, 1), data.SelectedElement)
        Assert.Same(Root(data, 0), data.CurrentComponent)
        data.Restore()
        Assert.Equal({"changing", "changing"}, log)
        veto = False

        log.Clear()
        ' The four calls together log six entries, and the asserted list fixes their order.
        data.Restore()
        data.Refresh()
        data.Update()
        data.PositionHandling = StructureData.Handling.CreatePosition
        Assert.Equal({"changing", "changed", "changing", "update", "handling", "changed"}, log)
        ' Clearing the selection makes the root current. SetCurrentComponentToRoot does the same
        ' with Roof selected.
        data.SelectedElement = Nothing
        Assert.Same(data.RootComponent, data.CurrentComponent)
        data.SelectedElement = Root(data, 0)
        data.SetCurrentComponentToRoot()
        Assert.Same(data.RootComponent, data.CurrentComponent)
    End Sub

    <Fact>
    Public Sub CurrentComponentContains_FindsADirectChildByText()
        Dim data = TestData.Loaded()
        ' CurrentComponentContains looks only at direct children of the current component. With no
        ' selection that is the root, which holds Column but not the nested Purlin. With Purlin
        ' selected it is Roof, which holds Rafter.
        data.SelectedElement = Nothing
        Assert.Same(Root(data, 1), data.CurrentComponentContains("Column"))
        Assert.Null(data.CurrentComponentContains("Purlin"))
        data.SelectedElement = Root(data, 0, 0)
        Assert.Same(Root(data, 0, 1), data.CurrentComponentContains("Rafter"))
    End Sub

    <Fact>
    Public Sub ActivateForm_SendsSelectionEventsToTheActiveFormOnly()
        Dim data = TestData.Loaded()
        Using first As New TestDataForm, second As New TestDataForm
            ' Activating a form shows it and hides the one before. Selection events then go to the
            ' active form alone, so the first form's counts stay at 1 after the switch.
            data.ActivateForm(first)
            Assert.True(first.Visible)
            data.SelectedElement = Root(data, 1)
            Assert.Equal(1, first.Changed)
            data.ActivateForm(second)
            Assert.False(first.Visible)
            Assert.True(second.Visible)
            data.SelectedElement = Root(data, 0)
            Assert.Equal({1, 1, 1, 1}, {first.Changing, first.Changed, second.Changing, second.Changed})
            ' no form, then the one shown before: it is shown and sent the events again
            data.ActivateForm(Nothing)
            Assert.False(second.Visible)
            data.ActivateForm(second)
            Assert.True(second.Visible)
            data.SelectedElement = Root(data, 1)
            Assert.Equal(2, second.Changed)
        End Using
    End Sub

    <Fact>
    Public Sub Clear_EmptiesTheDocument()
        Dim data = TestData.Loaded()
        Dim updates As Integer
        AddHandler data.Updating, Sub() updates += 1
        data.SelectedElement = Root(data, 0)
        ' Clear empties the list and the project fields, makes the root current, clears Changed
        ' and raises Updating once.
        data.Clear()
        Assert.Empty(data.RootComponent.List)
        Assert.Equal("", data.Project.PrNr)
        Assert.Same(data.RootComponent, data.CurrentComponent)
        Assert.False(data.Changed)
        Assert.Equal(1, updates)
    End Sub

    <Fact>
    Public Sub StructureProject_RaisesProjectChangedAndRoundTripsItsXml()
        Dim project As New StructureProject
        Dim changes As Integer
        ' ProjectChanged is raised only for a real change, so setting PrNr to "9" twice counts
        ' once, leaving three changes.
        AddHandler project.ProjectChanged, Sub() changes += 1
        project.BP(2) = "Site"
        project.Adr(0) = "Owner"
        project.PrNr = "9"
        project.PrNr = "9"
        Assert.Equal(3, changes)
        ' BP takes indexes 0 to 2 and Adr 0 to 1. Reading beyond gives an error text rather than
        ' an exception.
        Assert.Equal("Error: Index > UpperBound", project.BP(3))
        Assert.Equal("Error: Index > UpperBound", project.Adr(2))

        Dim doc As New XmlDocument
        ' GetXML is parsed back and loaded into a new project, which gets the set values and
        ' blanks for the rest. SetXMLValues with Nothing clears them again.
        doc.LoadXml(project.GetXML().Replace("'", """"))
        Dim copy As New StructureProject
        copy.Load(doc.DocumentElement)
        Assert.Equal({"", "", "Site", "Owner", "", "9"}, {copy.BP(0), copy.BP(1), copy.BP(2), copy.Adr(0), copy.Adr(1), copy.PrNr})
        copy.SetXMLValues(Nothing)
        Assert.Equal("", copy.BP(2))
    End Sub

    <Fact>
    Public Sub StructurePosition_WritesItsUsersValues()
        Dim position As New TestPosition With {.Text = "Beam", .User = New TestUser}
        Dim doc As New XmlDocument
        doc.LoadXml(position.GetXML().Replace("'", """"))
        ' GetXML writes Text, then the user's RegID, then Value. The clone keeps the user, so its
        ' RegID is still "R-1".
        Assert.Equal({"Text", "RegID", "Value"}, doc.DocumentElement.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name))
        Assert.Equal("R-1", doc.SelectSingleNode("//RegID/@value").Value)
        Assert.Equal("R-1", CType(position.Clone(), TestPosition).User.RegID)
    End Sub
End Class
