' Names five item kinds: task, person, asset, note and milestone.
Namespace Helpers
Public Enum SearchEntityType
    Task
    Person
    Asset
    Note
    Milestone
End Enum
End Namespace
