' Stand-in for the native expression engine, which cannot be had here. It answers the entry points
' that uCalcClass calls with a small engine of its own: numbers, "text", names, ( ), + - * / ^ and
' unary minus; Var:, Func: and Op: definitions by text or by callback; syntax rules; errors; item
' handles. It grants no licence and cannot use native addresses.
Public Module uCalcEngine
    Public Delegate Sub ucCallback(ByVal Expr As Integer)
    Public Const ucDouble As Integer = 1
    Public Const ucLong As Integer = 2
    Public ucIsInitialized As Integer

    Private ReadOnly ErrText() As String = {"", "Syntax error", "Undefined name", "Wrong number of arguments",
        "Invalid item handle", "Native addresses are not supported by the stand-in", "Type mismatch"}
    Private Nxt As Integer, Last As Ctx
    Private ReadOnly Ctxs As New Dictionary(Of Integer, Ctx), Items As New Dictionary(Of Integer, Item)
    Private ReadOnly Frames As New Dictionary(Of Integer, Frame), Strs As New Dictionary(Of Integer, String)

    Private Class CalcErr
        Inherits Exception
        Public N As Integer, S As String
        Public Sub New(ByVal Num As Integer, ByVal Sym As String)
            N = Num : S = Sym
        End Sub
    End Class
    ' A function or operator: a text body, a callback, or (neither) a built-in operator.
    Private Class Fn
        Public Sym As String, Params() As String, Body As Node, Cb As ucCallback, Prec As Integer = 20, Right As Boolean
    End Class
    Private Class Rule
        Public Pat As List(Of Tok), Rep As String, Rank As Integer
    End Class
    Private Class Ctx
        Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Funcs As New Dictionary(Of String, Fn)(StringComparer.OrdinalIgnoreCase)
        Public Ops As New Dictionary(Of String, Fn)(StringComparer.OrdinalIgnoreCase)
        Public Rules As New List(Of Rule), Msgs As New Dictionary(Of Integer, String)
        Public Err As Integer, Expr As String = "", Sym As String = ""
        Public Sub New()
            For Each o In {"+10", "-10", "*20", "/20", "^30"}
                Ops(o(0)) = New Fn With {.Sym = o(0), .Prec = CInt(o.Substring(1)), .Right = o(0) = "^"c}
            Next
        End Sub
    End Class
    ' K: "n" literal (V the value), "v" name, "c" call (V the name), "o" operator (V its Fn), "u" minus.
    Private Class Node
        Public K As String, V As Object, A As New List(Of Node)
    End Class
    Private Class Item
        Public C As Ctx, N As Node, Env As Dictionary(Of String, Object), Text As String
    End Class
    Private Class Frame
        Public C As Ctx, Args As List(Of Node), Env As Dictionary(Of String, Object), R As Object = 0.0
    End Class
    Private Class Tok
        Public T As String, S As Integer, E As Integer
    End Class

    Private Function NewHandle() As Integer
        Nxt += 1
        Return Nxt
    End Function
    Private Function Cx(ByVal t As Integer) As Ctx
        If t <> 0 Then Last = Ctxs(t)
        Return Last
    End Function
    Private Function Fail(ByVal c As Ctx, ByVal ex As CalcErr) As Object
        c.Err = ex.N : c.Sym = ex.S
        Return Nothing
    End Function
    Private Function Num(ByVal v As Object) As Double
        If TypeOf v Is String Then Throw New CalcErr(6, CStr(v))
        Return CDbl(v)
    End Function
    Private Function Txt(ByVal v As Object) As String
        Return If(TypeOf v Is String, CStr(v), CDbl(v).ToString(CultureInfo.InvariantCulture))
    End Function
    Private Function Ident(ByVal s As String) As Boolean
        Return Char.IsLetter(s(0)) OrElse s(0) = "_"c
    End Function

    Private Function Tokens(ByVal c As Ctx, ByVal s As String) As List(Of Tok)
        Dim r As New List(Of Tok), i As Integer = 0, j As Integer
        While i < s.Length
            j = i + 1
            If Char.IsWhiteSpace(s(i)) Then i = j : Continue While
            If Char.IsDigit(s(i)) OrElse s(i) = "."c Then
                While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
            ElseIf Ident(s(i)) Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c) : j += 1 : End While
            ElseIf s(i) = """"c OrElse s(i) = "{"c Then
                j = s.IndexOf(If(s(i) = "{"c, "}"c, """"c), j) + 1
                If j = 0 Then j = s.Length
            Else ' the longest operator symbol defined here, else one character
                For Each k In c.Ops.Keys
                    If k.Length > j - i AndAlso Not Ident(k) AndAlso String.CompareOrdinal(s, i, k, 0, k.Length) = 0 Then j = i + k.Length
                Next
            End If
            r.Add(New Tok With {.T = s.Substring(i, j - i), .S = i, .E = j})
            i = j
        End While
        Return r
    End Function

    ' Rewrites the first place a syntax rule matches, highest rank first, until none matches.
    Private Function Rewrite(ByVal c As Ctx, ByVal s As String) As String
