''' <summary>
''' Has three states stored as 0 to 2, so an unassigned PositionStatus defaults to uncalc.
''' </summary>
Public Enum PositionStatus
    uncalc = 0
    overloaded = 1
    OK = 2
End Enum
