Public Class TmpVb
    <Fact> Public Sub T()
        Assert.Equal(1, 1)
    End Sub
End Class
