''' <summary>
''' Comparison kinds numbered 0 to 5, with Contains, StartsWith and EndsWith numbered 20 to 22.
''' </summary>
Public Enum EvaluationType
    EqualTo
    NotEqualTo
    LessThan
    LessThanOrEqual
    GreaterThan
    GreaterThanOrEqual
    Contains = 20
    StartsWith
    EndsWith
End Enum
