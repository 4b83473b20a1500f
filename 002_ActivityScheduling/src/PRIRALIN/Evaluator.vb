Namespace PRIRALIN
    ''' <summary>
    ''' Evaluates expression text through DynamicExpresso. A name the expression uses and does not
    ''' define is asked for through ResolveValue.
    ''' </summary>
    Public Class Evaluator

        Public Event ResolveValue(ByVal name As String, ByRef value As Object)

        Public Function Evaluate(ByVal expression As String) As Object
            Dim interpreter As New DynamicExpresso.Interpreter()
            For Each name As String In interpreter.DetectIdentifiers(expression).UnknownIdentifiers
                Dim value As Object = Nothing
                RaiseEvent ResolveValue(name, value)
                interpreter.SetVariable(name, value)
            Next
            Return interpreter.Eval(expression)
        End Function

        ''' <summary>The text's value when it is an expression, else the text itself.</summary>
        Public Function Parse(ByVal text As String) As String
            Try
                Return CStr(Evaluate(text))
            Catch ex As Exception
                Return text
            End Try
        End Function

    End Class
End Namespace
