''' <summary>
''' Event argument classes that pass structure elements to handlers: one for a newly added element,
''' with a flag telling whether to select it, and one for an element replaced by another; both set
''' their values only in the constructor.
''' </summary>
Public Class AddNewStructureElementEventArgs
	Inherits EventArgs
	Private _Element As StructureElement
	Private _doSelect As Boolean

	Public ReadOnly Property DoSelect As Boolean
		Get
			Return _doSelect
		End Get
	End Property


	Public ReadOnly Property Element() As StructureElement
		Get
			Return _Element
		End Get
	End Property

	Public Sub New(ByVal element As StructureElement, ByVal doSelect As Boolean)
		Me._Element = element
		Me._doSelect = doSelect
	End Sub
End Class

''' <summary>
''' Carries the element being replaced and the element taking its place.
''' </summary>
Public Class ElementReplacedEventArgs
	Inherits EventArgs
	Private _OldElement As StructureElement
	Private _NewElement As StructureElement

	Public ReadOnly Property OldElement() As StructureElement
		Get
			Return _OldElement
		End Get
	End Property

	Public ReadOnly Property NewElement() As StructureElement
		Get
			Return _NewElement
		End Get
	End Property

	Public Sub New(ByVal oldElement As StructureElement, ByVal newElement As StructureElement)
		Me._OldElement = oldElement
		Me._NewElement = newElement
	End Sub

End Class
