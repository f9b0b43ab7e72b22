' Stand-in for the DAO type library's DataTypeEnum (DAO field types), which can't be had here; the values are DAO's.
Namespace DAO
    Public Enum DataTypeEnum
        dbBoolean = 1
        dbDate = 8
        dbText = 10
        dbChar = 18
        dbTime = 22
        dbTimeStamp = 23
        dbComplexText = 109
    End Enum
End Namespace
