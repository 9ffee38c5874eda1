''' <summary>
''' Declares two handler methods with the standard sender and EventArgs event signature for
''' implementers to provide.
''' </summary>
Public Interface IDataSelectedElementHandling
    Sub DataSelectedElementChanging(sender As Object, e As EventArgs)
    Sub DataSelectedElementChanged(sender As Object, e As EventArgs)
End Interface
