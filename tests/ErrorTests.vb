''' <summary>
''' Checks error reporting: the error number, message, failing expression and symbol after a bad
''' evaluation; error numbers and custom messages kept per instance; an error raised inside a
''' callback; item handles before and after release; and refused licence and address-based
''' definitions.
''' </summary>
Public Class ErrorTests
    Private ReadOnly uc As New uCalcClass

    Private Sub Bad(ByVal Expr As Integer)
        ' Sets error 9 while the callback runs, so the evaluation that called it is expected to
        ' fail with that number.
        uc.ucSetError(9)
    End Sub

    <Fact> Public Sub ReportsErrorsAndClearsThem()
        Assert.Equal(0, uc.ucEval("1+"))
        Assert.Equal(1, uc.ucGetError())
        Assert.Equal("Syntax error", uc.ucErrorMessage())
        Assert.Equal("1+", uc.ucGetExpr())
        ' An unclosed parenthesis is expected to give a zero handle instead of an item.
        Assert.Equal(0, uc.ucParse("(2"))
        Assert.Equal(0, uc.ucEval("3*q"))
        Assert.Equal(2, uc.ucError())
        Assert.Equal("q", uc.ucGetSymbol())
        uc.ucDefineFunction("h(a) = a")
        ' h takes one parameter, so passing two arguments is expected to raise the
        ' wrong-number-of-arguments error.
        uc.ucEval("h(1, 2)")
        Assert.Equal("Wrong number of arguments", uc.ucErrorMessage(uc.ucGetError()))
        Assert.Equal(1, uc.ucEval("h(1)"))
        ' A successful evaluation is expected to clear the error left by the previous one.
        Assert.Equal(0, uc.ucGetError())
    End Sub

    <Fact> Public Sub SetsErrorsAndMessagesPerInstance()
        uc.ucSetErrorNumber(7)
        Assert.Equal(7, uc.ucGetError())
        uc.ucSetErrMsg(2, "No such name")
        Assert.Equal("No such name", uc.ucErrorMessage(2))
        ' A fresh instance still gives the default text, so a custom message stays with the
        ' instance that set it.
        Assert.Equal("Undefined name", New uCalcClass().ucErrorMessage(2))
        uc.ucDefineFunction("Bad(a)", AddressOf Bad)
        Assert.Equal(0, uc.ucEval("1+Bad(1)"))
        Assert.Equal(9, uc.ucGetError())
    End Sub

    <Fact> Public Sub ItemHandleFollowsVariableUntilReleased()
        uc.ucDefineVariable("x = 3")
        Dim h = uc.ucGetItemHandle("x")
        uc.ucDefineVariable("x = 8")
        ' The handle is expected to read x by name at evaluation time, giving 8 rather than the 3
        ' that x held when the handle was taken.
        Assert.Equal(8, ucEvaluate(h))
        uc.ucReleaseItem(h)
        Assert.Equal(0, ucEvaluate(h))
        ' After release the same handle is expected to evaluate to 0 and report error 4, the
        ' invalid-handle code.
        Assert.Equal(4, uc.ucGetError())
        Assert.Equal(0, uc.ucGetItemHandle("nope", 0))
        Assert.Equal(2, uc.ucGetError())
    End Sub

    <Fact> Public Sub RefusesLicenceAndNativeAddresses()
        Assert.Equal(0, uc.ucLicense(1))
        ' Passing a number where a callback would go is expected to give a zero handle and set
        ' error 5.
        Assert.Equal(0, uc.ucDefineFunction("f(x)", 500))
        Assert.Equal(5, uc.ucGetError())
        Assert.Equal(0, uc.ucDefineVariable("v", 500))
        Assert.Contains("not supported", uc.ucErrorMessage())
        ' The refused definition leaves v undefined, so evaluating it is expected to give 0.
        Assert.Equal(0, uc.ucEval("v"))
    End Sub
End Class
