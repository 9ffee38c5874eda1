' Handled-style event arguments that carry a new and an old DataElement, so a handler can compare
' both and set the inherited Handled flag.
Imports System.ComponentModel

Public Class HandledEventArgs
	Inherits System.ComponentModel.HandledEventArgs

	''' <summary>
	''' Takes the new value first and the old value second.
	''' </summary>
	Public Sub New(ByVal newValue As DataElement, ByVal oldValue As DataElement)
		MyBase.New()
		Me._oldValue = oldValue
		Me._newValue = newValue
	End Sub
	Private _newValue As DataElement
	Public ReadOnly Property NewValue() As DataElement
		Get
			Return _newValue
		End Get
	End Property

	Private _oldValue As DataElement
	Public ReadOnly Property OldValue() As DataElement
		Get
			Return _oldValue
		End Get
	End Property


End Class
