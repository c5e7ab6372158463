''' <summary>
''' Four integer-coded comparison modes, zero to three: modified date, CRC, both, or forced
''' overwrite.
''' </summary>
Public Enum CompareType As Integer
    ModifiedDate = 0
    CrcCheck = 1
    ModifiedPlusCrc = 2
    ForceOverwrite = 3
End Enum
