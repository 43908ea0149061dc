' Six task states; Blocked comes after Done, so sorting by value puts it last.
Namespace Models.Enums
Public Enum TaskStatus
    Backlog
    ToDo
    InProgress
    Review
    Done
    Blocked
End Enum
End Namespace