Again:
        Dim tk = Tokens(c, s)
        For Each r In c.Rules
            For i = 0 To tk.Count - 1
                Dim j = i, rep = r.Rep
                For Each p In r.Pat
                    If j >= tk.Count Then rep = Nothing : Exit For
                    Dim e = j
                    If p.T.StartsWith("{") Then
                        If tk(j).T = "(" Then
                            Dim depth = 0
                            Do
                                If tk(e).T = "(" Then depth += 1
                                If tk(e).T = ")" Then depth -= 1
                                e += 1
                            Loop While depth > 0 AndAlso e < tk.Count
                            If depth > 0 Then rep = Nothing : Exit For
                        ElseIf Char.IsLetterOrDigit(tk(j).T(0)) OrElse "_.""".Contains(tk(j).T(0)) Then
                            e += 1
                        Else
                            rep = Nothing : Exit For
                        End If
                        rep = rep.Replace(p.T, s.Substring(tk(j).S, tk(e - 1).E - tk(j).S))
                    ElseIf String.Equals(p.T, tk(j).T, StringComparison.OrdinalIgnoreCase) Then
                        e += 1
                    Else
                        rep = Nothing : Exit For
                    End If
                    j = e
                Next
                If rep IsNot Nothing Then
                    s = s.Substring(0, tk(i).S) & rep & s.Substring(tk(j - 1).E)
                    GoTo Again
                End If
            Next
        Next
        Return s
    End Function

    Private Class Parser
        Public C As Ctx, Tk As List(Of Tok), I As Integer
        Function Peek() As String
            Return If(I < Tk.Count, Tk(I).T, "")
        End Function
        Function Take() As String
            Dim s = Peek()
            If s = "" Then Throw New CalcErr(1, s)
            I += 1
            Return s
        End Function
        Function Expr(ByVal Min As Integer) As Node
            Dim L = Operand(), o As Fn = Nothing
            While C.Ops.TryGetValue(Peek(), o) AndAlso o.Prec >= Min
                I += 1
                L = New Node With {.K = "o", .V = o, .A = New List(Of Node) From {L, Expr(If(o.Right, o.Prec, o.Prec + 1))}}
            End While
            Return L
        End Function
        Function Operand() As Node
            Dim s = Take(), d As Double
            If s = "-" Then Return New Node With {.K = "u", .A = New List(Of Node) From {Expr(30)}}
            If s = "(" Then
                Dim g = Expr(0)
                If Take() <> ")" Then Throw New CalcErr(1, Tk(I - 1).T)
                Return g
            End If
            If s.Length > 1 AndAlso s(0) = """"c AndAlso s.EndsWith("""") Then Return New Node With {.K = "n", .V = s.Substring(1, s.Length - 2)}
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return New Node With {.K = "n", .V = d}
            If Not Ident(s) Then Throw New CalcErr(1, s)
            If Peek() <> "(" Then Return New Node With {.K = "v", .V = s}
            Dim n As New Node With {.K = "c", .V = s}
            I += 1
            If Peek() = ")" Then I += 1 : Return n
            Do
                n.A.Add(Expr(0))
                s = Take()
            Loop While s = ","
            If s <> ")" Then Throw New CalcErr(1, s)
            Return n
        End Function
    End Class

    Private Function Parse(ByVal c As Ctx, ByVal s As String) As Node
        Dim p As New Parser With {.C = c, .Tk = Tokens(c, Rewrite(c, s))}
        Dim n = p.Expr(0)
        If p.I < p.Tk.Count Then Throw New CalcErr(1, p.Peek())
        Return n
    End Function
    ' Parses for command 21 or 6; Nothing, with the error set, when it fails.
    Private Function ParseItem(ByVal c As Ctx, ByVal s As String) As Item
        c.Err = 0 : c.Expr = s
        Try
            Return New Item With {.C = c, .N = Parse(c, s), .Text = s}
        Catch ex As CalcErr
            Return Fail(c, ex)
        End Try
    End Function
    Private Function Run(ByVal it As Item, ByVal AsText As Boolean) As Object
        it.C.Err = 0 : it.C.Expr = it.Text
        Try
            Dim v = Eval(it.N, it.C, it.Env)
            Return If(AsText, Txt(v), Num(v))
        Catch ex As CalcErr
            Fail(it.C, ex)
            Return If(AsText, "", 0.0)
        End Try
    End Function
    Private Function Find(ByVal Item As Integer) As Item
        Dim it As Item = Nothing
        If Not Items.TryGetValue(Item, it) AndAlso Item <> 0 AndAlso Last IsNot Nothing Then Last.Err = 4 : Last.Sym = CStr(Item)
        Return it
    End Function

    Private Function Eval(ByVal n As Node, ByVal c As Ctx, ByVal env As Dictionary(Of String, Object)) As Object
        Dim v As Object = Nothing, f As Fn = Nothing
        Select Case n.K
            Case "n"
                Return n.V
            Case "u"
                Return -Num(Eval(n.A(0), c, env))
            Case "v"
                If (env IsNot Nothing AndAlso env.TryGetValue(n.V, v)) OrElse c.Vars.TryGetValue(n.V, v) Then Return v
                Throw New CalcErr(2, n.V)
            Case "c"
                If Not c.Funcs.TryGetValue(n.V, f) Then Throw New CalcErr(2, n.V)
            Case Else
                f = n.V
                If f.Body Is Nothing AndAlso f.Cb Is Nothing Then
                    Dim a = Eval(n.A(0), c, env), b = Eval(n.A(1), c, env)
                    Select Case f.Sym
                        Case "+" : Return If(TypeOf a Is String OrElse TypeOf b Is String, CObj(Txt(a) & Txt(b)), Num(a) + Num(b))
                        Case "-" : Return Num(a) - Num(b)
                        Case "*" : Return Num(a) * Num(b)
                        Case "/" : Return Num(a) / Num(b)
                        Case Else : Return Num(a) ^ Num(b)
                    End Select
                End If
        End Select
        If n.A.Count <> f.Params.Length Then Throw New CalcErr(3, f.Sym)
        If f.Cb IsNot Nothing Then
            Dim h = NewHandle(), fr As New Frame With {.C = c, .Args = n.A, .Env = env}
            Frames(h) = fr
            Try
                f.Cb(h)
            Finally
                Frames.Remove(h)
            End Try
            If c.Err <> 0 Then Throw New CalcErr(c.Err, f.Sym)
            Return fr.R
        End If
        Dim e As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For k = 0 To f.Params.Length - 1
            e(f.Params(k)) = Eval(n.A(k), c, env)
        Next
        Return Eval(f.Body, c, e)
    End Function
    Private Function Arg(ByVal Frame As Integer, ByVal Index As Integer) As Object
        Dim fr = Frames(Frame)
        Return Eval(fr.Args(Index - 1), fr.C, fr.Env)
    End Function

    ' Command 1: "Var: x [= expr]", "Func: f(a, b) = body", "Op: [prec] {a} sym {b} = body"; with a
    ' callback, "Func:: f(a, b)" and "Op:: {a} sym {b}".
    Private Function Define(ByVal c As Ctx, ByVal s As String, ByVal Cb As ucCallback) As Integer
        c.Err = 0
        Try
            If Regex.IsMatch(s, "\sAt\s+-?\d+\s*$") Then Throw New CalcErr(5, s)
            Dim m = Regex.Match(s, "^\s*(Var|Func|Op)::?\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim kind = m.Groups(1).Value.ToLowerInvariant(), d = m.Groups(2).Value.Trim(), f As New Fn With {.Cb = Cb}
            If kind = "var" Then
                m = Regex.Match(d, "^(\w+)\s*(?:=(.*))?$", RegexOptions.Singleline)
                If Not m.Success Then Throw New CalcErr(1, s)
                c.Vars(m.Groups(1).Value) = If(m.Groups(2).Success, Eval(Parse(c, m.Groups(2).Value), c, Nothing), 0.0)
                Return NewHandle()
            ElseIf kind = "func" Then
                m = Regex.Match(d, "^(\w+)\s*\(([^)]*)\)\s*(?:=(.*))?$", RegexOptions.Singleline)
                f.Sym = m.Groups(1).Value
                f.Params = If(m.Groups(2).Value.Trim() = "", {}, m.Groups(2).Value.Split(","c).Select(Function(p) p.Trim()).ToArray())
            Else
                m = Regex.Match(d, "^(\d+)?\s*\{(\w+)\}\s*(.+?)\s*\{(\w+)\}\s*(?:=(.*))?$", RegexOptions.Singleline)
                f.Sym = m.Groups(3).Value
                f.Params = {m.Groups(2).Value, m.Groups(4).Value}
                If m.Groups(1).Success Then f.Prec = CInt(m.Groups(1).Value)
            End If
            Dim body = m.Groups(m.Groups.Count - 1)
            If Not m.Success OrElse (Cb Is Nothing AndAlso Not body.Success) Then Throw New CalcErr(1, s)
            If Cb Is Nothing Then f.Body = Parse(c, body.Value)
            If kind = "func" Then c.Funcs(f.Sym) = f Else c.Ops(f.Sym) = f
        Catch ex As CalcErr
            Return Fail(c, ex)
        End Try
        Return NewHandle()
    End Function

    Public Function ucNewThread(ByVal Parent As Integer) As Integer
        Ctxs(NewHandle()) = New Ctx
        Return Nxt
    End Function
    Public Sub ucInitialize(ByVal A As Integer, ByVal B As Integer, ByVal C As Integer, ByVal D As Integer)
        ucIsInitialized = 1
    End Sub
    Public Function ucEvaluate(ByVal Item As Integer) As Double
        Dim it = Find(Item)
        Return If(it Is Nothing, 0, Run(it, False))
    End Function
    Public Function ucStrReturn(ByVal Handle As Integer) As String
        ucStrReturn = Strs(Handle)
        Strs.Remove(Handle)
    End Function

    Public Function uCalc_(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
        Dim c = Cx(LastArg)
        Select Case ucCommand
            Case 1
                Return Define(c, TextArg, Nothing)
            Case 2 ' syntax rule "pattern ::= replacement", rank in MiscArg1
                Dim k = TextArg.IndexOf("::=")
                c.Err = 0
                If k < 0 Then Return Fail(c, New CalcErr(1, TextArg))
                c.Rules.Add(New Rule With {.Pat = Tokens(c, TextArg.Substring(0, k)), .Rep = TextArg.Substring(k + 3).Trim(), .Rank = MiscArg1})
                c.Rules = c.Rules.OrderByDescending(Function(r) r.Rank).ToList()
                Return NewHandle()
            Case 21
                Dim it = ParseItem(c, TextArg)
                If it Is Nothing Then Return 0
                Items(NewHandle()) = it
                Return Nxt
            Case 51
                Frames(MiscArg1).R = TextArg
            Case 91
                c.Msgs(MiscArg1) = TextArg
            Case 97 ' handle for a defined variable
                c.Err = 0
                If Not c.Vars.ContainsKey(TextArg) Then Return Fail(c, New CalcErr(2, TextArg))
                Items(NewHandle()) = New Item With {.C = c, .N = New Node With {.K = "v", .V = TextArg}, .Text = TextArg}
                Return Nxt
        End Select
        Return 0
    End Function
    Public Function uCalc____(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal Callback As ucCallback, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
        Return Define(Cx(LastArg), TextArg, Callback)
    End Function
    Public Function uCalc__(ByVal ucCommand As Integer, ByVal TextArg As Integer, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
        Return uCalcB(ucCommand, TextArg, MiscArg1, MiscArg2, ReturnPtr, LastArg)
    End Function
    ' The commands that answer text (10, 60, 62, 92) answer a handle that ucStrReturn reads.
    Public Function uCalcB(ByVal ucCommand As Integer, ByVal TextArg As Integer, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
        Dim c = Cx(LastArg), s As String = ""
        Select Case ucCommand
            Case 10
                Dim it = Find(MiscArg1)
                s = If(it Is Nothing, "", Run(it, True))
            Case 18
                Return c.Err
            Case 22
                Return If(Items.Remove(MiscArg1), 1, 0)
            Case 30
                c.Err = MiscArg1
                Return 0
            Case 37 ' there is no licence here: always refused
                Return 0
            Case 50 ' ReturnPtr 1: the argument's expression as an item; else the count
                Dim fr = Frames(MiscArg1)
                If ReturnPtr <> 1 Then Return fr.Args.Count
                Items(NewHandle()) = New Item With {.C = fr.C, .N = fr.Args(MiscArg2 - 1), .Env = fr.Env, .Text = ""}
                Return Nxt
            Case 60
                s = c.Expr
            Case 62
                s = c.Sym
            Case 92
                Dim n = If(MiscArg1 = 0, c.Err, MiscArg1)
                If Not c.Msgs.TryGetValue(n, s) Then s = If(n > 0 AndAlso n < ErrText.Length, ErrText(n), "")
            Case Else
                Return 0
        End Select
        Strs(NewHandle()) = s
        Return Nxt
    End Function
    Public Function uCalcStr(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As String
        If ucCommand = 50 Then Return Txt(Arg(MiscArg1, MiscArg2))
        Dim c = Cx(LastArg)
        If ucCommand = 95 Then Return Rewrite(c, TextArg)
        Dim it = ParseItem(c, TextArg)
        Return If(it Is Nothing, "", Run(it, True))
    End Function
    Public Function uCalc___(ByVal ucCommand As Integer, ByVal TextArg As Integer, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByRef ReturnPtr As Double, ByVal LastArg As Integer) As Integer
        If ucCommand = 51 Then Frames(MiscArg1).R = ReturnPtr Else ReturnPtr = Num(Arg(MiscArg1, MiscArg2))
        Return 0
    End Function
    Public Function uCalc___I(ByVal ucCommand As Integer, ByVal TextArg As Integer, ByVal MiscArg1 As Integer, ByVal MiscArg2 As Integer, ByRef ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
        ReturnPtr = CInt(Num(Arg(MiscArg1, MiscArg2)))
        Return 0
    End Function
End Module
