' Base for items in the structure tree, adding a Parent link to the owning component, which
' StructureComponent's add methods set; the converter lets property grids expand that parent.
Imports SellaVia.Language
Imports System.ComponentModel

<Serializable()>
Public MustInherit Class StructureElement
	Inherits DataElement

	Private m_Parent As StructureComponent = Nothing
	<TypeConverter(GetType(ExpandableObjectConverter))> Public Property Parent() As StructureComponent
		Get
			Return m_Parent
		End Get
		Set(Value As StructureComponent)
			m_Parent = Value
		End Set
	End Property

End Class
