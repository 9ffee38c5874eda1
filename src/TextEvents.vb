''' <summary>
''' Holds the TextChanged event of a DataElement. It is serialized with its element by Clone, while
''' its handlers are not, so a clone starts without listeners.
''' </summary>
<Serializable()>
Public Class TextEvents
    <NonSerialized()> Public Event TextChanged As EventHandler

    Public Sub RaiseEventTextChanged()
        RaiseEvent TextChanged(Me, EventArgs.Empty)
    End Sub
End Class
