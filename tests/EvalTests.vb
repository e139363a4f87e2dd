' The engine keeps global handles, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class EvalTests
    Private ReadOnly uc As New uCalcClass

    <Fact> Public Sub EvaluatesToNumberAndText()
        Assert.Equal(7, uc.ucEval("1+2*3"))
        ' Division is not truncated, and the text form of the result is expected to read 3.5.
        Assert.Equal("3.5", uc.ucEvalStr("7/2"))
        ' Adding text to a number is expected to join them as text rather than fail.
        Assert.Equal("a3.5", uc.ucEvalStr("""a"" + 3.5"))
    End Sub

    <Fact> Public Sub ParsesEvaluatesAndReleasesItem()
        Dim h = uc.ucParse("2*(3+4)")
        Assert.Equal(14, ucEvaluate(h))
        Assert.Equal("14", uc.ucEvaluateStr(h))
        Assert.Equal(1, uc.ucReleaseItem(h))
    End Sub

    <Fact> Public Sub FollowsPrecedenceAndAssociativity()
        Assert.Equal(9, uc.ucEval("(1+2)*3"))
        ' Minus groups to the left: (10-4)-3 = 3.
        Assert.Equal(3, uc.ucEval("10-4-3"))
        ' ^ groups to the right: 2^(3^2) = 512, not (2^3)^2 = 64.
        Assert.Equal(512, uc.ucEval("2^3^2"))
        ' Unary minus applies after the power: -(2^2) = -4.
        Assert.Equal(-4, uc.ucEval("-2^2"))
        Assert.Equal(-6, uc.ucEval("2*-3"))
    End Sub
End Class
