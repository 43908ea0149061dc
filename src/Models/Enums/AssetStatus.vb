' Five asset stages in declared order, Planned at zero through Final.
Namespace Models.Enums
Public Enum AssetStatus
    Planned
    InProgress
    Review
    Approved
    Final
End Enum
End Namespace
