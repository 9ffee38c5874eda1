''' <summary>
''' The ordered children of a StructureComponent.
''' </summary>
<Serializable()>
Public Class StructureCollection
    Inherits List(Of StructureElement)
End Class
