''' <summary>
''' Pairs a success flag with an error message; by default it reports success.
''' </summary>
Public Class ErrorResult
    Public bRet As Boolean = True
    Public sErr As String = ""
    Public Sub New()

    End Sub
    Public Sub New(ByVal ret As Boolean, ByVal err As String)
        bRet = ret
        sErr = err
    End Sub
End Class
