' Reads a callback expression's arguments by index and sets its result, passing the expression
' handle to the uCalc entry points; the parameter readers and ucParamCount share one command code,
' and both return setters share another.
Partial Public Class uCalcClass
Public Function ucParamDbl(ByVal Expr As Integer, ByVal Index As Integer) As Double
	Dim R As Double
	uCalc___(50, 0, Expr, Index, R, ucDouble)
	Return R
End Function
Public Function ucParamExpr(ByVal Expr As Integer, ByVal Index As Integer) As Integer
	Return uCalcB(50, 0, Expr, Index, 1, 0)
End Function
''' <summary>
''' The value is read into an Integer, then widened to Double on return.
''' </summary>
Public Function ucParamLng(ByVal Expr As Integer, ByVal Index As Integer) As Double
	Dim R As Integer
	uCalc___I(50, 0, Expr, Index, R, ucLong)
	Return R
End Function
Public Function ucParamStr(ByVal Expr As Integer, ByVal Index As Integer) As String
	Return uCalcStr(50, "", Expr, Index, 0, 0)
End Function
Public Sub ucReturnDbl(ByVal Expr As Integer, ByVal ReturnValue As Double)
	uCalc___(51, 0, Expr, 0, ReturnValue, ucDouble)
End Sub
Public Sub ucReturnStr(ByVal Expr As Integer, ByVal ReturnValue As String)
	uCalc(51, ReturnValue, Expr)
End Sub
Public Function ucParamCount(ByVal Expr As Integer) As Integer
	Return uCalcB(50, 0, Expr, 0, 0, 0)
End Function
End Class
