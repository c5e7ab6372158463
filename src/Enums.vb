
''' <summary>
''' Four integer-coded outcomes, zero to three: none, destination only, differences, or source only.
''' </summary>
Public Enum Enums As Integer
    None = 0
    OnlyDestExists = 1
    Differences = 2
    OnlySourceExists = 3
End Enum
