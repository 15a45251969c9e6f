''' <summary>
''' Values are implicit from 0, BigInt first, so member order sets the numbers.
''' </summary>
Public Enum RDDataType
    BigInt
    [Int]
    [DateTime]
    [Decimal]
    [Float]    '8 bytes - SQL Server accepts real 0-8 as 4, vbdouble
    [Real]     '4 bytes float - there is no native real... use float 8
    [VarChar]
    UniqueIdentifier
End Enum

Public Enum RDExecuteType
    ExecOnly
    Query
End Enum

Public Enum RDCommandType As Integer
    Text
    StoredProc
End Enum
