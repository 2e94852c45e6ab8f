''' <summary>
''' Exposes two parallel lists split on semicolons: add-in module names and, at matching positions,
''' their descriptions.
''' </summary>
Public Class MyModules
    Public ReadOnly Property List()
        Get
            Return Split("AddInPublisher;AddInHelloWorld", ";")
        End Get
    End Property

    Public ReadOnly Property ListDescs()
        Get
            Return Split("Publisher to HTML Add-in;Hello World Add-In", ";")
        End Get
    End Property
End Class
