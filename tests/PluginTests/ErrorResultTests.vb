Imports Xunit
Imports XPressEntry

Public Class ErrorResultTests
    <Fact>
    Public Sub DefaultIsSuccessAndNothingErrOverrides()
        ' Default construction means success with an empty message, while an explicit Nothing
        ' message stays Nothing rather than empty.
        Dim r As New ErrorResult()
        Assert.True(r.bRet)
        Assert.Equal("", r.sErr)
        Dim e As New ErrorResult(False, Nothing)
        Assert.False(e.bRet)
        Assert.Null(e.sErr)
    End Sub
End Class
