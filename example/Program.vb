' Defines each "Var:", "Func:", "Op:" or "::=" argument, and prints every other one with its value.
Module Program
    Sub Main(ByVal args() As String)
        Dim uc As New uCalcClass
        For Each a In args
            If a.StartsWith("Var:") OrElse a.StartsWith("Func:") OrElse a.StartsWith("Op:") Then
                uc.ucDefine(a)
            ElseIf a.Contains("::=") Then
                uc.ucDefineSyntax(a)
            Else
                Dim v = uc.ucEvalStr(a)
                Console.WriteLine(a & " = " & If(uc.ucGetError() <> 0, uc.ucErrorMessage(), v))
            End If
        Next
    End Sub
End Module
