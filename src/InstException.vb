''' <summary>
''' exceptio class for interrupping with an error message
''' </summary>
Public Class InstException
    Inherits ApplicationException
    ''' <summary>
    ''' The message goes unchanged to ApplicationException; no inner exception is kept.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
''' <summary>
''' exceptio class for installations where certain trust circumstances required for production were not met
''' </summary>
Public Class InstTrustFailureException
    Inherits ApplicationException
    ''' <summary>
    ''' This type is separate from InstException so that trust failures can be caught on their
    ''' own.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
