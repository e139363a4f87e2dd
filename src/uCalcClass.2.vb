Public Class uCalcClass
''' <summary>
''' Each instance gets its own engine thread handle. Most calls below pass it last so they act on
''' this instance's definitions.
''' </summary>
Public t As Integer = ucNewThread(0)
''' <summary>
''' This full overload passes LastArg through unchanged, so callers must supply t themselves. The
''' ucDefine overloads do so.
''' </summary>
Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
	Return uCalc_A(ucCommand, TextArg, MiscArg1, MiscArg2, ReturnPtr, LastArg)
End Function
''' <summary>
''' The shorter overloads fill omitted arguments with 0 and always use this instance's t.
''' </summary>
Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer) As Integer
	Return uCalc_A(ucCommand, TextArg, MiscArg1, MiscArg2, ReturnPtr, t)
End Function
Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer) As Integer
	Return uCalc_A(ucCommand, TextArg, MiscArg1, MiscArg2, 0, t)
End Function
Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer) As Integer
	Return uCalc_A(ucCommand, TextArg, MiscArg1, 0, 0, t)
End Function
Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String) As Integer
	Return uCalc_A(ucCommand, TextArg, 0, 0, 0, t)
End Function
Public Function uCalc(ByVal ucCommand As Integer) As Integer
	' With no text argument this goes through uCalc_B rather than uCalc_A.
	Return uCalc_B(ucCommand, 0, 0, 0, 0, t)
End Function
Public Function ucDefine(ByVal Definition As String, ByVal Arg1 As Integer, ByVal Arg2 As Integer, ByVal Arg3 As Integer) As Integer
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
	' The double-colon prefix marks a definition with a callback attached. The single-colon forms
	' below carry none.
	Definition = "Func:: " & Definition & " At " & Str(CallbackAddress)
	Return uCalc(1, Definition, CallbackAddress, 0, 0, t)
End Function
Public Function ucDefineFunction(ByVal Definition As String, ByVal CallbackAddress As ucCallback) As Integer
	' The engine is initialized before the first delegate is handed over.
	If ucIsInitialized = 0 Then ucInitialize()
	Return uCalc____(1, "Func:: " & Definition, CallbackAddress, 0, 0, t)
End Function
Public Function ucDefineFunction(ByVal Definition As String) As Integer
	Return uCalc(1, "Func: " & Definition, 0, 0, 0, t)
End Function
Public Function ucDefineOperator(ByVal Definition As String, ByVal CallbackAddress As ucCallback) As Integer
	If ucIsInitialized = 0 Then ucInitialize()
	Return uCalc____(1, "Op:: " & Definition, CallbackAddress, 0, 0, t)
End Function
Public Function ucDefineOperator(ByVal Definition As String) As Integer
	Return uCalc(1, "Op: " & Definition, 0, 0, 0, t)
End Function
Public Function ucDefineSyntax(ByVal Definition As String, ByVal Rank As Integer) As Integer
	Return uCalc(2, Definition, Rank, 0, 0, t)
End Function
Public Function ucDefineSyntax(ByVal Definition As String) As Integer
	' Rank defaults to 1 when omitted.
	Return uCalc(2, Definition, 1, 0, 0, t)
End Function
Public Function ucDefineVariable(ByVal Definition As String, ByVal VarAddress As Integer) As Integer
	Definition = "Var: " & Definition & " At " & Str(VarAddress)
	Return uCalc(1, Definition, 0, 0, 0, t)
End Function
Public Function ucDefineVariable(ByVal Definition As String) As Integer
	Definition = "Var: " & Definition
	Return uCalc(1, Definition, 0, 0, 0, t)
End Function
Public Function ucEval(ByVal Expr As String) As Double
	' The result is read before the parsed item is released. Releasing first would leave the
	' handle unusable for evaluation.
	Dim E As Integer = ucParse(Expr, 0), R As Double = ucEvaluate(E)
	' Every parse in ucEval is paired with a release, so repeated calls do not accumulate items.
	ucReleaseItem(E)
	Return R
End Function
Public Function ucEvalStr(ByVal Expr As String, ByVal ExprType As Integer) As String
	Return uCalcStr(6, Expr, ExprType, 0, 0, t)
End Function
Public Function ucEvalStr(ByVal Expr As String) As String
	Return uCalcStr(6, Expr, 0, 0, 0, t)
End Function
Public Function ucEvaluateStr(ByVal Item As Integer) As String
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
''' Same command as ucGetError; the two are interchangeable.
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
	' The 13 in the MiscArg2 slot is fixed for every handle lookup.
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
Public Function ucParamDbl(ByVal Expr As Integer, ByVal Index As Integer) As Double
	Dim R As Double
	' Command 50 serves every parameter read. ucDouble picks the double form, ucLong the integer
	' form, and ReturnPtr 1 the expression form. Index 0 with no return slot gives the count.
	uCalc___(50, 0, Expr, Index, R, ucDouble)
	Return R
End Function
Public Function ucParamExpr(ByVal Expr As Integer, ByVal Index As Integer) As Integer
	Return uCalcB(50, 0, Expr, Index, 1, 0)
End Function
Public Function ucParamLng(ByVal Expr As Integer, ByVal Index As Integer) As Double
	Dim R As Integer
	uCalc___I(50, 0, Expr, Index, R, ucLong)
	Return R
End Function
Public Function ucParamStr(ByVal Expr As Integer, ByVal Index As Integer) As String
	Return uCalcStr(50, "", Expr, Index, 0, 0)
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
Public Sub ucReturnDbl(ByVal Expr As Integer, ByVal ReturnValue As Double)
	uCalc___(51, 0, Expr, 0, ReturnValue, ucDouble)
End Sub
Public Sub ucReturnStr(ByVal Expr As Integer, ByVal ReturnValue As String)
	' The string goes in the text slot and Expr in MiscArg1. This overload adds t.
	uCalc(51, ReturnValue, Expr)
End Sub
Public Function ucSetErrMsg(ByVal ErrIndex As Integer, ByVal ErrMessage As String) As Integer
	Return uCalc(91, ErrMessage, ErrIndex, 0, 0, t)
End Function
''' <summary>
''' Same command as ucSetError.
''' </summary>
Public Function ucSetErrorNumber(ByVal ErrorNumber As Integer) As Integer
	Return uCalcB(30, 0, ErrorNumber, 0, 0, t)
End Function
Public Function ucParamCount(ByVal Expr As Integer) As Integer
	Return uCalcB(50, 0, Expr, 0, 0, 0)
End Function
End Class
