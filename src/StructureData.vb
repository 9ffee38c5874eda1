' Holds one open document: a project header plus a tree of components and positions under a root
' component, together with the selected element, the component new elements go into, a clipboard
' copy and a dirty flag shared through DataElement.Changed. Selection changes, edits and file
' operations are reported through events, each gated by AllowingSendEvents, and a vetoable
' SelectedElementChanging lets listeners block a selection change. Save builds one XML string
' (HEADER with version, project and optional extra header XML, then CALCULATION_LIST, then
' optional extra XML) and writes it. Load clears the document, reads that layout back (through
' file converters when registered), then hands the whole XmlDocument to the optional reader
' delegates. Restoration copies are written to and collected from a per-executable folder under
' the local application data path.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Globalization

<Serializable()>
Public MustInherit Class StructureData
    Implements INotifyPropertyChanged

    Public Event SelectedElementChanged As SelectedElementChangedHandler
    Public Event SelectedElementTypeChanged As SelectedElementChangedHandler
    ''' <summary>
    ''' Raised in two ways: with EventArgs.Empty by Refresh and Save, and with a HandledEventArgs
    ''' carrying the new and old values by the SelectedElement setter and Restore, where a handler
    ''' that sets Handled cancels the change.
    ''' </summary>
    Public Event SelectedElementChanging As SelectedElementChangedHandler
    Public Event Updating As UpdatingEventHandler
    Public Event PositionHandlingChanged As PositionHandlingChangedEventHandler
    Public Event AddNewElement As AddNewElementEventHandler
    Public Event ElementReplaced As ElementReplacedEventHandler
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Delegate Sub SelectedElementChangedHandler(sender As Object, e As System.EventArgs)
    Public Delegate Sub UpdatingEventHandler(sender As Object, e As System.EventArgs)
    Public Delegate Sub PositionHandlingChangedEventHandler(sender As Object, e As System.EventArgs)
    Public Delegate Sub AddNewElementEventHandler(sender As Object, e As AddNewStructureElementEventArgs)
    Public Delegate Sub ElementReplacedEventHandler(sender As Object, e As ElementReplacedEventArgs)

    Private _Project As StructureProject = Nothing
    Private _RootComponent As StructureComponent = Nothing
    Private _SelectedElement As DataElement = Nothing

    ''' <summary>
    ''' The component that AddElement and CurrentComponentContains work on. The SelectedElement
    ''' setter keeps it in step with the selection, and Clear and Load put it back to the root.
    ''' </summary>
    Private _CurrentComponent As StructureComponent = Nothing

    Private _FileName As String = String.Empty
    ''' <summary>
    ''' Set to 0 at the start of Load and Import and to 100 when either one catches an exception;
    ''' LoadRestoration reads it to decide whether to delete the file.
    ''' </summary>
    Private _Error As Integer
    ''' <summary>
    ''' Filled by CreateClone and used as the template by AddCopyAtCurrentComponent and
    ''' InsertCopyAtCurrentElement; it stays until the next CreateClone.
    ''' </summary>
    Private _CopyElement As StructureElement = Nothing

    'controls file converter
    Private _FileConverterList As New Dictionary(Of String, IFileXMLConverter)
    ''' <summary>
    ''' Compared with the file's extension after both are upper-cased, so it is given without the
    ''' dot, for example "xml".
    ''' </summary>
    Private _DefaultFileExtension As String = String.Empty

    Private _PositionHandling As Handling = Handling.AcceptPosition

    Private _CurrentDataForm As IDataSelectedElementHandling = Nothing

    ''' <summary>
    ''' When False, every On* method raises nothing, and the vetoable OnSelectedElementChanging
    ''' returns True, so selection changes always go through.
    ''' </summary>
    Private _AllowingSendEvents As Boolean = True

    'restoration
    Private _RestorationFiles As New List(Of FileInfo)

    ''' <summary>
    ''' Only suppresses the MsgBox shown by Load and Import; Save still shows its MessageBox on
    ''' errors.
    ''' </summary>
    Private _MessageBoxHide As Boolean = False

    Public Property IsCreatingNewPosition() As Boolean
        Get
            Return _IsCreatingNewPosition
        End Get
        Set(ByVal value As Boolean)
            _IsCreatingNewPosition = value
        End Set
    End Property

    Public Property MessageBoxHide() As Boolean
        Get
            Return _MessageBoxHide
        End Get
        Set(ByVal value As Boolean)
            _MessageBoxHide = value
        End Set
    End Property

    Private _IsCreatingNewPosition As Boolean = False
    ''' <summary>
    ''' Reset to 0 by Clear.
    ''' </summary>
    Private _NewPositionNumber As Integer = 0

    Public Property NewPositionNumber() As Integer
        Get
            Return _NewPositionNumber
        End Get
        Set(ByVal value As Integer)
            _NewPositionNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The string delegates return raw XML that is inserted as is. The reader delegates receive the
    ''' complete loaded XmlDocument, after the project and the calculation list have been read.
    ''' </summary>
    Public Delegate Function AppendXMLStringDelegate() As String
    Public Delegate Sub ReadAppendXMLStringDelegate(xmldoc As XmlDocument)

    Private _AppendXMLString As AppendXMLStringDelegate = Nothing
    Private _ReadAppendXMLString As ReadAppendXMLStringDelegate = Nothing

    Private _HeaderAppendXMLString As AppendXMLStringDelegate = Nothing
    Private _HeaderReadAppendXMLString As ReadAppendXMLStringDelegate = Nothing

    Public ReadOnly Property RestorationFiles As List(Of FileInfo)
        Get
            Return _RestorationFiles
        End Get
    End Property

    ''' <summary>
    ''' This delegate is used to append additional XML to the header of the XML file
    ''' </summary>
    ''' <returns>Returns the XML string</returns>
    Public Property HeaderAppendXMLString As AppendXMLStringDelegate
        Get
            Return _HeaderAppendXMLString
        End Get
        Set(ByVal value As AppendXMLStringDelegate)
            _HeaderAppendXMLString = value
        End Set
    End Property

    ''' <summary>
    ''' This delegate is used to read the XML of the file
    ''' </summary>
    ''' <returns>Returns void</returns>
    Public Property HeaderReadAppendXMLString As ReadAppendXMLStringDelegate
        Get
            Return _HeaderReadAppendXMLString
        End Get
        Set(value As ReadAppendXMLStringDelegate)
            _HeaderReadAppendXMLString = value
        End Set
    End Property




    ''' <summary>
    ''' This delegate is used to append additional XML tot he XML file
    ''' </summary>
    ''' <returns>Returns the XML string</returns>
    Public Property AppendXMLString As AppendXMLStringDelegate
        Get
            Return _AppendXMLString
        End Get
        Set(ByVal value As AppendXMLStringDelegate)
            _AppendXMLString = value
        End Set
    End Property

    ''' <summary>
    ''' This delegate is used to read the XML of the file
    ''' </summary>
    ''' <returns>Returns void</returns>
    Public Property ReadAppendXMLString As ReadAppendXMLStringDelegate
        Get
            Return _ReadAppendXMLString
        End Get
        Set(value As ReadAppendXMLStringDelegate)
            _ReadAppendXMLString = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards text edits of the selected element as PropertyChanged named "&lt;full type
    ''' name&gt;.TextChanged". It reads _SelectedElement, so it only matches the sender because the
    ''' setter and ReplaceElement keep this handler attached to the current selection alone.
    ''' </summary>
    Private Sub DataElement_TextChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
        OnPropertyChanged(String.Format("{0}.{1}", _SelectedElement.GetType.ToString, "TextChanged"))
    End Sub

    Public Enum Handling
        AcceptPosition = 0
        CreatePosition = 1
    End Enum

    Public Property AllowingSendEvents() As Boolean
        Get
            Return _AllowingSendEvents
        End Get
        Set(ByVal value As Boolean)
            _AllowingSendEvents = value
        End Set
    End Property

    Public Property PositionHandling() As Handling
        Get
            Return _PositionHandling
        End Get
        Set(ByVal value As Handling)
            ' Nothing is raised when the value does not change. Otherwise PositionHandlingChanged
            ' fires first, then SelectedElementChanged, so views redraw the same element under the
            ' new handling.
            If (_PositionHandling <> value) Then
                _PositionHandling = value
                OnPositionHandlingChanged()
                OnSelectedElementChanged()
            End If
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property Project() As StructureProject
        Get
            Return _Project
        End Get
        Set(ByVal value As StructureProject)
            _Project = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public ReadOnly Property RootComponent() As StructureComponent
        Get
            Return _RootComponent
        End Get
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property SelectedElement() As DataElement
        Get
            Return _SelectedElement
        End Get
        Set(ByVal value As DataElement)
            ' Steps: ask listeners (they may cancel), move the TextChanged subscription, update
            ' the current component, report a change of type, then report the change itself.
            If (_SelectedElement IsNot value) Then
                Dim oldElement As DataElement = _SelectedElement
                If OnSelectedElementChanging(value, _SelectedElement) Then
                    If oldElement IsNot Nothing Then
                        RemoveHandler oldElement.TextEvent.TextChanged, AddressOf DataElement_TextChangedHandler
                    End If

                    _SelectedElement = value
                    ' The current component follows the selection: Nothing gives the root, a
                    ' component gives itself, a position gives its parent. Any other DataElement
                    ' type leaves the current component as it was.
                    If (_SelectedElement Is Nothing) Then
                        _CurrentComponent = _RootComponent
                    ElseIf (TypeOf (_SelectedElement) Is StructureComponent) Then
                        _CurrentComponent = CType(_SelectedElement, StructureComponent)
                    ElseIf (TypeOf (_SelectedElement) Is StructurePosition) Then
                        _CurrentComponent = CType(_SelectedElement, StructurePosition).Parent
                    End If

                    ' The type event fires when either side is Nothing or the runtime types
                    ' differ. For example, going from a StructurePosition to a StructureComponent
                    ' fires it, while going between two positions of the same class does not.
                    If (value Is Nothing) Or (oldElement Is Nothing) Then
                        OnSelectedElementTypeChanged()
                    Else
                        If Not (_SelectedElement.GetType Is oldElement.GetType) Then
                            OnSelectedElementTypeChanged()
                        End If
                    End If


                    If _SelectedElement IsNot Nothing Then
                        AddHandler _SelectedElement.TextEvent.TextChanged, AddressOf DataElement_TextChangedHandler
                    End If

                    OnSelectedElementChanged()
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' DataElement.Changed is reached through the type name, so it is a shared member: one dirty
    ''' flag for every element and every StructureData in the process.
    ''' </summary>
    Public Overridable Property Changed As Boolean
        Get
            Return DataElement.Changed
        End Get
        Set(ByVal value As Boolean)
            DataElement.Changed = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    Public ReadOnly Property CurrentComponent As StructureComponent
        Get
            Return _CurrentComponent
        End Get
    End Property

    Public ReadOnly Property ErrorId() As Integer
        Get
            Return _Error
        End Get
    End Property

    Public ReadOnly Property CopyElement() As StructureElement
        Get
            Return _CopyElement
        End Get
    End Property

    Public ReadOnly Property FileConverterList As Dictionary(Of String, IFileXMLConverter)
        Get
            Return _FileConverterList
        End Get
    End Property

    Public Property DefaultFileExtension As String
        Get
            Return _DefaultFileExtension
        End Get
        Set(value As String)
            _DefaultFileExtension = value
        End Set
    End Property

    ''' <summary>
    ''' Builds "&lt;LocalApplicationData&gt;\&lt;exe name without extension&gt;\Restoration\". For
    ''' example, "Calc.exe" gives "...\Calc\Restoration\". If that folder exists, every file in it
    ''' is collected. Replace removes every occurrence of the extension text from the name, not only
    ''' the last one.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'getting the path of the restoration file
        Dim execFileInfo As New System.IO.FileInfo(System.Windows.Forms.Application.ExecutablePath)
        Dim restorationFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).Trim
        ' Adds the trailing backslash only when it is missing, so the folder name is never joined
        ' with a doubled or missing separator.
        If restorationFolder.Chars(restorationFolder.Length - 1) <> "\" Then restorationFolder += "\"
        restorationFolder += String.Format("{0}\Restoration\", execFileInfo.Name.Replace(execFileInfo.Extension, ""))

        'when found collect the restoration files
        If System.IO.Directory.Exists(restorationFolder) Then
            Dim res As New System.IO.DirectoryInfo(restorationFolder)
            For Each fi As System.IO.FileInfo In res.GetFiles
                _RestorationFiles.Add(fi)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Scans every type in the assembly. When myNameSpace is Nothing or empty (VB treats both as
    ''' equal to Nothing), each type counts; otherwise only types whose full name starts with it
    ''' count. Each type assignable to StructureProject or StructureComponent is instantiated, so
    ''' the last match wins; the last position type found becomes the root's PositionType, or
    ''' Nothing if none is found.
    ''' </summary>
    Public Sub New(ass As System.Reflection.Assembly, myNameSpace As String)
        Me.New()

        Dim positionType As Type = Nothing
        For Each ty As System.Type In ass.GetTypes
            If ((myNameSpace = Nothing) OrElse ty.FullName.StartsWith(myNameSpace)) And GetType(StructureProject).IsAssignableFrom(ty) Then
                _Project = CType(System.Activator.CreateInstance(ty), StructureProject)
            End If

            If ((myNameSpace = Nothing) OrElse ty.FullName.StartsWith(myNameSpace)) And GetType(StructureComponent).IsAssignableFrom(ty) Then
                _RootComponent = CType(System.Activator.CreateInstance(ty), StructureComponent)
            End If

            If ((myNameSpace = Nothing) OrElse ty.FullName.StartsWith(myNameSpace)) And GetType(StructurePosition).IsAssignableFrom(ty) Then
                positionType = ty
            End If
        Next

        ' Falls back to the base classes when the assembly has no matching types, so _Project and
        ' _RootComponent are never Nothing after this constructor.
        If _Project Is Nothing Then _Project = New StructureProject
        If _RootComponent Is Nothing Then _RootComponent = New StructureComponent
        _RootComponent.PositionType = positionType

        _CurrentComponent = _RootComponent

    End Sub

    Protected Sub OnPropertyChanged(ByVal propertyName As String)

        If _AllowingSendEvents Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Protected Sub OnSelectedElementChanging()

        If _AllowingSendEvents Then
            RaiseEvent SelectedElementChanging(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the change may go ahead: either events are off or no handler set Handled.
    ''' </summary>
    Protected Function OnSelectedElementChanging(newValue As DataElement, oldValue As DataElement) As Boolean

        If _AllowingSendEvents Then
            Dim hea As New HandledEventArgs(newValue, oldValue)
            RaiseEvent SelectedElementChanging(Me, hea)
            Return Not hea.Handled
        Else
            Return True
        End If
    End Function

    Protected Sub OnSelectedElementTypeChanged()

        If _AllowingSendEvents Then
            RaiseEvent SelectedElementTypeChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Sub OnSelectedElementChanged()

        If _AllowingSendEvents Then
            RaiseEvent SelectedElementChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Sub OnUpdating()

        If _AllowingSendEvents Then
            RaiseEvent Updating(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Sub OnPositionHandlingChanged()

        If _AllowingSendEvents Then
            RaiseEvent PositionHandlingChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Resets the position counter and the shared SpecificationForNewPosition, and empties the
    ''' top-level list. It replaces the project with a fresh instance of its own runtime type,
    ''' clears the shared dirty flag, moves the current component to the root and raises Updating.
    ''' The selected element itself is not changed here.
    ''' </summary>
    Public Overridable Sub Clear()
        'reset the PositionNumber
        _NewPositionNumber = 0
        StructureComponent.SpecificationForNewPosition = Nothing

        _RootComponent.List.Clear()

        If Not _Project Is Nothing Then
            _Project = CType(System.Activator.CreateInstance(_Project.GetType), StructureProject)
        End If

        If _Project Is Nothing Then _Project = New StructureProject
        DataElement.Changed = False

        SetCurrentComponentToRoot()

        OnUpdating()
    End Sub

    Public Sub SetCurrentComponentToRoot()
        _CurrentComponent = _RootComponent
    End Sub

    ''' <summary>
    ''' Raises SelectedElementChanging without changing the selection. Save calls this first, so
    ''' anything handlers write back into elements at this point ends up in the saved file.
    ''' </summary>
    Public Sub Refresh()

        OnSelectedElementChanging()
    End Sub

    ''' <summary>
    ''' Offers the current element as both the old and the new value; unless a listener cancels,
    ''' SelectedElementChanged fires so views reload the same element.
    ''' </summary>
    Public Sub Restore()

        If OnSelectedElementChanging(_SelectedElement, _SelectedElement) Then
            OnSelectedElementChanged()
        End If
    End Sub

    ''' <summary>
    ''' Writes the fragments with single-quoted attributes, and the final Replace turns every single
    ''' quote in the finished string, including those inside the project, element and delegate
    ''' fragments, into a double quote.
    ''' </summary>
    Protected Function GetXML() As String

        Dim sb As New System.Text.StringBuilder

        sb.Append("<?xml version='1.0' encoding='ISO-8859-1'?><DOCUMENT >")
        sb.Append("<HEADER>")
        If System.Reflection.Assembly.GetEntryAssembly IsNot Nothing Then
            sb.Append("<Version " + System.Windows.Forms.Application.ProductName + "='" + System.Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString + "'/>")
        Else
            sb.Append("<Version " + System.Windows.Forms.Application.ProductName + "='" + System.Windows.Forms.Application.ProductVersion + "'/>")
        End If

        sb.Append(_Project.GetXML)

        If _HeaderAppendXMLString IsNot Nothing Then
            sb.Append(_HeaderAppendXMLString.Invoke())
        End If

        sb.Append("</HEADER>")
        ' An empty document still writes an empty CALCULATION_LIST, which Load selects and passes
        ' to the root component.
        If _RootComponent.List.Count = 0 Then
            sb.Append("<CALCULATION_LIST></CALCULATION_LIST>")
        Else
            sb.Append("<CALCULATION_LIST>")
            For i As Integer = 0 To _RootComponent.List.Count - 1
                sb.Append(_RootComponent.List(i).GetXML)
            Next
            sb.Append("</CALCULATION_LIST>")
        End If

        If _AppendXMLString IsNot Nothing Then
            sb.Append(_AppendXMLString.Invoke())
        End If


        sb.Append("</DOCUMENT>")

        Return sb.ToString.Replace("'", ControlChars.Quote)

    End Function

    Public Sub Load()
        Load(_FileName)
    End Sub

    ''' <summary>
    ''' Sets FileName first, so Load() and Save() later use this path even if loading fails.
    ''' </summary>
    Public Sub Load(ByVal fileName As String)

        _Error = 0
        Dim xmlDoc As New XmlDocument

        Me._FileName = fileName

        ' Numbers are read with a clone of the current culture whose whole NumberFormat is
        ' replaced by a new NumberFormatInfo with "." as the currency separator. The original
        ' culture is put back after a successful read or in the catch.
        Dim myC As CultureInfo = CType(Application.CurrentCulture.Clone(), CultureInfo)
        Dim CurrentC As CultureInfo = Application.CurrentCulture
        Dim nfi As New NumberFormatInfo
        nfi.CurrencyDecimalSeparator = "."
        myC.NumberFormat = nfi
        Application.CurrentCulture = myC

        Try
            ' Clearing happens before the file is read, so a file that fails to load leaves an
            ' empty document rather than the previous one.
            Me.Clear()
            LoadXMLFile(xmlDoc)

            If xmlDoc.OuterXml <> "" Then
                Dim xmlnode As XmlNode = Nothing
                ' The header's Project node is loaded before the calculation list. The body reader
                ' delegate then runs before the header reader, and both see the whole document.
                xmlnode = xmlDoc.DocumentElement.SelectSingleNode("HEADER")
                'LoadHeader
                xmlnode = xmlnode.SelectSingleNode("Project")
                _Project.Load(xmlnode)

                'load calculation list, needs to be preloaded before the rest
                xmlnode = xmlDoc.DocumentElement.SelectSingleNode("CALCULATION_LIST")
                _RootComponent.Load(xmlnode)

                If _ReadAppendXMLString IsNot Nothing Then
                    _ReadAppendXMLString.Invoke(xmlDoc)
                End If

                If _HeaderReadAppendXMLString IsNot Nothing Then
                    _HeaderReadAppendXMLString.Invoke(xmlDoc)
                End If


                Application.CurrentCulture = CurrentC

                SetCurrentComponentToRoot()

                ' After a load, the first top-level element becomes the selection through the
                ' property, so the usual selection events fire; an empty list leaves the selection
                ' as it was after Clear.
                If _RootComponent.List.Count > 0 Then
                    SelectedElement = _RootComponent.List(0)
                End If
                ' Cleared after selecting, so anything the load or selection marked as changed
                ' does not count as unsaved.
                DataElement.Changed = False

            End If

        Catch ex As Exception
            Application.CurrentCulture = CurrentC
            If Not _MessageBoxHide Then MsgBox(ex.Message, MsgBoxStyle.Critical)
            _Error = 100
        End Try
        OnUpdating()
    End Sub

    ''' <summary>
    ''' Reads only CALCULATION_LIST from another file into a new component of the root's runtime
    ''' type with the same PositionType. The current document, project and reader delegates are not
    ''' touched, and Nothing is returned when reading fails. The caller decides where the result
    ''' goes.
    ''' </summary>
    Public Function Import(ByVal fileName As String) As StructureComponent

        _Error = 0
        Dim xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode = Nothing
        Dim importedComponent As StructureComponent = Nothing
        ' FileName points at the imported file only while it is read; the document's own file
        ' name is put back afterwards.
        Dim documentFileName As String = _FileName
        Me._FileName = fileName

        Dim myC As CultureInfo = CType(Application.CurrentCulture.Clone(), CultureInfo)
        Dim CurrentC As CultureInfo = Application.CurrentCulture
        Dim nfi As New NumberFormatInfo
        nfi.CurrencyDecimalSeparator = "."
        myC.NumberFormat = nfi
        Application.CurrentCulture = myC


        Try

            LoadXMLFile(xmlDoc)

            If xmlDoc.OuterXml <> "" Then


                'load calculation list, needs to be preloaded before the rest
                xmlNode = xmlDoc.DocumentElement.SelectSingleNode("CALCULATION_LIST")
                importedComponent = CType(Activator.CreateInstance(_RootComponent.GetType), StructureComponent)
                importedComponent.PositionType = _RootComponent.PositionType
                importedComponent.Load(xmlNode)

                Application.CurrentCulture = CurrentC

            End If

        Catch ex As Exception
            Application.CurrentCulture = CurrentC
            If Not _MessageBoxHide Then MsgBox(ex.Message, MsgBoxStyle.Critical)
            _Error = 100
        End Try
        _FileName = documentFileName
        Return importedComponent
    End Function


    ''' <summary>
    ''' To be overriden to get the file converter
    ''' </summary>
    ''' <returns>The file converter</returns>
    ''' <remarks>Overriden</remarks>
    Overridable Function GetFileConverter(ByVal xmlDoc As XmlDocument) As IFileXMLConverter
        Return Nothing
    End Function

    Private Sub CheckFileConverter(ByVal xmlDoc As XmlDocument)
        Dim converter As IFileXMLConverter = GetFileConverter(xmlDoc)
        If converter IsNot Nothing Then
            If converter.Load(_FileName) Then
                xmlDoc.LoadXml(converter.OuterXml)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Load XML file
    ''' </summary>
    Private Sub LoadXMLFile(ByVal xmlDoc As XmlDocument)
        Dim fileInfo As New System.IO.FileInfo(_FileName)
        ' For example, "C:\work\plan.calc" gives "CALC".
        Dim extension As String = fileInfo.Extension.Replace(".", "").ToUpper

        If extension = _DefaultFileExtension.ToUpper Then
            Try
                'get the XMLDocument
                xmlDoc.Load(_FileName)
                'check if there are converters
                CheckFileConverter(xmlDoc)
            Catch ex As Exception
                'maybe it is an invalid XML
                'try the converter list
                If _FileConverterList.ContainsKey(extension) Then
                    Dim converter As IFileXMLConverter = _FileConverterList.Item(extension)
                    If converter.Load(_FileName) Then
                        xmlDoc.LoadXml(converter.OuterXml)
                    Else
                        Throw
                    End If
                Else
                    'output the error since the normal XML load failed and the convertion from the converter failed
                    Throw
                End If
            End Try
            Return
        Else
            If _FileConverterList.ContainsKey(extension) Then
                Dim converter As IFileXMLConverter = _FileConverterList.Item(extension)
                If converter.Load(_FileName) Then
                    xmlDoc.LoadXml(converter.OuterXml)
                    'check if there are more converters
                    CheckFileConverter(xmlDoc)
                Else
                    xmlDoc.Load(_FileName)
                End If
            Else
                xmlDoc.Load(_FileName)
            End If

            Return
        End If
    End Sub

    Public Sub Save()
        Save(_FileName)
    End Sub

    ''' <summary>
    ''' FileName is taken over before saving, so a failed save still changes it. With an empty name
    ''' the XML is built and parsed but not written.
    ''' </summary>
    Public Sub Save(ByVal fileName As String)
        _FileName = fileName

        OnSelectedElementChanging()

        Dim myC As CultureInfo = CType(Application.CurrentCulture.Clone(), CultureInfo)
        Dim CurrentC As CultureInfo = Application.CurrentCulture
        Dim nfi As New NumberFormatInfo
        nfi.CurrencyDecimalSeparator = "."
        myC.NumberFormat = nfi
        Application.CurrentCulture = myC

        Try
            Dim xmldoc As New XmlDocument
            ' Parsing GetXML through LoadXml before writing means malformed output from elements
            ' or delegates shows up as an XmlException in the catch below, not as a broken file on
            ' disk.
            xmldoc.LoadXml(GetXML)
            If Not String.IsNullOrEmpty(_FileName) Then
                xmldoc.Save(_FileName)
            End If
            DataElement.Changed = False
        Catch ex As IO.IOException
            ' Errors are shown and not rethrown; Changed stays set, so the work counts as unsaved.
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As XmlException
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Application.CurrentCulture = CurrentC
    End Sub

    Public Sub Save(productName As String, fileName As String)


        ' This overwrites the private static field behind Application.ProductName for the rest
        ' of the process, so later Version elements and message box captions use the new name
        ' too. Where the runtime has no such field (Mono), nothing is set.
        GetType(System.Windows.Forms.Application).GetField("productName", BindingFlags.Static Or BindingFlags.[Public] Or BindingFlags.NonPublic)?.SetValue(My.Application, productName)
        ' Shared tag used by GetDataXML to wrap a single position. For example, product "Calc"
        ' gives "Calc_CALCULATION".
        StructurePosition.PositionTag = productName & "_CALCULATION"

        Call Save(fileName)

    End Sub

    ''' <summary>
    ''' Gets the XML of the data
    ''' </summary>
    ''' <param name="data">The data</param>
    ''' <returns>Returns the data XML</returns>
    Public Function GetDataXML(data As IDataXMLValues) As String
        Dim myC As CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Try

            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("")

            Dim sb As New System.Text.StringBuilder

            sb.Append("<?xml version='1.0' encoding='ISO-8859-1'?><DOCUMENT >")
            sb.Append("<HEADER>")
            If System.Reflection.Assembly.GetEntryAssembly IsNot Nothing Then
                sb.Append("<Version " + System.Windows.Forms.Application.ProductName + "='" + System.Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString + "'/>")
            Else
                sb.Append("<Version " + System.Windows.Forms.Application.ProductName + "='" + System.Windows.Forms.Application.ProductVersion + "'/>")
            End If

            sb.Append(_Project.GetXML)

            If _HeaderAppendXMLString IsNot Nothing Then
                sb.Append(_HeaderAppendXMLString.Invoke())
            End If

            sb.Append("</HEADER>")
            sb.Append("<CALCULATION_LIST>")

            If TypeOf data Is StructurePosition Then
                sb.Append(String.Format("<{0}>", StructurePosition.PositionTag))
                sb.Append(data.GetXMLValues)
                sb.Append(String.Format("</{0}>", StructurePosition.PositionTag))
            ElseIf TypeOf data Is StructureComponent Then
                sb.Append(String.Format("<{0}>", StructureComponent.ComponentTag))
                sb.Append(data.GetXMLValues)
                sb.Append(String.Format("</{0}>", StructureComponent.ComponentTag))
            End If

            sb.Append("</CALCULATION_LIST>")
            If _AppendXMLString IsNot Nothing Then
                sb.Append(_AppendXMLString.Invoke())
            End If
            sb.Append("</DOCUMENT>")

            System.Threading.Thread.CurrentThread.CurrentCulture = myC

            Return sb.ToString.Replace("'", ControlChars.Quote)

        Catch
            System.Threading.Thread.CurrentThread.CurrentCulture = myC
        End Try
        Return String.Empty
    End Function

    Public Sub Update()
        OnUpdating()
    End Sub

    ''' <summary>
    ''' Load sets FileName to the restoration path and ErrorId to 0 on success or 100 on failure.
    ''' </summary>
    Public Sub LoadRestoration(ByVal filename As String)
        Load(filename)
        ' FileName is cleared so the next save has to be given a path. Changed is set because
        ' the restored content is not in any user file yet. A file that fails to load is kept.
        _FileName = String.Empty
        If _Error = 0 Then
            'delete the restoration file
            If File.Exists(filename) Then File.Delete(filename)
            Changed = True
        End If
    End Sub

    ''' <summary>
    ''' Only runs when the document has top-level elements. It writes to "&lt;restoration
    ''' folder&gt;\~&lt;name of the user's file&gt;". For example, "C:\work\plan.xml" gives
    ''' "...\Restoration\~plan.xml", and a document without a file name gives "~Restoration.xml".
    ''' The folder is created if needed.
    ''' </summary>
    Public Sub SaveRestoration()
        'saveing the restoration file
        If _RootComponent.List.Count > 0 Then
            Dim userFileName As String = _FileName
            Dim userChanged As Boolean = DataElement.Changed
            If _FileName.Length = 0 Then _FileName = "Restoration.xml"
            Dim fi As New System.IO.FileInfo(_FileName)

            Dim execFileInfo As New System.IO.FileInfo(System.Windows.Forms.Application.ExecutablePath)
            _FileName = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).Trim
            If _FileName.Chars(_FileName.Length - 1) <> "\" Then _FileName += "\"
            _FileName += String.Format("{0}\Restoration\", execFileInfo.Name.Replace(execFileInfo.Extension, ""))
            'when no restoration directory in directory
            If Not System.IO.Directory.Exists(_FileName) Then System.IO.Directory.CreateDirectory(_FileName)
            ' FileName and Changed are put back after the save, so a later parameterless Save
            ' still writes the user's file and unsaved work still counts as unsaved.
            _FileName += "~" + fi.Name

            ' Save reports its own errors and does not throw, so the lines restoring FileName and
            ' the dirty flag always run.
            Call Save()
            _FileName = userFileName
            DataElement.Changed = userChanged
        End If
    End Sub


    ''' <summary>
    ''' Only structure elements can be copied. The stored copy is whatever Clone returns at this
    ''' moment, so later edits to the selection are not part of it.
    ''' </summary>
    Public Sub CreateClone()
        If TypeOf _SelectedElement Is StructureElement Then
            _CopyElement = _SelectedElement.Clone
        End If
    End Sub

    ''' <summary>
    ''' Requires both a stored copy and a selected structure element. The copy goes into the current
    ''' component, which is the selected component itself or the parent of a selected position.
    ''' </summary>
    Public Function AddCopyAtCurrentComponent() As StructureElement
        If Not _CopyElement Is Nothing And TypeOf _SelectedElement Is StructureElement Then
            Return AddElement(_CopyElement)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Inserts a new clone of the stored copy just before the selected element in its parent. For
    ''' example, with the selection at index 2 the copy takes index 2 and the selection moves to 3.
    ''' It returns Nothing when there is no copy, the selection is not a structure element, it has
    ''' no parent, or it is not found in that list. No AddNewElement event is raised.
    ''' </summary>
    Public Function InsertCopyAtCurrentElement() As StructureElement
        If Not _CopyElement Is Nothing And TypeOf _SelectedElement Is StructureElement Then
            If CType(_SelectedElement, StructureElement).Parent IsNot Nothing Then

                Dim ind = CType(_SelectedElement, StructureElement).Parent.List.IndexOf(_SelectedElement)
                If ind >= 0 Then
                    Dim newElement As StructureElement = _CopyElement.Clone()
                    CType(_SelectedElement, StructureElement).Parent.Insert(ind, newElement)
                    Return newElement
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The element must have a parent. The selection is not changed here, even if it was the
    ''' removed element.
    ''' </summary>
    Public Sub DeleteElement(ByVal element As StructureElement)

        If element IsNot Nothing Then
            element.Parent.List.Remove(element)
            DataElement.Changed = True
        End If

    End Sub

    ''' <summary>
    ''' Assumes the selection is a structure element with a parent; it stays selected after removal.
    ''' </summary>
    Public Sub DeleteCurrentElement()

        CType(_SelectedElement, StructureElement).Parent.List.Remove(_SelectedElement)
        DataElement.Changed = True
    End Sub


    ''' <summary>
    ''' Searches only the direct children of the current component and returns the first whose Text
    ''' equals the given text, compared case-sensitively. It falls back to the root when no
    ''' component is current.
    ''' </summary>
    Public Function CurrentComponentContains(ByVal text As String) As StructureElement

        If _CurrentComponent Is Nothing Then _CurrentComponent = _RootComponent

        For i As Integer = 0 To _CurrentComponent.List.Count - 1
            If _CurrentComponent.List.Item(i).Text.Equals(text) Then
                Return _CurrentComponent.List.Item(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The old element's index is taken before removal so the new one lands in the same place. By
    ''' default a clone is inserted, not the caller's instance. oldElement must have a parent.
    ''' </summary>
    Public Function ReplaceElement(ByVal oldElement As StructureElement, ByVal newElement As StructureElement, Optional ByVal InsertAsAClone As Boolean = True) As StructureElement
        Dim index = oldElement.Parent.List.IndexOf(oldElement)

        If InsertAsAClone Then newElement = newElement.Clone()

        oldElement.Parent.List.Remove(oldElement)
        oldElement.Parent.Insert(index, newElement)

        If _SelectedElement Is oldElement Then
            ' The field is set directly, so no selection events fire; ElementReplaced is the
            ' only notification. The TextChanged subscription moves to the new element.
            RemoveHandler oldElement.TextEvent.TextChanged, AddressOf DataElement_TextChangedHandler
            _SelectedElement = newElement
            AddHandler newElement.TextEvent.TextChanged, AddressOf DataElement_TextChangedHandler
        End If

        OnElementReplaced(oldElement, newElement)

        Return newElement
    End Function

    ''' <summary>
    ''' Adds an element to the current component
    ''' </summary>
    ''' <param name="element">The element</param>
    ''' <returns>The added structure element</returns>
    Public Function AddElement(ByVal element As StructureElement) As StructureElement
        Return AddElement(element, True)
    End Function

    ''' <summary>
    ''' Adds an element to the current component
    ''' </summary>
    ''' <param name="element">The element</param>
    ''' <param name="doSelect">Select after add?</param>
    ''' <returns>The added structure element</returns>
    Public Function AddElement(ByVal element As StructureElement, ByVal doSelect As Boolean) As StructureElement
        ' Positions and components are added to the current component; any other element type adds
        ' nothing and returns Nothing. The class does not select the new element itself: doSelect
        ' is passed in AddNewElement for listeners to act on.
        Dim newElement As StructureElement = Nothing
        If TypeOf element Is StructurePosition Then
            newElement = _CurrentComponent.AddPosition(CType(element, StructurePosition), True)
            OnAddNewElement(newElement, doSelect)
        ElseIf TypeOf element Is StructureComponent Then
            newElement = _CurrentComponent.AddComponent(CType(element, StructureComponent), True)
            OnAddNewElement(newElement, doSelect)
        End If

        Return newElement
    End Function

    Protected Sub OnAddNewElement(element As StructureElement, doSelect As Boolean)
        If _AllowingSendEvents Then
            RaiseEvent AddNewElement(Me, New AddNewStructureElementEventArgs(element, doSelect))
        End If
    End Sub

    Protected Sub OnElementReplaced(ByVal oldElement As StructureElement, ByVal newElement As StructureElement)

        If _AllowingSendEvents Then
            RaiseEvent ElementReplaced(Me, New ElementReplacedEventArgs(oldElement, newElement))
        End If
    End Sub

    ''' <summary>
    ''' Keeps at most one data form active. The previous form is unsubscribed from both selection
    ''' events and hidden, then the new one is shown and subscribed. Passing Nothing only hides the
    ''' current form, and passing the active form again does nothing. dataForm has to be a Form,
    ''' since it is cast to one.
    ''' </summary>
    Public Sub ActivateForm(ByVal dataForm As IDataSelectedElementHandling)

        If _CurrentDataForm IsNot dataForm Then
            'hide the current form
            If _CurrentDataForm IsNot Nothing Then
                RemoveHandler SelectedElementChanging, AddressOf _CurrentDataForm.DataSelectedElementChanging
                RemoveHandler SelectedElementChanged, AddressOf _CurrentDataForm.DataSelectedElementChanged
                CType(_CurrentDataForm, Form).Hide()
                _CurrentDataForm = Nothing
            End If

            'and show the new form
            If dataForm IsNot Nothing Then
                _CurrentDataForm = dataForm
                CType(_CurrentDataForm, Form).Show()
                AddHandler SelectedElementChanging, AddressOf _CurrentDataForm.DataSelectedElementChanging
                AddHandler SelectedElementChanged, AddressOf _CurrentDataForm.DataSelectedElementChanged
            End If
        End If
    End Sub

End Class
