' Replacement for the maker's AutoCAD helper library (TORTERIO.TORTERIOAcadConn, module TORTERIOAcadLisp), written from its callers.
' The host here has no Lisp interpreter, so an expression has nothing to run on.

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcadLisp

        ''' <summary>
        ''' Evaluates a Lisp expression in the host. Without Lisp in the host nothing is evaluated and
        ''' the result is Nothing (nil).
        ''' </summary>
        Public Function LispEval(ByVal Expression As String, ByVal DocName As String) As Object
            Return Nothing
        End Function

    End Module

End Namespace
