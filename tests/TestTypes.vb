Imports System.Xml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A host program's document type: it takes the position type of this assembly.</summary>
Public Class TestData
    Inherits StructureData

    Public Converter As IFileXMLConverter

    Public Sub New()
        ' The base constructor receives this assembly and namespace, so TestPosition, declared
        ' alongside, is the position type the document takes.
        MyBase.New(GetType(TestData).Assembly, GetType(TestData).Namespace)
        MessageBoxHide = True
    End Sub

    ''' <summary>Hands the converter on for documents whose root is OLD.</summary>
    Public Overrides Function GetFileConverter(xmlDoc As XmlDocument) As IFileXMLConverter
        ' Any root other than OLD yields Nothing; the converter is also Nothing until a test
        ' assigns Converter.
        Return If(xmlDoc.DocumentElement.Name = "OLD", Converter, Nothing)
    End Function

    ''' <summary>One position element with its text, under the position tag or another.</summary>
    Public Shared Function PositionXml(text As String, Optional tag As String = Nothing) As String
        ' The tag falls back to the position tag only when it is Nothing, so PositionXml("Purlin",
        ' "X") gives <X><Text value="Purlin"/></X>.
        Return String.Format("<{0}><Text value=""{1}""/></{0}>", If(tag, StructurePosition.PositionTag), text)
    End Function

    ''' <summary>A document with a component of two positions and one position at the top.</summary>
    Public Shared Function Sample(Optional component As String = "Roof") As String
        ' {0} and {1} open the component with its tag and text, and {2} and {3} put Purlin and
        ' Rafter inside it. {4} places Column after the component closes, directly under
        ' CALCULATION_LIST. BP_1, BP_2, Adr_1 are written empty.
        Return String.Format("<DOCUMENT><HEADER><Project><BP_0 value=""Hall""/><BP_1 value=""""/><BP_2 value=""""/>" &
            "<Adr_0 value=""Builder""/><Adr_1 value=""""/><PrNr value=""17""/></Project></HEADER><CALCULATION_LIST>" &
            "<{0}><Text value=""{1}""/><Comment value=""North""/>{2}{3}</{0}>{4}</CALCULATION_LIST></DOCUMENT>",
            StructureComponent.ComponentTag, component, PositionXml("Purlin"), PositionXml("Rafter"), PositionXml("Column"))
    End Function

    Public Shared Function Loaded(Optional xml As String = Nothing) As TestData
        ' GetTempFileName creates an empty file, which WriteAllText then overwrites, because Load
        ' takes a path rather than a string.
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, If(xml, Sample()))
        Dim data As New TestData
        data.Load(file)
        Return data
    End Function
End Class

<Serializable()>
Public Class TestPosition
    Inherits StructurePosition

    Public Value As String = String.Empty
    ''' <summary>
    ''' Status reports this field, so a test can set any status without real position logic.
    ''' </summary>
    Public TestStatus As PositionStatus = PositionStatus.OK

    Public Overrides ReadOnly Property Status As PositionStatus
        Get
            Return TestStatus
        End Get
    End Property

    Public Overrides Function GetXMLValues() As String
        ' This pairs with SetXMLValues: the Value child written here is read back from its value
        ' attribute.
        Return XML.ValueString("Value", Value)
    End Function

    Public Overrides Sub SetXMLValues(xmlNode As XmlNode)
        ' A missing Value node or attribute leaves Value as the empty string.
        Value = GetAttributes(xmlNode.SelectSingleNode("Value"), "value", "")
    End Sub
End Class

''' <summary>Reads a file of one position text a line into a document.</summary>
Public Class LineConverter
    Implements IFileXMLConverter

    Private _OuterXml As String = String.Empty
    Public ReadOnly Property OuterXml As String Implements IFileXMLConverter.OuterXml
        Get
            Return _OuterXml
        End Get
    End Property

    Public Function Load(fileName As String) As Boolean Implements IFileXMLConverter.Load
        Dim lines = IO.File.ReadAllLines(fileName)
        ' Returning False for empty files and for files starting with "<" leaves XML documents to
        ' the normal loader; leading whitespace before "<" still counts as a line file.
        If lines.Length = 0 OrElse lines(0).StartsWith("<") Then Return False
        ' Each line becomes one top-level position, so the lines "A" and "B" give two positions
        ' under an empty header.
        _OuterXml = "<DOCUMENT><HEADER/><CALCULATION_LIST>" & String.Concat(lines.Select(Function(l) TestData.PositionXml(l))) & "</CALCULATION_LIST></DOCUMENT>"
        Return True
    End Function
End Class

<Serializable()>
Public Class TestUser
    Implements IUser

    ''' <summary>
    ''' These fixed values make the user the same on every run.
    ''' </summary>
    Public ReadOnly Property RegID As String = "R-1" Implements IUser.RegID
    Public ReadOnly Property OSSystem As String = "Linux" Implements IUser.OSSystem
    Public ReadOnly Property EnvironmentVersion As String = "4.0" Implements IUser.EnvironmentVersion
    Public ReadOnly Property VersionPositionSaved As String = "1.0" Implements IUser.VersionPositionSaved
    Public ReadOnly Property PrimaryScreenResolution As String = "800x600" Implements IUser.PrimaryScreenResolution
    Public ReadOnly Property SecondaryScreen As String = "" Implements IUser.SecondaryScreen
    Public ReadOnly Property IsMultiScreen As Boolean Implements IUser.IsMultiScreen
    Public Property HasPlusTools As Boolean Implements IUser.HasPlusTools
    Public ReadOnly Property TimeStampPositionSaved As String = "2026-12-16" Implements IUser.TimeStampPositionSaved

    ''' <summary>
    ''' Only RegID is written; the other properties are not serialized.
    ''' </summary>
    Public Function GetXMLValues() As String Implements IDataXMLValues.GetXMLValues
        Return XML.ValueString("RegID", RegID)
    End Function

    ''' <summary>
    ''' The input is ignored, so loading never changes the fixed values.
    ''' </summary>
    Public Sub SetXMLValues(xmlNode As XmlNode) Implements IDataXMLValues.SetXMLValues
    End Sub
End Class

''' <summary>A data form that counts the selection events it is sent.</summary>
Public Class TestDataForm
    Inherits Form
    Implements IDataSelectedElementHandling

    ''' <summary>
    ''' Both counters start at zero and go up by one per event, so tests can check how many of each
    ''' event fired and in what balance.
    ''' </summary>
    Public Changing As Integer
    Public Changed As Integer

    Public Sub DataSelectedElementChanging(sender As Object, e As EventArgs) Implements IDataSelectedElementHandling.DataSelectedElementChanging
        Changing += 1
    End Sub

    Public Sub DataSelectedElementChanged(sender As Object, e As EventArgs) Implements IDataSelectedElementHandling.DataSelectedElementChanged
        Changed += 1
    End Sub
End Class
