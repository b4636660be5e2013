''' <summary>
''' Exception type with the three usual constructors, each passing its arguments to Exception
''' unchanged.
''' </summary>
Public Class PoolWaitTimoutException : Inherits Exception
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
