''' <summary>
''' Declares a plugin contract with a single read-only string property, Name.
''' </summary>
Public Interface IPlugin
    ReadOnly Property Name As String
End Interface
