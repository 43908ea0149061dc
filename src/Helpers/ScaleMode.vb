' Lists four time granularities in order from Day up to Quarter.
Namespace Helpers
Public Enum ScaleMode
    Day
    Week
    Month
    Quarter
End Enum
End Namespace
