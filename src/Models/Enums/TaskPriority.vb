' Priority levels ascend by value, from None at zero to Critical at four.
Namespace Models.Enums
Public Enum TaskPriority
    None
    Low
    Medium
    High
    Critical
End Enum
End Namespace
