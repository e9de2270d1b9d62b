''' <summary>
''' Declared by JetVStyle; nothing is called on it.
''' </summary>
Public Class ObjectsHandler
End Class
