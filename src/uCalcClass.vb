' Wraps a native expression engine in per-instance methods, each forwarding a fixed command code,
' a text argument and integer arguments to a few entry points. The constructor stores a thread
' value in t, and most methods pass it as the last argument so one instance's calls share it. A
' few methods pass 0 there instead. Define methods build text such as "Func:: ", "Op: " or "Var: "
' plus the caller's definition, then send it through the six-argument uCalc overload. Parse
' returns an integer item handle, which ucEval evaluates and then releases.
Partial Public Class uCalcClass
    ''' <summary>
    ''' Set once in the constructor from ucNewThread(0); it is public, so a caller can reassign
    ''' it and redirect later calls.
    ''' </summary>
    Public t As Integer
    Public Sub New()
        t = ucNewThread(0)
    End Sub

    ''' <summary>
    ''' The only overload that lets the caller choose the last argument; the other uCalc
    ''' overloads fill it with t and zero-fill the integers they omit.
    ''' </summary>
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, MiscArg2, ReturnPtr, LastArg)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, MiscArg2, ReturnPtr, t)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, MiscArg2, 0, t)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, 0, 0, t)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String) As Integer
        Return uCalc_(ucCommand, TextArg, 0, 0, 0, t)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer) As Integer
        ' Unlike the overloads above, this one calls uCalc__ rather than uCalc_, with no text
        ' and all integer arguments 0.
        Return uCalc__(ucCommand, 0, 0, 0, 0, t)
    End Function

    Public Function ucDefine(ByVal Definition As String, ByVal Arg1 As Integer, ByVal Arg2 As Integer, ByVal Arg3 As Integer) As Integer
        ' Sends command 1 with the unchanged definition; the Func, Op and Var methods below
        ' also use command 1 and differ only in the prefix they add.
        Return uCalc(1, Definition, Arg1, Arg2, Arg3, t)
    End Function
    Public Function ucDefine(ByVal Definition As String, ByVal Arg1 As Integer, ByVal Arg2 As Integer) As Integer
        Return uCalc(1, Definition, Arg1, Arg2, 0, t)
    End Function
    Public Function ucDefine(ByVal Definition As String, ByVal Arg1 As Integer) As Integer
        Return uCalc(1, Definition, Arg1, 0, 0, t)
    End Function
    Public Function ucDefine(ByVal Definition As String) As Integer
        Return uCalc(1, Definition, 0, 0, 0, t)
    End Function

    Public Function ucDefineFunction(ByVal Definition As String, ByVal CallbackAddress As Integer) As Integer
        ' Str puts a leading space before a non-negative number, so "f(x)" with address 500
        ' becomes "Func:: f(x) At  500" with two spaces. The address is also sent as MiscArg1.
        Definition = "Func:: " & Definition & " At " & Str(CallbackAddress)
        Return uCalc(1, Definition, CallbackAddress, 0, 0, t)
    End Function

    Public Function ucDefineFunction(ByVal Definition As String, ByVal CallbackAddress As ucCallback) As Integer
        ' Calls ucInitialize(0, 0, 0, 0) only while ucIsInitialized reads 0, before the
        ' delegate reaches uCalc____.
        If ucIsInitialized = 0 Then ucInitialize(0, 0, 0, 0)
        Return uCalc____(1, "Func:: " & Definition, CallbackAddress, 0, 0, t)
    End Function
    Public Function ucDefineFunction(ByVal Definition As String) As Integer
        ' Uses a single-colon "Func: " prefix and no callback, unlike the "Func:: " forms
        ' above.
        Return uCalc(1, "Func: " & Definition, 0, 0, 0, t)
    End Function

    Public Function ucDefineOperator(ByVal Definition As String, ByVal CallbackAddress As ucCallback) As Integer
        If ucIsInitialized = 0 Then ucInitialize(0, 0, 0, 0)
        Return uCalc____(1, "Op:: " & Definition, CallbackAddress, 0, 0, t)
    End Function
    Public Function ucDefineOperator(ByVal Definition As String) As Integer
        Return uCalc(1, "Op: " & Definition, 0, 0, 0, t)
    End Function

    Public Function ucDefineSyntax(ByVal Definition As String, ByVal Rank As Integer) As Integer
        Return uCalc(2, Definition, Rank, 0, 0, t)
    End Function
    Public Function ucDefineSyntax(ByVal Definition As String) As Integer
        ' The rank defaults to 1 when none is given.
        Return uCalc(2, Definition, 1, 0, 0, t)
    End Function

    Public Function ucDefineVariable(ByVal Definition As String, ByVal VarAddress As Integer) As Integer
        ' The address appears only inside the text, as in the function form; all integer
        ' arguments stay 0.
        Definition = "Var: " & Definition & " At " & Str(VarAddress)
        Return uCalc(1, Definition, 0, 0, 0, t)
    End Function
    Public Function ucDefineVariable(ByVal Definition As String) As Integer
        Definition = "Var: " & Definition
        Return uCalc(1, Definition, 0, 0, 0, t)
    End Function

    Public Function ucEval(ByVal Expr As String) As Double
        Dim ucItm As Integer
        ' Parses with ExprType 0, evaluates the returned handle, then releases it, so the
        ' handle is never used after this method returns.
        ucItm = ucParse(Expr, 0)
        ucEval = ucEvaluate(ucItm)
        ucReleaseItem(ucItm)
    End Function

    Public Function ucEvalStr(ByVal Expr As String, ByVal ExprType As Integer) As String
        Return uCalcStr(6, Expr, ExprType, 0, 0, t)
    End Function
    Public Function ucEvalStr(ByVal Expr As String) As String
        Return uCalcStr(6, Expr, 0, 0, 0, t)
    End Function

    Public Function ucEvaluateStr(ByVal Item As Integer) As String
        ' Passes 0 rather than t as the last argument, as do ucLicense and ucReleaseItem.
        Return ucStrReturn(uCalcB(10, 0, Item, 0, 0, 0))
    End Function

    Public Function ucExpand(ByVal Expr As String) As String
        Return uCalcStr(95, Expr, 0, 0, 0, t)
    End Function

    Public Function ucErrorMessage(ByVal ErrNum As Integer) As String
        Return ucStrReturn(uCalcB(92, 0, ErrNum, 0, 0, t))
    End Function
    Public Function ucErrorMessage() As String
        Return ucStrReturn(uCalcB(92, 0, 0, 0, 0, t))
    End Function

    Public Function ucGetError() As Integer
        Return uCalcB(18, 0, 0, 0, 0, t)
    End Function
    ''' <summary>
    ''' Same call as ucGetError: command 18 with no arguments.
    ''' </summary>
    Public Function ucError() As Integer
        Return uCalcB(18, 0, 0, 0, 0, t)
    End Function

    Public Function ucSetError(ByVal ErrorNum As Integer) As Integer
        Return uCalcB(30, 0, ErrorNum, 0, 0, t)
    End Function

    Public Function ucGetExpr() As String
        Return ucStrReturn(uCalcB(60, 0, 0, 0, 0, t))
    End Function

    Public Function ucGetSymbol() As String
        Return ucStrReturn(uCalcB(62, 0, 0, 0, 0, t))
    End Function

    Public Function ucGetItemHandle(ByVal SymbolName As String, ByVal ucProperties As Integer) As Integer
        ' The SymbolName text goes with a fixed 13 as MiscArg2 and the optional properties as
        ' ReturnPtr.
        Return uCalc(97, SymbolName, 0, 13, ucProperties, t)
    End Function
    Public Function ucGetItemHandle(ByVal SymbolName As String) As Integer
        Return uCalc(97, SymbolName, 0, 13, 0, t)
    End Function

    Public Function ucLicense(ByVal LicenseOption As Integer, ByVal L1 As Integer, ByVal L2 As Integer, ByVal L3 As Integer) As Integer
        Return uCalcB(37, L1, LicenseOption, L2, L3, 0)
    End Function
    Public Function ucLicense(ByVal LicenseOption As Integer) As Integer
        Return uCalcB(37, 0, LicenseOption, 0, 0, 0)
    End Function

    Public Function ucParse(ByVal Expr As String, ByVal ExprType As Integer) As Integer
        Return uCalc(21, Expr, ExprType, 0, 0, t)
    End Function
    Public Function ucParse(ByVal Expr As String) As Integer
        Return uCalc(21, Expr, 0, 0, 0, t)
    End Function

    Public Function ucReleaseItem(ByVal ucItem As Integer) As Integer
        Return uCalcB(22, 0, ucItem, 0, 0, 0)
    End Function

    Public Function ucSetErrMsg(ByVal ErrIndex As Integer, ByVal ErrMessage As String) As Integer
        ' The message travels as the text argument and its index as MiscArg1.
        Return uCalc(91, ErrMessage, ErrIndex, 0, 0, t)
    End Function

    Public Function ucSetErrorNumber(ByVal ErrorNumber As Integer) As Integer
        ' Same call as ucSetError: command 30 with the number as MiscArg1.
        Return uCalcB(30, 0, ErrorNumber, 0, 0, t)
    End Function

End Class
