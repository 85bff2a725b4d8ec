''' <summary>
''' Evaluates the expressions of field values with System.Data's expression engine.
''' </summary>
Friend Class rdScriptEvaluator

    '''<summary>Returns the result of the expression (arithmetic, string concatenation,
    '''comparisons, IIF) as text. A bad expression throws. The last two arguments are taken as
    '''the callers pass them.</summary>
    Public Function Eval(ByVal sExpression As String, ByVal oContext As Object, ByVal nOption As Integer) As String
        Return New DataTable().Compute(sExpression, "").ToString()
    End Function

End Class
