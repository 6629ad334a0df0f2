''' <summary>
''' Lists five control limit source options, fixed at integer values zero to four.
''' </summary>
Public Enum ControlLimitSource
    ControlLimitSourceCalculated = 0
    ControlLimitSourceFixed = 1
    ControlLimitSourceOther = 2
    ControlLimitSourceGroups = 3
    ControlLimitSourceQuery = 4
End Enum
