' Contract for a validator that evaluates one AnyField.
Namespace Validation

    Public Interface IAnyValidator
        Sub Evaluate(ByVal field As AnyField)
    End Interface

End Namespace
