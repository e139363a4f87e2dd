''' <summary>
''' Checks definitions of variables, text and callback functions, operators with precedence, and
''' syntax rewrite rules, each judged by evaluating an expression afterwards. The callback helpers
''' Avg, Describe and Weigh read their arguments through the handle they are given and return a
''' result through that same handle. The last test checks that definitions made on one calculator
''' instance cannot be seen from a second instance.
''' </summary>
Public Class DefinitionTests
    Private ReadOnly uc As New uCalcClass

    Private Sub Avg(ByVal Expr As Integer)
        ' Divides the sum of the first two arguments by the argument count, so Avg(3, 1+4) gives
        ' (3+5)/2 = 4.
        uc.ucReturnDbl(Expr, (uc.ucParamDbl(Expr, 1) + uc.ucParamDbl(Expr, 2)) / uc.ucParamCount(Expr))
    End Sub
    Private Sub Describe(ByVal Expr As Integer)
        ' Joins the second argument as text, the first as a whole number, a colon, and the third
        ' evaluated from its expression handle; Describe(2*2, "n", 1+5) gives "n4:6".
        uc.ucReturnStr(Expr, uc.ucParamStr(Expr, 2) & uc.ucParamLng(Expr, 1) & ":" & ucEvaluate(uc.ucParamExpr(Expr, 3)))
    End Sub
    Private Sub Weigh(ByVal Expr As Integer)
        ' Weights the right operand by ten, so 1 <+> 2 gives 1+10*2 = 21.
        uc.ucReturnDbl(Expr, uc.ucParamDbl(Expr, 1) + 10 * uc.ucParamDbl(Expr, 2))
    End Sub

    <Fact> Public Sub DefinesAndRedefinesVariable()
        uc.ucDefineVariable("x = 2*3")
        Assert.Equal(7, uc.ucEval("x+1"))
        ' Defining x again without a value is expected to reset it to zero, not keep 6.
        uc.ucDefineVariable("x")
        Assert.Equal(0, uc.ucEval("x"))
    End Sub

    <Fact> Public Sub TextFunctionSeesParametersAndOtherNames()
        uc.ucDefineVariable("k = 10")
        ' k is not a parameter, so the body must fall back to the instance's variables, giving
        ' 2*3+10 = 16.
        uc.ucDefineFunction("f(a, b) = a*b+k")
        Assert.Equal(16, uc.ucEval("f(2, 3)"))
    End Sub

    <Fact> Public Sub CallbackFunctionReadsAndReturnsParameters()
        uc.ucDefineFunction("Avg(a, b)", AddressOf Avg)
        Assert.Equal(4, uc.ucEval("Avg(3, 1+4)"))
        uc.ucDefineFunction("Describe(n, s, e)", AddressOf Describe)
        Assert.Equal("n4:6", uc.ucEvalStr("Describe(2*2, ""n"", 1+5)"))
    End Sub

    <Fact> Public Sub DefinesOperatorsWithPrecedence()
        ' Without a precedence number the new operator is expected to bind tighter than +, so
        ' 2+2**3 is 2+8 = 10.
        uc.ucDefineOperator("{a} ** {b} = a^b")
        Assert.Equal(10, uc.ucEval("2+2**3"))
        ' Precedence 5 sits below +, so 10 less 2+3 groups as 10-(2+3) = 5 rather than (10-2)+3 =
        ' 11.
        uc.ucDefineOperator("5 {a} less {b} = a-b")
        Assert.Equal(5, uc.ucEval("10 less 2+3"))
        uc.ucDefineOperator("{a} <+> {b}", AddressOf Weigh)
        Assert.Equal(21, uc.ucEval("1 <+> 2"))
    End Sub

    <Fact> Public Sub RewritesBySyntaxRulesInRankOrder()
        uc.ucDefineSyntax("twice {x} ::= 2*{x}")
        Assert.Equal("2*5", uc.ucExpand("twice 5"))
        ' Rewriting repeats until no rule matches, so the text becomes 2*twice (1+2) and then
        ' 2*2*(1+2), which is 12.
        Assert.Equal(12, uc.ucEval("twice twice (1+2)"))
        uc.ucDefineSyntax("pick {x} ::= 1")
        ' Both rules match pick 0, so the expected 2 means the rank-5 rule is tried before the
        ' rule that was defined first.
        uc.ucDefineSyntax("pick {x} ::= 2", 5)
        Assert.Equal(2, uc.ucEval("pick 0"))
    End Sub

    <Fact> Public Sub GenericDefinitionsStayInTheirInstance()
        Assert.NotEqual(0, uc.ucDefine("Var: y = 4"))
        uc.ucDefine("Func: g(x) = x+1")
        Assert.Equal(5, uc.ucEval("g(y)"))
        Dim other As New uCalcClass
        ' The second instance has neither g nor y, so the evaluation is expected to give 0 and set
        ' error 2, the undefined-name code.
        Assert.Equal(0, other.ucEval("g(y)"))
        Assert.Equal(2, other.ucGetError())
    End Sub
End Class
